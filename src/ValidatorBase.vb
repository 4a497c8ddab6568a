Imports System.Text.RegularExpressions

''' <summary>
''' Base of the form validators in this folder. The checks both validator families share live in
''' Validation.ValidatorBase; this class adds those only these validators use.
''' </summary>
Public MustInherit Class ValidatorBase
    Inherits Validation.ValidatorBase

    Protected ReadOnly FirstDayOfTheYear As String = "1/1/" & BaseVm.SoftwareTaxYear
    Protected ReadOnly LastDayOfTaxYear As String = "12/31/" & BaseVm.SoftwareTaxYear
    Protected ReadOnly FirstDayOfNextApril As String = "4/1/" & (BaseVm.SoftwareTaxYear + 1)

    Protected Const HouseHoldWages As String = "$3,000.00"
    Protected Const Code12FFLimit As String = "$13,100.00"

    ''' <summary>
    ''' Box 4 (federal income tax withheld) may not exceed these shares of the amounts it is
    ''' withheld from: the backup withholding rate for dividends and interest; MISC and NEC apply
    ''' their 35% to the whole total.
    ''' </summary>
    Protected Const FedTaxWithholdDIV As Decimal = 0.24D
    Protected Const FedTaxWithholdINT As Decimal = 0.24D
    Protected Const FedTaxWithholdMISC As Decimal = 1D
    Protected Const FedTaxWithholdNEC As Decimal = 1D
    Protected Const FedTaxWithheldLimit As String = "The federal income tax withheld in Box 4 is more than the amounts reported allow."

    Protected Const W2NotAvailTerritories As String = "Form W-2 cannot be filed for Guam, Puerto Rico, the Northern Mariana Islands, the U.S. Virgin Islands or American Samoa."

    ''' <summary>
    ''' The state codes Box 15 of Form W-2 takes: the 50 states and the District of Columbia.
    ''' </summary>
    Private Shared ReadOnly W2States As String() = {"AL", "AK", "AZ", "AR", "CA", "CO", "CT", "DE", "DC", "FL", "GA", "HI", "ID", "IL", "IN",
        "IA", "KS", "KY", "LA", "ME", "MD", "MA", "MI", "MN", "MS", "MO", "MT", "NE", "NV", "NH", "NJ", "NM", "NY", "NC", "ND", "OH", "OK",
        "OR", "PA", "RI", "SC", "SD", "TN", "TX", "UT", "VT", "VA", "WA", "WV", "WI", "WY"}

    ''' <summary>
    ''' The amount rule of ValidationList.isValidIrsAmount. With strField (the box, e.g. "f1a") an amount that
    ''' fails it is also reported, under the key CheckAmtField uses for that box.
    ''' </summary>
    Protected Function IsValidIrsAmount(ByVal amount As String, Optional ByVal strField As String = "") As Boolean
        Dim isValid As Boolean = ValidationList.isValidIrsAmount(amount)
        If Not isValid AndAlso Not String.IsNullOrEmpty(strField) AndAlso Not RetErrors.ContainsKey("InValid amount value|" & strField) Then
            RetErrors.Add("InValid amount value|" & strField, "Invalid amount in Box " & Replace(Replace(strField, "f", ""), "BOX", ""))
        End If
        Return isValid
    End Function

    ''' <summary>
    ''' The same amount rule, for the W-2 and W-2c amounts sent to the SSA.
    ''' </summary>
    Protected Function IsValidSsaAmount(ByVal amount As String) As Boolean
        Return ValidationList.isValidIrsAmount(amount)
    End Function

    ''' <summary>
    ''' True when the amount is empty or zero.
    ''' </summary>
    Protected Function IsNullOrZero(ByVal amount As String) As Boolean
        Return String.IsNullOrWhiteSpace(amount) OrElse Val(amount.Replace(",", "")) = 0
    End Function

    Protected Function CheckFifteenCharField(ByVal strValue As String, ByVal strField As String) As String
        Return CheckLength(strValue, strField, 15, "string")
    End Function

    Protected Function CheckTenCharField(ByVal strValue As String, ByVal strField As String) As String
        Return CheckLength(strValue, strField, 10, "string")
    End Function

    Protected Function CheckStringField36Chars(ByVal strValue As String, ByVal strField As String) As String
        Return CheckLength(strValue, strField, 36, "string")
    End Function

    ''' <summary>
    ''' Returns the code without surrounding spaces; a code longer than 3 characters is reported.
    ''' </summary>
    Protected Function CheckTTOC(ByVal strValue As String, ByVal strField As String) As String
        Return CheckLength(If(strValue, String.Empty).Trim(), strField, 3, "TTOC")
    End Function

    ''' <summary>
    ''' A filled value that is not a number is reported. The value is returned unchanged.
    ''' </summary>
    Protected Function CheckNumeric(ByVal strValue As String, ByVal strField As String) As String
        If Not String.IsNullOrEmpty(strValue) AndAlso Not IsNumeric(strValue) Then
            RetErrors.Add("InValid numeric value|" & strField, "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " must be a number.")
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' A filled value must be one of the IRS country codes (or their names). The value is
    ''' returned unchanged.
    ''' </summary>
    Protected Function CheckIrsCountryField(ByVal strValue As String, ByVal strField As String) As String
        If Not String.IsNullOrWhiteSpace(strValue) Then
            Dim country As String = strValue.Trim()
            If Not DataAccess.IRSCountryList().AsEnumerable().Any(
                    Function(r) String.Equals(r("Code").ToString(), country, StringComparison.OrdinalIgnoreCase) OrElse
                                String.Equals(r("ShortName").ToString(), country, StringComparison.OrdinalIgnoreCase)) Then
                RetErrors.Add("InValid country value|" & strField, "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " must be a foreign country or U.S. possession from the list.")
            End If
        End If
        Return strValue
    End Function

    Protected Function CheckAlphaNumeric(ByVal strValue As String) As Boolean
        Return Regex.IsMatch(If(strValue, String.Empty), "^[A-Za-z0-9]*$")
    End Function

    ''' <summary>
    ''' "Valid", or the message to show: an account number has at most 20 letters, digits,
    ''' hyphens and spaces and does not hold the payer's or the recipient's TIN.
    ''' </summary>
    Protected Function IsAcctNumberValid(ByVal accountNumber As String, ByVal payerTaxId As String, ByVal recipientTaxId As String, ByVal formType As String) As String
        Dim account As String = If(accountNumber, String.Empty).Trim()
        If account = String.Empty Then Return "Valid"
        If account.Length > 20 Then Return "The account number can not be more than 20 characters."
        If Not Regex.IsMatch(account, "^[A-Za-z0-9 -]+$") Then Return "The account number may contain only letters, numbers, hyphens and spaces."
        Dim accountDigits As String = Regex.Replace(account, "[^0-9]", "")
        For Each taxId As String In {payerTaxId, recipientTaxId}
            Dim taxIdDigits As String = Regex.Replace(If(taxId, String.Empty), "[^0-9]", "")
            If taxIdDigits.Length = 9 AndAlso accountDigits.Contains(taxIdDigits) Then
                Return "The account number can not contain the payer's or the recipient's TIN."
            End If
        Next
        Return "Valid"
    End Function

    ''' <summary>
    ''' Adds an error when the password does not follow the rule of LogInVm.IsValidPassword.
    ''' </summary>
    Protected Sub IsValidPassword(ByVal password As String)
        If Not New LogInVm().IsValidPassword(password) Then
            RetErrors.Add("Validation_Password", "The password must have 8 to 256 characters, with an uppercase letter, a lowercase letter, a digit and one of # ! @ $.")
        End If
    End Sub

    ''' <summary>
    ''' True for a Treasury Tipped Occupation Code: 101-110, 201-211, 301-304, 401-409, 501-508,
    ''' 601-611, 701-706 or 801-809.
    ''' </summary>
    Protected Function ValidTippedCode(ByVal code As String) As Boolean
        Dim number As Integer
        If code Is Nothing OrElse code.Length <> 3 OrElse Not Integer.TryParse(code, number) Then Return False
        Dim lastInGroup As Integer() = {0, 110, 211, 304, 409, 508, 611, 706, 809}
        Dim group As Integer = number \ 100
        Return group >= 1 AndAlso group <= 8 AndAlso number Mod 100 >= 1 AndAlso number <= lastInGroup(group)
    End Function

    ''' <summary>
    ''' Box d: up to 20 letters, digits, spaces, hyphens and slashes.
    ''' </summary>
    Protected Function W2ControlNumberValid(ByVal controlNumber As String) As Boolean
        Return Regex.IsMatch(If(controlNumber, String.Empty), "^[A-Za-z0-9 /-]{1,20}$")
    End Function

    ''' <summary>
    ''' True for a state code Box 15 of Form W-2 takes; the territories file their own forms.
    ''' </summary>
    Protected Function W2Territory(ByVal stateCode As String) As Boolean
        Return W2States.Contains(If(stateCode, String.Empty).Trim().ToUpperInvariant())
    End Function

End Class
