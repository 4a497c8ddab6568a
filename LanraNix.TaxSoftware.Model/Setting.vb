Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>Prior-year rollover state (table Setting, one row with SoftwareId 1).</summary>
<Table("Setting")>
Public Class Setting
    <Key, DatabaseGenerated(DatabaseGeneratedOption.None)>
    Public Property SoftwareId As Integer
    Public Property Status As String
End Class
