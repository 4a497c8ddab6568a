Imports System.Data.Entity

''' <summary>
''' Second context over the same data file (connection string "TaxSoftwareDBModelContainer"), used for
''' short units of work: Excel-import errors and the valid EIN prefixes.
''' </summary>
<DbConfigurationType(GetType(SQLiteConfiguration))>
Public Class TaxSoftwareDBModelContainer
    Inherits DbContext

    Public Sub New()
        MyBase.New("name=TaxSoftwareDBModelContainer")
    End Sub

    Public Overridable Property ErrorExcels As DbSet(Of ErrorExcel)
    Public Overridable Property lkupEinValidPrefixes As DbSet(Of lkupEinValidPrefix)
End Class
