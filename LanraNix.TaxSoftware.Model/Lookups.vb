Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>A country (table lkupCountry).</summary>
<Table("lkupCountry")>
Public Class lkupCountry
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property Code As String
    Public Property Name As String
End Class

''' <summary>A state or province of a country (table lkupStateOrProvince).</summary>
<Table("lkupStateOrProvince")>
Public Class lkupStateOrProvince
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property CountryCode As String
    Public Property StateOrProvinceCode As String
    Public Property Name As String
    Public Property IrsStateCode As String
End Class

''' <summary>A two-digit EIN prefix the IRS assigns (table lkupEinValidPrefixes).</summary>
<Table("lkupEinValidPrefixes")>
Public Class lkupEinValidPrefix
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property EinPrefix As String
End Class
