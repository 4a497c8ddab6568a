Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>The program's user and registration (table Preparer, one row).</summary>
<Table("Preparer")>
Public Class Preparer
    <Key, DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property Id As Integer
    Public Property ProductName As String
    Public Property ProductKey As String
End Class
