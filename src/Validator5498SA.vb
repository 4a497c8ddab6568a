''' <summary>
''' Validates a Form 5498-SA view model, collecting messages in the inherited RetErrors dictionary
''' that Valid and ValidImport return; only Valid also checks the payer. ValidForm rewrites Boxes 1
''' to 5 through the base amount check, then SharedValidations tests the rewritten values. It
''' requires an amount in at least one of Boxes 1 to 4, a Box 5 amount, and exactly one Box 6
''' account type.
''' </summary>
Public Class Validator5498Sa
    Inherits ValidatorBase


    Public Overloads Function Valid(ByRef formVm As IrsForm5498SaVm) As Dictionary(Of String, String)
        With formVm
            ValidPayer(.CurrRecipientVm.ParentFilerVm)

            'recipient
            ValidRecipient(.CurrRecipientVm)
        End With


        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Sub ValidForm(ByRef formVm As IrsForm5498SaVm)
        formVm.AmtTotalContributions = Me.CheckAmtField(formVm.AmtTotalContributions, "BOX1", formVm.IsCorrected, "")
        formVm.AmtContributionCurrentYear = Me.CheckAmtField(formVm.AmtContributionCurrentYear, "BOX2", formVm.IsCorrected, "")
        formVm.AmtContributionNextYear = Me.CheckAmtField(formVm.AmtContributionNextYear, "BOX3", formVm.IsCorrected, "")
        formVm.AmtRollover = Me.CheckAmtField(formVm.AmtRollover, "BOX4", formVm.IsCorrected, "")
        ' Box 5 is passed True in place of IsCorrected, so it is checked the same way on original
        ' and corrected forms.
        formVm.AmtFairMarket = Me.CheckAmtField(formVm.AmtFairMarket, "BOX5", True, "")

        SharedValidations(formVm)

    End Sub

    Private Sub SharedValidations(ByRef formVm As IrsForm5498SaVm)
        If String.IsNullOrEmpty(formVm.AmtTotalContributions) AndAlso
            String.IsNullOrEmpty(formVm.AmtContributionCurrentYear) AndAlso
            String.IsNullOrEmpty(formVm.AmtContributionNextYear) AndAlso
            String.IsNullOrEmpty(formVm.AmtRollover) Then
            Me.RetErrors.Add("Validation Box 1|BOX1", "An amount must be entered in at least one of the following Boxes 1, 2, 3, or 4.")
        End If
        ' Box 5 must be present and pass the zero-allowing amount rule, so "0" is accepted but an
        ' empty value is not.
        If String.IsNullOrEmpty(formVm.AmtFairMarket) OrElse Not ValidationList.ValidateIrsAmountWithZeroAllowed(formVm.AmtFairMarket) Then
            Me.RetErrors.Add("Validation Box 1|BOX5", "An amount in Box 5 is required. Zero may be entered.")
        End If
        ' The Box 6 flags are compared as the strings "0" and "1". All "0" means none was chosen.
        ' Any two "1" values, such as Archer "1", HSA "1" and MA "0", mean too many. The two
        ' conditions cannot both hold.
        If formVm.IsArcherHsa = "0" AndAlso formVm.IsHsa = "0" AndAlso formVm.IsMaHsa = "0" Then
            Me.RetErrors("Validation Box 6 Valid|HSA") = "Type of Account in Box 6 (HSA, Archer MSA, or MA MSA) is required."
        End If
        If (formVm.IsArcherHsa = "1" AndAlso formVm.IsHsa = "1") OrElse (formVm.IsArcherHsa = "1" AndAlso formVm.IsMaHsa = "1") OrElse (formVm.IsHsa = "1" AndAlso formVm.IsMaHsa = "1") Then
            Me.RetErrors.Add("Validation Box 6 Valid|HSA", "One type of account in Box 6 (HSA, Archer MSA, or MA MSA) is allowed.")
        End If

    End Sub

    Public Function ValidImport(ByRef formVm As IrsForm5498SaVm) As Dictionary(Of String, String)
        With formVm
            'recipient
            ValidRecipient(.CurrRecipientVm)
        End With

        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

End Class
