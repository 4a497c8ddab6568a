Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' A recipient of a payer (table Recipient): links the payer (FilerId) to the recipient's BusinessEntity
''' (RecipientEntityId). The form tables' RecipientId is this Id.
''' </summary>
<Table("Recipient")>
Public Class Recipient
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property FilerId As Integer
    Public Property RecipientEntityId As Integer
    Public Property FilerRecipientNumber As String

    <ForeignKey("RecipientEntityId")>
    Public Overridable Property BusinessEntity As BusinessEntity
    <ForeignKey("FilerId")>
    Public Overridable Property Filer As Filer
End Class
