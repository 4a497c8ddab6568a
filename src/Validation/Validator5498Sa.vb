' Validates a 5498-SA view model. It normalizes the Box 1 to Box 5 amounts and requires at least
' one of Box 1 to 4, with a test that depends on IsCorrected. It also requires Box 5 in every case
' and exactly one account type in Box 6. Valid adds the payer and recipient checks, while
' ValidImport adds only the recipient check. Errors collect in the inherited RetErrors dictionary,
' which every entry point returns.
#Region " Imports "

#End Region

Namespace Validation

    Public Class Validator5498Sa
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm5498SaVm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function
        Public Function ValidForm(ByRef formVm As IrsForm5498SaVm)

            '----------Amount Columns

            formVm.AmtTotalContributions = CheckAmtField(formVm.AmtTotalContributions, "BOX1", formVm.IsCorrected, "")
            formVm.AmtContributionCurrentYear = CheckAmtField(formVm.AmtContributionCurrentYear, "BOX2", formVm.IsCorrected, "")
            formVm.AmtContributionNextYear = CheckAmtField(formVm.AmtContributionNextYear, "BOX3", formVm.IsCorrected, "")
            formVm.AmtRollover = CheckAmtField(formVm.AmtRollover, "BOX4", formVm.IsCorrected, "")
            ' Box 5 always passes True as the third argument, and its requirement below likewise
            ' ignores IsCorrected.
            formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX5", True, "")

            '---------- Validate mandatory fields
            If ((formVm.IsCorrected = True) AndAlso (ValidationList.CheckAmtZero(formVm.AmtTotalContributions.Trim) = False AndAlso ValidationList.CheckAmtZero(formVm.AmtContributionCurrentYear.Trim) = False AndAlso ValidationList.CheckAmtZero(formVm.AmtContributionNextYear.Trim) = False AndAlso ValidationList.CheckAmtZero(formVm.AmtRollover.Trim) = False)) Then

                Dim errmsg As String = "At least one amount is required in Box 1 to Box 4. You can enter $0 as an amount."
                RetErrors.Add("Validation Correction|fCorrect", errmsg)

            End If

            ' On an uncorrected form the test is simpler: all four amounts empty or Nothing.
            If formVm.IsCorrected = False AndAlso (String.IsNullOrEmpty(formVm.AmtTotalContributions) = True And String.IsNullOrEmpty(formVm.AmtContributionCurrentYear) = True And String.IsNullOrEmpty(formVm.AmtContributionNextYear) = True And String.IsNullOrEmpty(formVm.AmtRollover) = True) Then

                RetErrors.Add("Validation Box 1|BOX1", "At least one amount is required in Box 1 to Box 4.")

            End If

            ' In both states Box 5 must be non-empty and accepted by
            ' ValidateIrsAmountWithZeroAllowed.
            If String.IsNullOrEmpty(formVm.AmtFairMarket) OrElse ValidationList.ValidateIrsAmountWithZeroAllowed(formVm.AmtFairMarket) = False Then
                RetErrors.Add("Validation Box 1|BOX5", "An amount or zero is required in Box 5.")

            End If

            ' Unlike the 1099-SA validator, these account-type rules also run on corrected forms.
            ' The none-selected and more-than-one cases are exclusive, so the indexer write and
            ' the Add under the same key never both happen.
            If formVm.IsArcherHsa = "0" AndAlso formVm.IsHsa = "0" AndAlso formVm.IsMaHsa = "0" Then
                RetErrors("Validation Box 6 Valid|HSA") = "Type of Account in Box 6 (HSA, Archer MSA, or MA MSA) is required."
            End If

            If ((formVm.IsArcherHsa = "1" AndAlso formVm.IsHsa = "1")) OrElse (formVm.IsArcherHsa = "1" AndAlso formVm.IsMaHsa = "1") OrElse (formVm.IsHsa = "1" AndAlso formVm.IsMaHsa = "1") Then

                RetErrors.Add("Validation Box 6 Valid|HSA", "One type of account in Box 6 (HSA, Archer MSA, or MA MSA) is allowed.")

            End If


            Return RetErrors


        End Function

#Region "Import Data Validation"

        Public Function ValidImport(ByRef formVm As IrsForm5498SaVm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function
#End Region

    End Class

End Namespace
