' Checks a 1099-PATR form view model. Valid runs the base payer and recipient checks and then
' ValidForm, while ValidImport skips the payer check. All errors collect in the inherited
' RetErrors, which both methods return. ValidForm passes each box through the base Check* helpers,
' writes the results back, and then requires at least one of the main amounts.
Namespace Validation.FormValidation
    Public Class _1099PATRValidator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099PATRVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)

            ValidForm(formVm)

            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099PATRVM)
            formVm.AmtPatronage = CheckAmtField(formVm.AmtPatronage, "BOX1")
            formVm.AmtNonPatronage = CheckAmtField(formVm.AmtNonPatronage, "BOX2")
            formVm.AmtPerUnit = CheckAmtField(formVm.AmtPerUnit, "BOX3")
            formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4")
            formVm.AmtRedemption = CheckAmtField(formVm.AmtRedemption, "BOX5")
            formVm.AmtDomestic = CheckAmtField(formVm.AmtDomestic, "BOX6")
            formVm.AmtInvestment = CheckAmtField(formVm.AmtInvestment, "BOX7")
            formVm.AmtWorkCredit = CheckAmtField(formVm.AmtWorkCredit, "BOX8")
            formVm.AmtAdjustment = CheckAmtField(formVm.AmtAdjustment, "BOX9")
            formVm.AmtOtherCredits = CheckAmtField(formVm.AmtOtherCredits, "BOX10")
            ' The box 10 notes text goes through CheckStateField rather than CheckStringField, the
            ' same helper the OID validator uses for state id numbers.
            formVm.OtherCredits = CheckStateField(formVm.OtherCredits, "BOX10_Notes")
            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or all amounts should be zero"
            End If

            ' The error fires only when boxes 1, 2, 3 and 5 are all empty after the checks. An
            ' amount in box 4 or in boxes 6 to 10 alone does not satisfy it. Whitespace is not
            ' treated as empty here, because IsNullOrEmpty is used.
            If String.IsNullOrEmpty(formVm.AmtPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtNonPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtPerUnit) AndAlso String.IsNullOrEmpty(formVm.AmtRedemption) Then
                RetErrors.Add("Validation Box 1 Valid|BOX1", "Please enter at least one amount in Boxes 1, 2, 3, and 5" & strmsg & ".")
            End If

        End Sub

        ''' <summary>
        ''' Same as Valid, but without the payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099PATRVM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
