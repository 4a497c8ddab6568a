' Checks a Form 1099-Q view model and records messages in the inherited RetErrors dictionary.
' Valid runs the payer, recipient and form checks, and ValidImport leaves out the payer step.
' ValidForm writes the four amounts back through CheckAmtField. It applies SharedValidations to
' every form and OriginalValidations only when the form is not corrected. As a result, corrections
' skip the single-choice Box 5 rule and the distribution code range.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Public Class Validator1099Q
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099Qvm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    ''' <summary>
    ''' Validate 1099 Q fields
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099Qvm)
        formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1", formVm.IsCorrected, "")
        ' Box 2 always receives True for the corrected flag, plus the form tag, whatever
        ' IsCorrected holds.
        formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2", True, "1099q")
        formVm.AmtBasis = CheckAmtField(formVm.AmtBasis, "BOX3", formVm.IsCorrected, "")
        formVm.AmtFair = CheckAmtField(formVm.AmtFair, "FMV", formVm.IsCorrected, "")
        SharedValidations(formVm)
        If Not formVm.IsCorrected Then
            OriginalValidations(formVm)
        End If
    End Sub
    Private Sub SharedValidations(ByRef formVm As IrsForm1099Qvm)
        If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
            RetErrors.Add("Validation Box 1 Valid|BOX1", "Amount in Box 1 is required.")
        End If
        If Not String.IsNullOrEmpty(formVm.AmtBasis) Then
            ' The Box 3 arithmetic runs only when Box 3 is present and all three amounts pass
            ' their checks. Example: with Box 1 at 1000.00 and Box 2 at 250.00, Box 3 must be
            ' 750.00, so 700.00 sets the message.
            If ValidationList.IsValid1099BAmount(formVm.AmtEarnings) Then
                If IsValidIrsAmount(formVm.AmtGrossDistribution, "") AndAlso IsValidIrsAmount(formVm.AmtBasis, "") Then
                    If Not CDec(Val(formVm.AmtBasis)) = CDec(Val(formVm.AmtGrossDistribution)) - CDec(Val(formVm.AmtEarnings)) Then
                        RetErrors.Add("Validation Box 3 Valid|BOX3", "Box 3 must equal Box 1 minus Box 2.")
                    End If
                End If
            End If
        End If
        ' The Box 5 flags are the strings "0" and "1", and this fires only when all three equal
        ' "0".
        If formVm.IsPrivate = "0" AndAlso formVm.IsState = "0" AndAlso formVm.IsCoverdell = "0" Then
            RetErrors("Validation Box 5 Valid|BOX5_PRIVATE") = "You must select one option in Box 5."
        End If
    End Sub
    Private Sub OriginalValidations(ByRef formVm As IrsForm1099Qvm)
        ' Any two flags set, including all three, sets the message.
        If ((formVm.IsPrivate = "1" AndAlso formVm.IsState = "1") OrElse
            (formVm.IsPrivate = "1" AndAlso formVm.IsCoverdell = "1") OrElse
            (formVm.IsState = "1" AndAlso formVm.IsCoverdell = "1")) Then
            RetErrors.Add("Validation Box 5 Valid|BOX5_COVERDELL", "Only one option in Box 5 is allowed.")
        End If

        If Not String.IsNullOrEmpty(formVm.DistributionCode) Then
            Dim distributionCodeValue As Integer
            ' Underscores are removed before parsing, and the result must be 1 to 6. Example: "_3"
            ' becomes 3 and passes, "7" is out of range and "A" fails to parse. The last two get
            ' the same message.
            If Int32.TryParse(formVm.DistributionCode.Replace("_", ""), distributionCodeValue) Then
                If Not (distributionCodeValue >= 1 AndAlso distributionCodeValue <= 6) Then
                    RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "Distribution code is invalid.")
                End If
            Else
                RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "Distribution code is invalid.")
            End If

        End If
    End Sub

    Public Function ValidImport(ByRef formVm As IrsForm1099Qvm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
