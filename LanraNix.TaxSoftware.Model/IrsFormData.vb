Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

' The form tables IrsFormData<form>: one row per form of a recipient (RecipientId = Recipient.Id), numbered per
' recipient by ClientId (text). Only the columns read through Entity Framework are mapped; the forms are written
' with SQL.

<Table("IrsFormData1095B")>
Public Class IrsFormData1095B
    ''' <summary>
    ''' Identity key: the data file assigns it on insert, and EF does not send a value for it.
    ''' </summary>
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    ''' <summary>
    ''' A plain integer with no navigation property or ForeignKey, so EF loads no Recipient with it;
    ''' join on Recipient.Id by hand.
    ''' </summary>
    Public Property RecipientId As Integer
    ''' <summary>
    ''' Text, so ordering by it is lexical and "10" sorts before "2"; convert it to a number before
    ''' taking the next one.
    ''' </summary>
    Public Property ClientId As String
End Class

''' <summary>
''' The Table attribute fixes the name; without it, EF6 conventions would look for a pluralized
''' table such as IrsFormData1098s.
''' </summary>
<Table("IrsFormData1098")>
Public Class IrsFormData1098
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' Has the same three mapped columns as every form class here; a new form table follows this
''' pattern and also needs a DbSet in TaxSoftwareDataEntities.
''' </summary>
<Table("IrsFormData1098E")>
Public Class IrsFormData1098E
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData1099A")>
Public Class IrsFormData1099A
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' The lowercase b stands as the table is named; SQLite matches table names without regard to case.
''' </summary>
<Table("IrsFormData1099b")>
Public Class IrsFormData1099b
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData1099Cap")>
Public Class IrsFormData1099Cap
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' EF knows only these three columns, so reading any other column of the table means SQL through
''' DbUtils.
''' </summary>
<Table("IrsFormData1099Div")>
Public Class IrsFormData1099Div
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>Names the table IrsFormData1099G for NameOf; not mapped.</summary>
Public Class IrsFormData1099G
End Class

''' <summary>
''' IrsFormData1099G above has no attributes, no properties and no DbSet, so it is not in the model
''' and EF cannot query its table.
''' </summary>
<Table("IrsFormData1099Int")>
Public Class IrsFormData1099Int
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData1099Ltc")>
Public Class IrsFormData1099Ltc
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData1099Oid")>
Public Class IrsFormData1099Oid
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' ClientId counts per recipient, so the same ClientId recurs under different RecipientId values;
''' filter on both columns.
''' </summary>
<Table("IrsFormData1099Q")>
Public Class IrsFormData1099Q
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData1099Sa")>
Public Class IrsFormData1099Sa
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' 3921 and 3922 each have their own table and class, even though their mapped shapes are
''' identical.
''' </summary>
<Table("IrsFormData3921")>
Public Class IrsFormData3921
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData3922")>
Public Class IrsFormData3922
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData5498Esa")>
Public Class IrsFormData5498Esa
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormData5498Sa")>
Public Class IrsFormData5498Sa
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

''' <summary>
''' The lowercase c here, like the g of IrsFormDataW2g, stands as the table is named.
''' </summary>
<Table("IrsFormDataW2c")>
Public Class IrsFormDataW2c
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    Public Property ClientId As String
End Class

<Table("IrsFormDataW2g")>
Public Class IrsFormDataW2g
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property RecipientId As Integer
    ''' <summary>
    ''' ClientId carries no Required or length attribute, so EF accepts Nothing and text of any
    ''' length for it.
    ''' </summary>
    Public Property ClientId As String
End Class
