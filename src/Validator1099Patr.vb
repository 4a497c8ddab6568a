''' <summary>
''' Validates a 1099-PATR form view model and collects errors in the inherited RetErrors dictionary,
''' keyed as "label|FIELD" with the message as value. Valid checks the payer, then the recipient,
''' then the form, while ValidImport skips the payer check. ValidForm passes each amount box through
''' CheckAmtField and writes the result back to the model, then runs SharedValidations, whose
''' cross-field rules read those written-back values. Both entry points return RetErrors itself,
''' holding whatever the inherited checks and the form checks added.
''' </summary>
Public Class Validator1099Patr
    Inherits ValidatorBase


    Public Function Valid(ByRef formVm As LanraNix.TaxSoftware.ViewModel.IrsForm1099PatrVm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)

        ValidForm(formVm)

        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As LanraNix.TaxSoftware.ViewModel.IrsForm1099PatrVm)
        ' Each box is replaced by what CheckAmtField returns, so later rules see that value rather
        ' than the raw input.
        formVm.AmtPatronage = CheckAmtField(formVm.AmtPatronage, "BOX1", formVm.IsCorrected, "")
        formVm.AmtNonPatronage = CheckAmtField(formVm.AmtNonPatronage, "BOX2", formVm.IsCorrected, "")
        formVm.AmtPerUnit = CheckAmtField(formVm.AmtPerUnit, "BOX3", formVm.IsCorrected, "")
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected, "")
        formVm.AmtNonqualified = CheckAmtField(formVm.AmtNonqualified, "BOX5", formVm.IsCorrected, "")
        formVm.AmtRedemption = CheckAmtField(formVm.AmtRedemption, "BOX6", formVm.IsCorrected, "")
        formVm.AmtDomestic = CheckAmtField(formVm.AmtDomestic, "BOX7", formVm.IsCorrected, "")
        formVm.AmtQualified = CheckAmtField(formVm.AmtQualified, "BOX8", formVm.IsCorrected, "")
        formVm.AmtAdjustment = CheckAmtField(formVm.AmtAdjustment, "BOX9", formVm.IsCorrected, "")
        formVm.AmtInvestment = CheckAmtField(formVm.AmtInvestment, "BOX10", formVm.IsCorrected, "")
        formVm.AmtWorkCredit = CheckAmtField(formVm.AmtWorkCredit, "BOX11", formVm.IsCorrected, "")
        formVm.AmtOtherCredits = CheckAmtField(formVm.AmtOtherCredits, "BOX12", formVm.IsCorrected, "")
        ' Box 12's text note goes through the ten-character check, not the amount check.
        formVm.OtherCredits = CheckTenCharField(formVm.OtherCredits, "BOX12_Notes")
        ' Runs last so the cross-field rules use the values written back above.
        SharedValidations(formVm)
    End Sub

    Private Sub SharedValidations(ByRef formVm As LanraNix.TaxSoftware.ViewModel.IrsForm1099PatrVm)

        If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
            ' Only a non-empty account number is checked; any result other than "Valid" becomes
            ' the message under ACCOUNT_NO.
            Dim valid As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-PATR")
            If valid <> "Valid" Then
                RetErrors("Valid accountNumber|ACCOUNT_NO") = valid
            End If
        End If


        If String.IsNullOrEmpty(formVm.AmtPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtNonPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtPerUnit) AndAlso String.IsNullOrEmpty(formVm.AmtNonqualified) AndAlso String.IsNullOrEmpty(formVm.AmtRedemption) AndAlso String.IsNullOrEmpty(formVm.AmtDomestic) AndAlso String.IsNullOrEmpty(formVm.AmtQualified) AndAlso String.IsNullOrEmpty(formVm.AmtAdjustment) AndAlso String.IsNullOrEmpty(formVm.AmtInvestment) AndAlso String.IsNullOrEmpty(formVm.AmtWorkCredit) AndAlso String.IsNullOrEmpty(formVm.AmtOtherCredits) Then
            ' Box 4 is not part of this test, so a form whose only amount is in Box 4 still gets
            ' this error. Add raises an exception if the key is already in RetErrors, unlike the
            ' indexer assignments elsewhere, which overwrite.
            RetErrors.Add("Validation Box 1 Valid|BOX1", "At least one amount is required in Box 1, 2, 3, 5, 6, 7, 8, 9, 10, 11, or 12.")
        End If
        If Not String.IsNullOrEmpty(formVm.AmtFederalTax) AndAlso IsValidIrsAmount(formVm.AmtFederalTax, "") AndAlso Val(formVm.AmtFederalTax) > 0 Then
            ' If any of the seven summed boxes fails IsValidIrsAmount, the Box 4 comparison is
            ' skipped entirely.
            If IsValidIrsAmount(formVm.AmtPatronage, "") And IsValidIrsAmount(formVm.AmtNonPatronage, "") And IsValidIrsAmount(formVm.AmtPerUnit, "") And IsValidIrsAmount(formVm.AmtNonqualified, "") And IsValidIrsAmount(formVm.AmtDomestic, "") And IsValidIrsAmount(formVm.AmtQualified, "") And IsValidIrsAmount(formVm.AmtAdjustment, "") Then
                ' Val turns an empty box into 0. Example: Box 1 = 100, Box 2 = 50, rest empty
                ' gives 150, so Box 4 = 150 is an error and Box 4 = 149.99 is not. Boxes 6, 10, 11
                ' and 12 are not summed.
                Dim sum = Val(formVm.AmtPatronage) + Val(formVm.AmtNonPatronage) + Val(formVm.AmtPerUnit) + Val(formVm.AmtNonqualified) + Val(formVm.AmtDomestic) + Val(formVm.AmtQualified) + Val(formVm.AmtAdjustment)
                If Val(formVm.AmtFederalTax) >= sum Then RetErrors.Add("Validation Box 4 Valid|BOX4", "Box 4 must be less than the sum of Boxes 1, 2, 3, 5, 7, 8, and 9.")
            End If
        End If

        ' Box 13 accepts only empty, "1", "TRUE", "0" or "FALSE".
        If Not String.IsNullOrEmpty(formVm.IsCoop) AndAlso formVm.IsCoop <> "1" AndAlso formVm.IsCoop <> "TRUE" AndAlso formVm.IsCoop <> "0" AndAlso formVm.IsCoop <> "FALSE" Then
            RetErrors("Validation box 13 Valid|BOX13") = "Invalid value in Box 13."
        End If

        ' Only an explicitly unchecked Box 13 triggers this; an empty Box 13 skips the Box 6 and
        ' Box 7 rules.
        If formVm.IsCoop = "0" OrElse formVm.IsCoop = "FALSE" Then
            If Not String.IsNullOrEmpty(formVm.AmtRedemption) AndAlso IsValidIrsAmount(formVm.AmtRedemption, "") AndAlso Val(formVm.AmtRedemption) > 0 Then
                RetErrors("Validation box 13 Valid|BOX6") = "Box 13 must be checked when Box 6 has a value greater than zero."
            End If
        End If

        If formVm.IsCoop = "0" OrElse formVm.IsCoop = "FALSE" Then
            If Not String.IsNullOrEmpty(formVm.AmtDomestic) AndAlso IsValidIrsAmount(formVm.AmtDomestic, "") AndAlso Val(formVm.AmtDomestic) > 0 Then
                RetErrors("Validation box 13 Valid|BOX7") = "Box 13 must be checked when Box 7 has a value greater than zero."
            End If
        End If

    End Sub
    Public Function ValidImport(ByRef formVm As LanraNix.TaxSoftware.ViewModel.IrsForm1099PatrVm) As Dictionary(Of String, String)

        ' The import path validates the recipient but not the payer.
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function

End Class
