Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' A payer or a recipient (table BusinessEntity). EntityType is "C" (company) or "P" (person); TaxId holds
''' the encrypted TIN.
''' </summary>
<Table("BusinessEntity")>
Public Class BusinessEntity
    ''' <summary>
    ''' Filled by the data file on insert; Filer.FilerEntityId points at this value.
    ''' </summary>
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property EntityType As String
    Public Property EntityName1 As String
    Public Property EntityName2 As String
    Public Property PersNameFirst As String
    Public Property PersNameMiddle As String
    Public Property PersNameLast As String
    Public Property PersNameSuffix As String
    ''' <summary>
    ''' Match stored values against DataEncryption.Encrypt of the search TIN, since equal TINs give
    ''' equal ciphertext; Decrypt hands back a value that is not a ciphertext unchanged.
    ''' </summary>
    Public Property TaxId As String
    ''' <summary>
    ''' Nullable, so a flag that was never set reads as Nothing, which is distinct from False.
    ''' </summary>
    Public Property IsTaxIdSSN As Boolean?
    Public Property AddressStreetLine1 As String
    Public Property AddressStreetLine2 As String
    Public Property AddressCity As String
    Public Property AddressStateOrProvince As String
    Public Property AddressPostalCode As String
    Public Property AddressCountryCode As String
    Public Property Phone As String
    Public Property Fax As String
    Public Property EMail As String
    Public Property CompContactName As String
    Public Property CompContactEmail As String
    ''' <summary>
    ''' Holds a KindOfPayerEnum description; three members share "Railroad (CT-1)", so the stored
    ''' text alone cannot tell those three apart.
    ''' </summary>
    Public Property CompKindOfPayer As String
    Public Property CompKindOfEmployer As String
    Public Property CompOfficeCode As String
    Public Property ControlId As String
    Public Property Description As String
End Class
