Imports System.Data.SqlClient
Imports LanraNix.Utilities
Imports System.Text.RegularExpressions

Public Module ExcelUtil
    Private objExcel As Object
    Private objWorkbook As Object
    Private objWorksheet As Object

    Public Class ParametersImportExcel
        Public Property WorksheetName As String = String.Empty
    End Class

    Public Const sqlString As String = "Data Source=sqlhost.example\SSVR2014;Initial Catalog=LanraNixTaxSoftware;Integrated Security=SSPI"

    ''' <summary>
    ''' This function will validate Tax ID. It removes the '-' and checks if the remaining 9 chars are numeric
    ''' </summary>
    ''' <param name="strInput"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckTaxId(ByVal strInput As String, ByVal TaxIdType As String) As String
        Dim strScratch As String
        Dim strError As String = Nothing
        If strInput = "" Then
            'Invalid Tax Id 
            strError = TaxIdType & " is required."
            Return strError
        End If
        strScratch = Replace(strInput, "-", "")
        ' Dashes are removed before this test, so "12-3456789" and "123-45-6789" both reduce
        ' to the nine digits "123456789" and pass on to the format checks.
        If Not IsNumeric(strScratch) OrElse Len(strScratch) <> 9 Then
            'Invalid Tax Id 
            strError = TaxIdType & " is invalid"
            Return strError
        End If

        ' A 10-character ID must be in EIN form, with its dash at index 2, as in "12-3456789".
        If strInput.Length = 10 AndAlso strInput.Substring(2, 1) <> "-" Then
            'Invalid Tax Id 
            strError = TaxIdType & " is not in proper format"
        ElseIf (strInput.Length <> 10 AndAlso strInput.Substring(2, 1) = "-") Then
            'Invalid Tax Id 
            strError = TaxIdType & " is incorrect"
        ElseIf (strInput.Length <> 11 AndAlso strInput.Substring(3, 1) = "-") Then
            'Invalid Tax Id 
            strError = TaxIdType & " is incorrect"
        ElseIf (strInput.Length = 11 AndAlso strInput <> "APPLIED FOR" AndAlso strInput.Substring(3, 1) <> "-") Then
            'Invalid Tax Id 
            strError = TaxIdType & " is incorrect"
        ElseIf (strInput.Substring(2, 1) <> "-" AndAlso strInput.Substring(3, 1) <> "-") Then
            'Invalid Tax Id 
            strError = TaxIdType & " is not in proper format"
        ElseIf (strInput.Length = 11 AndAlso strInput <> "APPLIED FOR") Then
            If Not ValidationTaxId.IsValidSocSecNum(strInput, False) Then
                strError = TaxIdType & " is invalid"
            Else
                strError = strInput
            End If
        ElseIf strInput.Length = 10 Then
            ' The EIN prefix is the first two characters, for example "12" in "12-3456789".
            If Not ValidationTaxId.IsValidEinPrefix(StringUtil.GetLeft(strInput, 2)) Then
                strError = TaxIdType & " is invalid"
            Else
                strError = strInput
            End If
        End If
        Return strError

    End Function
    ''' <summary>
    ''' This function will validate State Name.
    ''' </summary>
    ''' <param name="strCountry"></param>
    ''' <param name="strState"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckStateName(strCountry As String, strState As String) As String
        Dim strError As String
        strError = strState
        ' A missing or empty country is treated as US. Comparing to Nothing is also true for
        ' "", and OrElse stops before Length is read.
        If UCase(strCountry) = "US" OrElse strCountry = Nothing OrElse strCountry.Length = 0 Then
            If strState = String.Empty Then
                strError = "State is required."
            End If
        End If
        Return strError
    End Function
    ''' <summary>
    ''' This function will validate Zip Code.
    ''' </summary>
    ''' <param name="strCountry"></param>
    ''' <param name="strZIP"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckZipCode(strCountry As String, strZIP As String) As String
        Dim strError As String
        strError = strZIP
        If UCase(strCountry) = "US" OrElse strCountry = Nothing OrElse strCountry.Length = 0 Then
            ' An empty ZIP is not an error. The empty string is returned as the value.
            If String.IsNullOrEmpty(strZIP) Then
                strError = ""
                Return strError
            End If
            ' A trailing dash is dropped from the returned value, so "12345-" comes back as
            ' "12345". The checks below still test the original text.
            If strZIP.Substring(strZIP.Length - 1) = "-" Then
                strError = Replace(strZIP, "-", "")
            End If
            ' The patterns are not anchored, so the length checks carry the exact-match rule.
            ' Accepted forms are "12345-6789" (10), "12345" (5) and "12345-" (6).
            If ((strZIP & "").Length <> 10 OrElse Not Regex.IsMatch(strZIP, "\d{5,5}-\d{4,4}")) Then
                If ((strZIP & "").Length <> 5 OrElse Not Regex.IsMatch(strZIP, "\d{5,5}")) Then
                    If ((strZIP & "").Length <> 6 OrElse Not Regex.IsMatch(strZIP, "\d{5,5}-")) Then
                        strError = "Zip code is invalid."
                    End If
                End If
            End If
            ' No more than nine digits may remain once the dashes are removed.
            If strZIP.Replace("-", String.Empty).Length > 9 Then
                strError = "Zip code is invalid."
            End If
        Else
            ' For a non-US country the ZIP is ignored and "" is returned.
            strError = ""
        End If
        Return strError
    End Function
    ''' <summary>
    ''' This function will validate Province.
    ''' </summary>
    ''' <param name="strCountry"></param>
    ''' <param name="strProvince"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckProvince(strCountry As String, strProvince As String) As String
        Dim strError As String
        strError = strProvince
        ' Only "CA", in any letter case, requires a province. Every other country returns "".
        If UCase(strCountry) = "CA" Then
            If strProvince = String.Empty Then
                strError = "Province is required."
            End If
        Else
            strError = ""
        End If
        Return strError
    End Function
    ''' <summary>
    ''' This function will validate Postal Code.
    ''' </summary>
    ''' <param name="strCountry"></param>
    ''' <param name="strPostal"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckPostalCode(strCountry As String, strPostal As String) As String
        Dim strError As String
        strError = strPostal
        If UCase(strCountry) = "CA" Then
            If strPostal = String.Empty Then
                strError = "Postal code is invalid."
            ElseIf (strPostal & "").Length > 7 Or Not Regex.IsMatch(strPostal, "^[ABCEGHJKLMNPRSTVXY]{1}\d{1}[A-Z]{1} *\d{1}[A-Z]{1}\d{1}$") Then
                strError = "Postal code is invalid."
            End If
        Else
            strError = ""
        End If
        Return strError
    End Function

    ''' <summary>
    ''' This function will validate State Info.
    ''' </summary>
    ''' <param name="strStateId"></param>
    ''' <param name="strStateNumber"></param>
    ''' <param name="strIncomeTax"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckStateInfo(strStateId As String, strStateNumber As String, strIncomeTax As String) As String
        Dim strError As String
        strError = strStateNumber
        ' The comparison is on text, so only the exact string "0.00" counts as zero. Text such
        ' as "0" still triggers the checks.
        If strIncomeTax <> String.Empty AndAlso strIncomeTax <> "0.00" Then
            ' Together, these three tests report an error whenever either the state ID or the
            ' state number is empty.
            If strStateId = String.Empty AndAlso strStateNumber <> String.Empty Then
                strError = "State info required"
            End If
            If strStateId <> String.Empty AndAlso strStateNumber = String.Empty Then
                strError = "State info required"
            End If
            If strStateId = String.Empty AndAlso strStateNumber = String.Empty Then
                strError = "State info required"
            End If
        End If
        Return strError
    End Function

    Public Function AmountValid(ByRef strAmount As String, strColumn As String) As String
        Dim strError As String = Nothing
        If strAmount = "" Then
            strError = ""
            Return strError
        End If
        Dim result As Decimal
        If Not Decimal.TryParse(strAmount, result) Then
            ' The box label drops "f" and "BOX" case-sensitively, so "BOX1f" is shown as "1".
            strError = "Invalid amount in Box " & Replace(Replace(strColumn, "f", ""), "BOX", "")
            Return strError
        End If
        If strAmount.Length > 0 Then
            strAmount = Replace(strAmount, ",", String.Empty)
            If IsNumeric(strAmount) Then
                strAmount = String.Format("{0:0.00}", CDec(strAmount))
                strError = strAmount
            Else
                strError = "Invalid amount in Box " & Replace(Replace(strColumn, "f", ""), "BOX", "")
                Return strError
            End If
            ' Thirteen characters allow ten integer digits plus ".00". A minus sign counts
            ' toward the 13.
            If CDec(strAmount).ToString("##0.00").Length > 13 Then
                strError = "Invalid amount in Box " & Replace(Replace(strColumn, "f", ""), "BOX", "")
                Return strError
            End If
        End If
        Return strError
    End Function
    ''' <summary>
    ''' This function will validate the Boolean value
    ''' </summary>
    ''' <param name="strIn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BooleanCheck(ByVal strIn As String) As String
        ' strIn must not be Nothing, because Trim is called on it.
        Dim strScratch As String
        If UCase(strIn.Trim) = "TRUE" Then
            strScratch = "True"
        Else
            strScratch = "False"
        End If
        Return strScratch
    End Function
    ''' <summary>
    ''' This function will assign the Excel range
    ''' </summary>
    ''' <param name="strExcelFile"></param>
    ''' <param name="intCount"></param>
    ''' <remarks></remarks>
    Public Sub ExcelDataRange(strExcelFile As String, intCount As Integer)
        Dim data_range As String
        Select Case strExcelFile
            Case "1098"
                data_range = "AN" & intCount
            Case "1099MISC"
                data_range = "AN" & (intCount + 9)
            Case "Recipient List"
                data_range = "AN" & intCount
        End Select
    End Sub
    ''' <summary>
    ''' This function will return amount in the proper format
    ''' </summary>
    ''' <param name="strAmount"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAmount(ByVal strAmount As Object) As String
        ' The value is changed to text first. Non-numeric text is returned as it is, without
        ' commas.
        strAmount = strAmount.ToString
        If strAmount IsNot DBNull.Value Then
            If strAmount.Length > 0 Then
                strAmount = Replace(CStr(strAmount), ",", String.Empty)
                If IsNumeric(strAmount) Then
                    Dim amountValue As Decimal
                    If Decimal.TryParse(CStr(strAmount), amountValue) Then
                        ' Commas are removed and two decimals are fixed, so "1,234.5" becomes
                        ' "1234.50".
                        strAmount = String.Format("{0:0.00}", amountValue)
                    Else
                        strAmount = String.Format("{0:0.00}", strAmount)
                    End If
                End If
            End If
        Else
            strAmount = String.Empty
        End If
        Return CStr(strAmount)
    End Function

    ''' <summary>
    ''' A TIN cell with no digit (empty, spaces or only the dashes of the mask) is stored as an
    ''' empty TIN; any other text is returned as it is.
    ''' </summary>
    Public Function BlankTinInput(ByVal strTin As String) As String
        Return If(strTin.Any(Function(c) Char.IsDigit(c)), strTin, String.Empty)
    End Function

    ''' <summary>
    ''' Box 13c of 5498 in the form the validator lists: upper case without spaces, so
    ''' "eo 13239" gives "EO13239" and "pl 115-97" gives "PL115-97".
    ''' </summary>
    Public Function ArrangeCode13Of5498(ByVal strCode As String) As String
        Return UCase(Replace(strCode, " ", String.Empty))
    End Function

    ''' <summary>
    ''' Box 14b of 5498 in the form the validator lists: upper case without spaces ("q r" gives "QR").
    ''' </summary>
    Public Function ArrangeCode14Of5498(ByVal strCode As String) As String
        Return UCase(Replace(strCode, " ", String.Empty))
    End Function


End Module
