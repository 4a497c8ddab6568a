' Checks one IRS Form 5498 view model and collects each problem as a key/message pair in the
' inherited RetErrors dictionary. Valid runs the payer, recipient and form checks in that order,
' and ValidImport skips the payer check. ValidForm first rewrites every amount box with the value
' CheckAmtField returns, which turns zeros into empty text. The later rules (box 15a and 14a
' required, at least one amount) read those rewritten values. All three entry points return the
' same dictionary object, which keeps growing if the instance is reused.
Imports System.Text.RegularExpressions
Imports LanraNix.TaxSoftware.ViewModel.Validation

Namespace Validation.FormValidation
Public Class _5498Validator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsForm5498VM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm5498VM)

        ' Each box is overwritten with CheckAmtField's result. An invalid amount adds one error
        ' and keeps its text, while "0" or "0.00" becomes "" because isAllowZero is left False.
        formVm.AmtIraContributions = CheckAmtField(formVm.AmtIraContributions, "BOX1")
        formVm.AmtRollover = CheckAmtField(formVm.AmtRollover, "BOX2")
        formVm.AmtRothIraConversion = CheckAmtField(formVm.AmtRothIraConversion, "BOX3")
        formVm.AmtRecharacterized = CheckAmtField(formVm.AmtRecharacterized, "BOX4")
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX5")
        formVm.AmtLifeInsurance = CheckAmtField(formVm.AmtLifeInsurance, "BOX6")
        formVm.AmtSEP = CheckAmtField(formVm.AmtSEP, "BOX8")
        formVm.AmtSIMPLE = CheckAmtField(formVm.AmtSIMPLE, "BOX9")
        formVm.AmtRothIRA = CheckAmtField(formVm.AmtRothIRA, "BOX10")
        formVm.AmtRMD = CheckAmtField(formVm.AmtRMD, "BOX12b")
        formVm.AmtPostponed = CheckAmtField(formVm.AmtPostponed, "BOX13a")
        formVm.AmtRepayments = CheckAmtField(formVm.AmtRepayments, "BOX14a")
        formVm.AmtAssetFairMarket = CheckAmtField(formVm.AmtAssetFairMarket, "BOX15a")
        ' Only the message changes for a corrected form; the at-least-one-amount rule still
        ' applies. An all-zero corrected form reads "Please provide at least one amount or all
        ' amounts should be zero."
        Dim strMustHaveAtLeastOneAmount As String = String.Empty
        If formVm.IsCorrected Then
            strMustHaveAtLeastOneAmount = " or all amounts should be zero"
        End If

        ' The pattern is not anchored, so SSN-shaped text anywhere in TaxId matches. With a
        ' leading 9, as in "912-34-5678", the number is rejected for this form.
        If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
            RetErrors.Add("Validation EmployerSSN|TIN", "Recipient's SSN is invalid for this form type.")

        End If

        If Not String.IsNullOrEmpty(formVm.CodeAsset) Then

            If formVm.CodeAsset.Length = 1 Then
                If Not Regex.IsMatch(formVm.CodeAsset, "[a-h]|[A-H]") Then
                    RetErrors.Add("Validation Code|BOX15b", "You should select up to code(s) from the following list: A, B, C, D, E, F, G or H.")
                End If
            Else
                ' For longer codes, the pattern needs every character to be a letter A–G. A
                ' failing code that starts or ends with H gets the single-code-H message.
                If Not Regex.IsMatch(formVm.CodeAsset, "^([a-g]|[A-G])([a-g]|[A-G])+$") Then
                    ' UCase only serves the H test. "aH" fails the pattern and ends in H, so it
                    ' gets the single-code message; "A1" gets the list message.
                    Dim strCodeAsset As String = UCase(formVm.CodeAsset)
                    If strCodeAsset.EndsWith("H") Or strCodeAsset.StartsWith("H") Then
                        RetErrors.Add("Validation Code|BOX15b", "Code H means that more than two types of assets( listed in A through G) are held in this IRA. When selecting H, only 1 code is allowed.")
                    Else
                        RetErrors.Add("Validation Code|BOX15b", "You should select up to code(s) from the following list: A, B, C, D, E, F, G or H.")
                    End If
                End If
            End If

            ' Box 15a already went through CheckAmtField, so a zero there counts as missing. For
            ' example, code "A" with 15a of "0" adds this error.
            If String.IsNullOrEmpty(formVm.AmtAssetFairMarket) Then
                RetErrors.Add("Validation Code|BOX15a", "An amount is required in box 15a if selecting a code(s) in box 15b.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.CodeRepayments) Then

            ' Case is ignored ("qr" passes), but surrounding spaces are not (" QR" fails).
            If UCase(formVm.CodeRepayments).Equals("QR") = False And UCase(formVm.CodeRepayments).Equals("DD") = False Then
                RetErrors.Add("Validation Code|BOX14b", "Box 14b must be 'QR' or 'DD'.")

            End If

            If String.IsNullOrEmpty(formVm.AmtRepayments) Then
                RetErrors.Add("Validation Code|BOX14a", "An amount is required in box 14a if selecting a code in box 14b.")
            End If
        End If

        ' The three messages share one key but exclude each other. "20x7" fails Long.TryParse,
        ' 1899 is below BeginningYear, and 2018 is above 2017.
        If Not String.IsNullOrEmpty(formVm.YearPostponed) Then
            Dim number As Long
            If Not Long.TryParse(formVm.YearPostponed, number) Then
                RetErrors.Add("Validation YearPostponed format|BOX13B", "Invalid year format for BOX13B.")
            Else
                If number < BeginningYear Then
                    RetErrors.Add("Validation YearPostponed format|BOX13B", "Box 13b must be after 1900.")

                End If
                If number > 2017 Then
                    RetErrors.Add("Validation YearPostponed format|BOX13B", "Box 13b cannot be greater than current year.")

                End If
            End If
        End If

        Dim dateCertified As Date
        Dim dateCertified1900 As Date = Date.Parse("1900-1-1")
        Dim dateCertified2017 As Date = Date.Parse("2017-12-31")


        ' Only trimmed lengths 0, 8, 9 or 10 reach parsing, as in "1/1/2017" (8) or "12/31/2017"
        ' (10); other lengths get the format error at once. Text of only spaces trims to length 0
        ' but is not empty, so it reaches Date.TryParse, fails, and gets the format error.
        If formVm.DateRMD.Trim().Length = 10 Or formVm.DateRMD.Trim().Length = 8 Or formVm.DateRMD.Trim().Length = 9 Or formVm.DateRMD.Trim().Length = 0 Then
            If Not String.IsNullOrEmpty(formVm.DateRMD) Then

                ' Date.TryParse uses the current culture. The date must fall from 1900-01-01 to
                ' 2017-12-31 inclusive, so 12/31/2017 passes and 1/1/2018 does not.
                If Not Date.TryParse(formVm.DateRMD, dateCertified) Then
                    RetErrors.Add("Validation BOX 12A format|BOX12A", "Invalid date format for 'BOX 12A'.")
                Else
                    If Date.Compare(dateCertified, dateCertified1900) < 0 Then
                        RetErrors.Add("Validation BOX 12A format|BOX12A", "BOX 12A must be after 01/01/1900.")

                    End If
                    If Date.Compare(dateCertified, dateCertified2017) > 0 Then
                        RetErrors.Add("Validation DateCertified format|BOX12A", "BOX 12A cannot be greater than current year.")

                    End If
                End If


            End If
        Else
            RetErrors.Add("Validation BOX 12A format|BOX12A", "Invalid date format for 'BOX 12A'.")
        End If


        ' Zeros were blanked above, so this fires both when every box is empty and when every box
        ' holds zero. One nonzero amount among the thirteen is enough to pass.
        If String.IsNullOrEmpty(formVm.AmtIraContributions) And
                 String.IsNullOrEmpty(formVm.AmtRollover) And
                 String.IsNullOrEmpty(formVm.AmtRothIraConversion) And
                 String.IsNullOrEmpty(formVm.AmtRecharacterized) And
                 String.IsNullOrEmpty(formVm.AmtFairMarket) And
                 String.IsNullOrEmpty(formVm.AmtLifeInsurance) And
                 String.IsNullOrEmpty(formVm.AmtSEP) And
                 String.IsNullOrEmpty(formVm.AmtSIMPLE) And
                 String.IsNullOrEmpty(formVm.AmtRothIRA) And
                 String.IsNullOrEmpty(formVm.AmtRMD) And
                 String.IsNullOrEmpty(formVm.AmtPostponed) And
                 String.IsNullOrEmpty(formVm.AmtRepayments) And
                 String.IsNullOrEmpty(formVm.AmtAssetFairMarket) Then
            RetErrors.Add("Validation Box 1|BOX1", "Please provide at least one amount" & strMustHaveAtLeastOneAmount & ".")
        End If

        Return RetErrors
    End Function

    Public Function ValidImport(ByRef formVm As IrsForm5498VM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function


End Class
End Namespace
