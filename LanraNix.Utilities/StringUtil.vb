Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

''' <summary>
''' String helpers for imported and stored values. A module, so files that import LanraNix.Utilities call
''' GetLeft unqualified and a String calls GetRight as an extension.
''' </summary>
Public Module StringUtil

    ''' <summary>
    ''' The button the user picked in the last MyMsg.XMsgBox.
    ''' </summary>
    Public Property RetVar As MsgBoxResult

    ''' <summary>
    ''' The first length characters of the value (a DataRow cell as well). Nothing or DBNull gives "".
    ''' </summary>
    Public Function GetLeft(value As Object, length As Integer) As String
        Dim text As String = If(value Is Nothing OrElse IsDBNull(value), String.Empty, value.ToString())
        Return If(text.Length <= length, text, text.Substring(0, Math.Max(length, 0)))
    End Function

    ''' <summary>
    ''' The last length characters of the value. Nothing gives "".
    ''' </summary>
    <Extension>
    Public Function GetRight(value As String, length As Integer) As String
        If value Is Nothing Then Return String.Empty
        Return If(value.Length <= length, value, value.Substring(value.Length - Math.Max(length, 0)))
    End Function

    ''' <summary>
    ''' The letters and digits of the value, in order.
    ''' </summary>
    Public Function AlphaNumericOnly(value As String) As String
        If value Is Nothing Then Return String.Empty
        Return New String(value.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
    End Function

    ''' <summary>
    ''' A number of ten digits as "(###) ###-####". Anything else is returned as given, for the validators to
    ''' report.
    ''' </summary>
    Public Function NorthAmericaPhoneNumber(value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim digits As String = Regex.Replace(value, "\D", "")
        If digits.Length <> 10 Then Return value
        Return "(" & digits.Substring(0, 3) & ") " & digits.Substring(3, 3) & "-" & digits.Substring(6)
    End Function

    ''' <summary>
    ''' A nine-digit tax ID as an SSN (###-##-####) or an EIN (##-#######). Anything else is returned as given.
    ''' </summary>
    Public Function GetFormattedTaxId(taxId As String, isSsn As Boolean) As String
        If taxId Is Nothing Then Return String.Empty
        Dim digits As String = Regex.Replace(taxId, "\D", "")
        If digits.Length <> 9 Then Return taxId
        If isSsn Then Return digits.Substring(0, 3) & "-" & digits.Substring(3, 2) & "-" & digits.Substring(5)
        Return digits.Substring(0, 2) & "-" & digits.Substring(2)
    End Function

End Module
