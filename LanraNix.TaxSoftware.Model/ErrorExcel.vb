Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' One error row of an Excel import (table ErrorExcel), kept per payer until the next import.
''' </summary>
<Table("ErrorExcel")>
Public Class ErrorExcel
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property FilerId As Long
    Public Property RecordCountPerFiler As Integer
    Public Property TaxId As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property CompanyName As String
    Public Property Address1 As String
    Public Property Address2 As String
    Public Property City As String
    Public Property State As String
    Public Property Zip As String
    Public Property FileType As String
    Public Property ValidationError As String
End Class
