' Validates a 1099-PATR form model and gathers messages in the RetErrors dictionary inherited from
' ValidatorBase. Valid checks payer, recipient and then form, while ValidImport omits the payer.
' ValidForm normalises Boxes 1 through 11 through CheckAmtField and writes each result back. It
' then applies the rule that Boxes 1, 2, 3 or 5 must carry an amount, which is stricter for
' original forms than for corrected ones.
Namespace Validation
    Public Class Validator1099Patr
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099PatrVm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099PatrVm)
            ' box 1 - 11
            formVm.AmtPatronage = CheckAmtField(formVm.AmtPatronage, "BOX1", formVm.IsCorrected, "")
            formVm.AmtNonPatronage = CheckAmtField(formVm.AmtNonPatronage, "BOX2", formVm.IsCorrected, "")
            formVm.AmtPerUnit = CheckAmtField(formVm.AmtPerUnit, "BOX3", formVm.IsCorrected, "")
            formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected, "")
            formVm.AmtRedemption = CheckAmtField(formVm.AmtRedemption, "BOX5", formVm.IsCorrected, "")
            formVm.AmtDomestic = CheckAmtField(formVm.AmtDomestic, "BOX6", formVm.IsCorrected, "")
            formVm.AmtQualified = CheckAmtField(formVm.AmtQualified, "BOX7", formVm.IsCorrected, "")
            formVm.AmtInvestment = CheckAmtField(formVm.AmtInvestment, "BOX8", formVm.IsCorrected, "")
            formVm.AmtWorkCredit = CheckAmtField(formVm.AmtWorkCredit, "BOX9", formVm.IsCorrected, "")
            formVm.AmtAdjustment = CheckAmtField(formVm.AmtAdjustment, "BOX10", formVm.IsCorrected, "")
            formVm.AmtOtherCredits = CheckAmtField(formVm.AmtOtherCredits, "BOX11", formVm.IsCorrected, "")
            ' The Box 11 note text goes through CheckStateField under the BOX11_Notes key, and the
            ' result replaces the note on the model.
            formVm.OtherCredits = CheckStateField(formVm.OtherCredits, "BOX11_Notes")
            If Not formVm.IsCorrected Then
                ' For an original form the error fires when Boxes 1, 2, 3 and 5 are all empty or
                ' when their Val total is zero. Val returns 0 for empty text, so a Box 1 of '0'
                ' with the rest blank fails, while a Box 3 of '12.50' alone passes.
                If (String.IsNullOrEmpty(formVm.AmtPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtNonPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtPerUnit) AndAlso String.IsNullOrEmpty(formVm.AmtRedemption)) _
                   OrElse (Not formVm.IsCorrected AndAlso Val(formVm.AmtPatronage) + Val(formVm.AmtNonPatronage) + Val(formVm.AmtPerUnit) + Val(formVm.AmtRedemption) = 0) Then
                    RetErrors.Add("Validation Box 1 Valid|BOX1", "Please enter an amount in either Box 1, 2, 3, or 5.")
                End If
            End If
            ' A corrected form only needs one of the four boxes to be non-empty, so an explicit
            ' '0' is accepted. Reusing the key from the branch above cannot collide, because only
            ' one of the two branches runs for a given IsCorrected value.
            If formVm.IsCorrected AndAlso String.IsNullOrEmpty(formVm.AmtPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtNonPatronage) AndAlso String.IsNullOrEmpty(formVm.AmtPerUnit) AndAlso String.IsNullOrEmpty(formVm.AmtRedemption) Then
                RetErrors.Add("Validation Box 1 Valid|BOX1", "Please enter an amount in either Box 1, 2, 3, or 5. You can enter $0 as an amount.")
            End If
        End Sub

        ''' <summary>
        ''' This is the import path, which validates the recipient and the form but not the payer.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099PatrVm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
