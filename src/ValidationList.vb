' Provides string checks for IRS amounts and state details, a number formatter, and wrappers that
' forward to Validation.ValidationList. Because this is a module, its members are shared by every
' caller. That includes the settable DecimalPoint used by isValidIrsAmount, so changing it alters
' amount checking everywhere.
Imports System
Imports LanraNix.Utilities

Public Module ValidationList

    Public Property DecimalPoint As String = "."

#Region " Commen validation functions "
    ''' <summary>
    ''' The result starts True and each rule can only lower it. Commas are removed, and then a value
    ''' fails if it is over 13 characters, starts with a minus, is over 10 characters with no
    ''' decimal point, or is not numeric. "12,345,678,901" leaves 11 digits with no point and fails,
    ''' while "123456789.00" passes.
    ''' </summary>
    Public Function isValidIrsAmount(ByVal amount As String) As Boolean
        Dim result As Boolean = True
        Dim temp As String

        If {"", "0", "0.00"}.Any(Function(a) a.Equals(amount, StringComparison.CurrentCultureIgnoreCase)) Then
            result = True
        Else
            If amount.Length > 0 Then
                temp = Replace(amount, ",", "")
            End If

            If temp.Length > 13 Then
                result = False
            ElseIf temp.StartsWith("-") Then
                result = False
            End If

            If temp.Length > 10 AndAlso InStr(temp, DecimalPoint) = 0 Then
                result = False
            ElseIf IsNumeric(temp) = False Then
                result = False
            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' All three empty is valid. Otherwise, with commas removed, the income fails if it is over 13
    ''' characters or starts with a minus. When the income is positive or empty, the state code and
    ''' ID must be both present or both absent. "CA" with no ID and income "100" fails, but income
    ''' "0" skips the pairing test.
    ''' </summary>
    Public Function isValidStateInfo(ByRef stateCode As String, ByRef stateId As String, ByRef stateIncome As String) As Boolean
        Dim result As Boolean, temp As String = String.Empty
        Dim sCode As String = If(stateCode, String.Empty), sNo As String = If(stateId, String.Empty), sAmt As String = If(stateIncome, String.Empty)

        result = True

        If sCode = String.Empty AndAlso sNo = String.Empty AndAlso sAmt = String.Empty Then
            result = True

        Else

            If sAmt.Length > 0 Then
                temp = Replace(sAmt, ",", "")

            End If

            If temp.Length > 13 Then
                result = False
            ElseIf temp.StartsWith("-") Then
                result = False
            End If

            If Val(temp) > 0 Then
                If sCode.Length = 0 AndAlso sNo.Length > 0 Then
                    result = False
                ElseIf sCode.Length > 0 AndAlso sNo.Length = 0 Then
                    result = False
                End If
            End If

            If temp.Length = 0 Then
                If sCode.Length = 0 AndAlso sNo.Length > 0 Then
                    result = False
                ElseIf sCode.Length > 0 AndAlso sNo.Length = 0 Then
                    result = False
                End If
            End If

        End If

        Return result
    End Function

    ''' <summary>
    ''' Strips commas only. strValue must not be Nothing, since Replace is called on it.
    ''' </summary>
    Public Function CheckAmtField(ByVal strValue As String) As String
        strValue = strValue.Replace(",", "")
        Return strValue

    End Function

    ''' <summary>
    ''' Positive values get separators and two decimals, so "1234.5" becomes "1,234.50". Zero
    ''' becomes "" unless isAllowZero is set, which gives "0.00". "0.001" formats to "0.00" and so
    ''' also becomes "". Non-numeric input returns Nothing.
    ''' </summary>
    Public Function FormatNumber(ByRef strInput As String, Optional ByVal isAllowZero As Boolean = False) As String
        If IsNumeric(strInput) Then
            Dim strValue As String = CStr(CDec(strInput))
            If (Val(strValue) > 0) Then
                strValue = CDec(strInput).ToString("#,###,###,##0.00")
            End If
            If (Val(strValue) = 0 AndAlso isAllowZero = False) Then
                strValue = ""
            End If
            If (Val(strValue) = 0) Then
                If isAllowZero Then
                    strValue = CDec(strInput).ToString("#,###,###,##0.00")
                End If
            End If
            FormatNumber = strValue
        End If
    End Function

    ' The amount checks of Validation.ValidationList, under the names these validators call.
    Public Function IsValid1099BAmount(ByVal amount As String) As Boolean
        Return Validation.ValidationList.IsValid1099BAmount(amount)
    End Function

    Public Function ValidateIrsAmountWithZeroAllowed(ByVal amount As String) As Boolean
        Return Validation.ValidationList.ValidateIrsAmountWithZeroAllowed(amount)
    End Function

    Public Function CheckAmtZero(ByVal num As String) As Boolean
        Return Validation.ValidationList.CheckAmtZero(num)
    End Function

    ''' <summary>
    ''' True when an amount was entered, zero included (CheckAmtZero).
    ''' </summary>
    Public Function IsValidAmtOrZero(ByVal amount As String) As Boolean
        ' Gives the same result as CheckAmtZero for any input.
        Return Validation.ValidationList.CheckAmtZero(amount)
    End Function
#End Region

End Module
