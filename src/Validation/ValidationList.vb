' Checks amount and state-information strings for tax-form fields, and provides helpers that strip
' commas and format or test amounts. The three amount validators accept an empty, "0" or "0.00"
' input outright. Otherwise they remove commas and only ever change a True result to False, so any
' failing rule wins. CheckAmtZero and CheckAmtWithSign compare FormatNumber's zero-allowed output
' with "0.00" before falling back to Val. DecimalPoint is shared module state read by the length
' rules.
Imports LanraNix.TaxSoftware.Model
Namespace Validation
Public Module ValidationList
    ''' <summary>
    ''' The amount validators reject an amount longer than ten characters that does not contain this
    ''' marker.
    ''' </summary>
    Public Property DecimalPoint As String = "."
    ''' <summary>
    ''' Only a leading minus fails: "-1,000" becomes "-1000" and returns False, while non-numeric
    ''' text such as "abc" still returns True.
    ''' </summary>
    Function ValidateIrsAmountWithZeroAllowed(amount As String) As Boolean
        Dim tempAmount As String = String.Empty
        ValidateIrsAmountWithZeroAllowed = True
        If {String.Empty, "0", "0.00"}.Any(Function(s) s.Equals(amount, StringComparison.CurrentCultureIgnoreCase)) Then
            ValidateIrsAmountWithZeroAllowed = True
        Else
            If amount.Length > 0 Then
                tempAmount = Replace(amount, ",", String.Empty)
            End If
            If tempAmount.StartsWith("-", StringComparison.Ordinal) Then
                ValidateIrsAmountWithZeroAllowed = False
            End If
        End If
    End Function
    ' Careful when using the Function
    Function IsValidIrsAmount(amount As String) As Boolean
        Dim tempAmount As String = String.Empty
        IsValidIrsAmount = True
        If {String.Empty, "0", "0.00"}.Any(Function(s) s.Equals(amount, StringComparison.CurrentCultureIgnoreCase)) Then
            IsValidIrsAmount = True
        Else
            If amount.Length > 0 Then
                tempAmount = Replace(amount, ",", String.Empty)
            End If
            ' Two rule chains run one after the other, and the second can only add a failure.
            ' "12,345,678,901" becomes "12345678901", eleven characters with no decimal point, so
            ' it fails. "1234567890.12" is thirteen characters, contains a point and is numeric,
            ' so it passes.
            If tempAmount.Length > 13 Then
                IsValidIrsAmount = False
            ElseIf tempAmount.StartsWith("-", StringComparison.Ordinal) Then
                IsValidIrsAmount = False
            End If
            If tempAmount.Length > 10 AndAlso InStr(tempAmount, DecimalPoint) = 0 Then
                IsValidIrsAmount = False
            ElseIf Not IsNumeric(tempAmount) Then
                IsValidIrsAmount = False
            End If
        End If
    End Function
    ' Careful when using the Function
    Function IsValid1099BAmount(amount As String) As Boolean
        ' Same rules as IsValidIrsAmount except that a leading minus is accepted, so "-2,500.00"
        ' passes.
        Dim tempAmount As String = String.Empty
        IsValid1099BAmount = True
        If {String.Empty, "0", "0.00"}.Any(Function(s) s.Equals(amount, StringComparison.CurrentCultureIgnoreCase)) Then
            IsValid1099BAmount = True
        Else
            If amount.Length > 0 Then
                tempAmount = Replace(amount, ",", String.Empty)
            End If
            If tempAmount.Length > 13 Then
                IsValid1099BAmount = False
            End If
            If tempAmount.Length > 10 AndAlso InStr(tempAmount, DecimalPoint) = 0 Then
                IsValid1099BAmount = False
            ElseIf Not IsNumeric(tempAmount) Then
                IsValid1099BAmount = False
            End If
        End If
    End Function
    ''' <summary>
    ''' Passes when code, ID and income are all empty or Nothing. Otherwise income, after comma
    ''' removal, must be at most thirteen characters and not negative. The ByRef arguments are only
    ''' read.
    ''' </summary>
    Function IsValidStateInfo(ByRef stateCode As String, ByRef stateId As String, ByRef stateIncome As String) As Boolean
        Dim tempStateIncome As String = String.Empty
        Dim tempStateCode As String = If(stateCode, String.Empty)
        Dim tempStateId As String = If(stateId, String.Empty)
        Dim tempLocalInc As String = If(stateIncome, String.Empty)
        IsValidStateInfo = True
        If tempStateCode = String.Empty AndAlso tempStateId = String.Empty AndAlso tempLocalInc = String.Empty Then
            IsValidStateInfo = True
        Else
            If tempLocalInc.Length > 0 Then
                tempStateIncome = Replace(tempLocalInc, ",", String.Empty)
            End If
            If tempStateIncome.Length > 13 Then
                IsValidStateInfo = False
            ElseIf tempStateIncome.StartsWith("-", StringComparison.Ordinal) Then
                IsValidStateInfo = False
            End If
            ' When income is positive or empty, code and ID must be both present or both absent:
            ' code "CA" with no ID and income "100" fails. An income such as "0" skips this
            ' pairing rule.
            If Val(tempStateIncome) > 0 Then
                If tempStateCode.Length = 0 AndAlso tempStateId.Length > 0 Then
                    IsValidStateInfo = False
                ElseIf tempStateCode.Length > 0 AndAlso tempStateId.Length = 0 Then
                    IsValidStateInfo = False
                End If
            End If
            If tempStateIncome.Length = 0 Then
                If tempStateCode.Length = 0 AndAlso tempStateId.Length > 0 Then
                    IsValidStateInfo = False
                ElseIf tempStateCode.Length > 0 AndAlso tempStateId.Length = 0 Then
                    IsValidStateInfo = False
                End If
            End If
        End If
    End Function
    Function CheckAmtField(strValue As String) As String
        strValue = strValue.Replace(",", "")
        Return strValue
    End Function
    ''' <summary>
    ''' Non-numeric input gives an empty string. A nonzero value becomes two places with separators,
    ''' so "1234.5" gives "1,234.50". Zero gives "0.00" with isAllowZero and empty otherwise. The
    ''' zero tests read the formatted text, so "0.004" becomes "0.00" and then counts as zero.
    ''' </summary>
    Function FormatNumber(ByRef strInput As String, Optional ByVal isAllowZero As Boolean = False) As String
        Dim strFormattedNumber As String = String.Empty
        If IsNumeric(strInput) Then
            Dim tmp As String = CStr(CDec(strInput))
            If Val(tmp) <> 0 Then
                tmp = CDec(strInput).ToString("#,###,###,##0.00")
            End If
            If Val(tmp) = 0 AndAlso Not isAllowZero Then
                tmp = String.Empty
            End If
            If Val(tmp) = 0 AndAlso isAllowZero Then
                tmp = CDec(strInput).ToString("#,###,###,##0.00")
            End If

            strFormattedNumber = tmp
        End If
        Return strFormattedNumber
    End Function
    ''' <summary>
    ''' True for zero or a positive amount; false for empty, negative or non-numeric text. The
    ''' "0.00" comparison catches "0", "0.0" or "0,000". Val stops at the first comma, so "1,500"
    ''' reads as 1 and still counts as positive.
    ''' </summary>
    Function CheckAmtZero(num As String) As Boolean
        If String.IsNullOrEmpty(num) Then
            Return False ' empty string
        End If
        If (FormatNumber(num.Trim().Replace(",", String.Empty), True).ToString = "0" Or FormatNumber(num.Trim().Replace(",", String.Empty), True).ToString = "0.00") Then
            Return True ' if zero return true
        End If
        If Val(num) > 0 Then
            Return True ' value
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same as CheckAmtZero, but any nonzero Val result passes, so "-25" returns True.
    ''' </summary>
    Function CheckAmtWithSign(num As String) As Boolean
        If String.IsNullOrEmpty(num) Then
            Return False ' empty string
        End If
        If (FormatNumber(num.Trim().Replace(",", String.Empty), True).ToString = "0" Or FormatNumber(num.Trim().Replace(",", String.Empty), True).ToString = "0.00") Then
            Return True ' if zero return true
        End If
        If Val(num) <> 0 Then
            Return True ' value
        End If
        Return False
    End Function
End Module
End Namespace
