Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' A payer (table Filer): its name, address and TIN are in the BusinessEntity row FilerEntityId.
''' </summary>
<Table("Filer")>
Public Class Filer
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property FilerEntityId As Integer

    <ForeignKey("FilerEntityId")>
    Public Overridable Property BusinessEntity As BusinessEntity
End Class
