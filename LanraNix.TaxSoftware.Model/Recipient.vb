Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' A recipient of a payer (table Recipient): FilerId is the payer. The form tables' RecipientId is this Id.
''' </summary>
<Table("Recipient")>
Public Class Recipient
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property FilerId As Integer
End Class
