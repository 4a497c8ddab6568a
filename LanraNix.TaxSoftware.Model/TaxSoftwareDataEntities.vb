Imports System.Data.Entity

''' <summary>
''' The program's data file (SQLite, connection string "TaxSoftwareDataEntities" in the program's
''' App.config) seen through Entity Framework. Each entity maps onto the table of the same name; the
''' schema comes with the data file and is never created or changed from here.
''' </summary>
<DbConfigurationType(GetType(SQLiteConfiguration))>
Public Class TaxSoftwareDataEntities
    Inherits DbContext

    ''' <summary>
    ''' The name= form makes EF take the connection string from the config file and fail if it is
    ''' absent, instead of treating the text as a database name.
    ''' </summary>
    Public Sub New()
        MyBase.New("name=TaxSoftwareDataEntities")
    End Sub

    ''' <summary>
    ''' EF fills each public DbSet property that has a setter when the context is built; the
    ''' entity's Table attribute, not the property name, picks the table.
    ''' </summary>
    Public Overridable Property BusinessEntities As DbSet(Of BusinessEntity)
    Public Overridable Property Filers As DbSet(Of Filer)
    Public Overridable Property Recipients As DbSet(Of Recipient)
    ''' <summary>
    ''' TaxSoftwareDBModelContainer maps the same ErrorExcel table; each context tracks its own
    ''' entities, so a change saved through one is seen by the other only on its next query.
    ''' </summary>
    Public Overridable Property ErrorExcels As DbSet(Of ErrorExcel)
    Public Overridable Property lkupCountries As DbSet(Of lkupCountry)
    Public Overridable Property lkupStateOrProvinces As DbSet(Of lkupStateOrProvince)
    ''' <summary>
    ''' Overridable lets a derived context or a test double replace these sets.
    ''' </summary>
    Public Overridable Property IrsFormData1095B As DbSet(Of IrsFormData1095B)
    Public Overridable Property IrsFormData1098 As DbSet(Of IrsFormData1098)
    Public Overridable Property IrsFormData1098E As DbSet(Of IrsFormData1098E)
    Public Overridable Property IrsFormData1099A As DbSet(Of IrsFormData1099A)
    Public Overridable Property IrsFormData1099b As DbSet(Of IrsFormData1099b)
    Public Overridable Property IrsFormData1099Cap As DbSet(Of IrsFormData1099Cap)
    Public Overridable Property IrsFormData1099Div As DbSet(Of IrsFormData1099Div)
    Public Overridable Property IrsFormData1099Int As DbSet(Of IrsFormData1099Int)
    Public Overridable Property IrsFormData1099Ltc As DbSet(Of IrsFormData1099Ltc)
    Public Overridable Property IrsFormData1099Oid As DbSet(Of IrsFormData1099Oid)
    Public Overridable Property IrsFormData1099Q As DbSet(Of IrsFormData1099Q)
    Public Overridable Property IrsFormData1099Sa As DbSet(Of IrsFormData1099Sa)
    Public Overridable Property IrsFormData3921 As DbSet(Of IrsFormData3921)
    Public Overridable Property IrsFormData3922 As DbSet(Of IrsFormData3922)
    Public Overridable Property IrsFormData5498Esa As DbSet(Of IrsFormData5498Esa)
    Public Overridable Property IrsFormData5498Sa As DbSet(Of IrsFormData5498Sa)
    Public Overridable Property IrsFormDataW2c As DbSet(Of IrsFormDataW2c)
    ''' <summary>
    ''' No set exists for IrsFormData1099G, so that type stays outside the model.
    ''' </summary>
    Public Overridable Property IrsFormDataW2g As DbSet(Of IrsFormDataW2g)
End Class
