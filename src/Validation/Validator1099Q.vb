' Validates a 1099-Q form model into the inherited RetErrors dictionary. Valid covers payer,
' recipient and form, and ValidImport leaves out the payer. After normalising Boxes 1 to 3 and the
' fair market value through CheckAmtField, ValidForm branches on IsCorrected. A corrected form
' only needs Box 1, while an original form also checks the Box 5 checkboxes, the distribution code
' range and the pairing of code and fair market value.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Namespace Validation
    Public Class Validator1099Q
        Inherits ValidatorBase


        Public Function Valid(ByRef formVm As IrsForm1099Qvm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099Qvm)
            formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1", formVm.IsCorrected, "")
            formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2", formVm.IsCorrected, "")
            formVm.AmtBasis = CheckAmtField(formVm.AmtBasis, "BOX3", formVm.IsCorrected, "")
            formVm.AmtFair = CheckAmtField(formVm.AmtFair, "FMV", formVm.IsCorrected, "")
            ' Corrected forms skip every other rule below, and the missing Box 1 message is filed
            ' under the fCorrect key instead of BOX1.
            If formVm.IsCorrected Then
                If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
                    Dim errMsgCorrection As String
                    errMsgCorrection = "An amount in Box 1 is required. You can enter $0 as an amount."
                    RetErrors.Add("Validation Correction|fCorrect", errMsgCorrection)
                End If
            Else
                If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
                    RetErrors.Add("Validation Box 1 Valid|BOX1", "Box 1 is required.")
                End If
                ' The Box 5 flags are compared as the strings '0' and '1'. The indexer replaces
                ' any existing entry under this key instead of throwing as Add would.
                If formVm.IsPrivate = "0" AndAlso formVm.IsState = "0" AndAlso formVm.IsCoverdell = "0" Then
                    RetErrors("Validation Box 5 Valid|BOX5_PRIVATE") = "One checkbox in Box 5 is required."
                End If
                Dim codeTemp As Integer
                ' Underscores are removed before parsing, so '_3' parses as 3 and passes, '7'
                ' fails the 1 to 6 range, and 'A' fails TryParse. Or evaluates both sides, so
                ' Replace runs even when the code is empty and DistributionCode must not be
                ' Nothing.
                If Int32.TryParse(formVm.DistributionCode.Replace("_", ""), codeTemp) Or String.IsNullOrEmpty(formVm.DistributionCode) Then
                    If Not String.IsNullOrEmpty(formVm.DistributionCode) Then
                        If Int32.Parse(formVm.DistributionCode.Replace("_", "")) < 1 Or Int32.Parse(formVm.DistributionCode.Replace("_", "")) > 6 Then
                            RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "Distribution code is invaild.")
                        End If
                    End If
                Else
                    RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "Distribution code is invaild.")
                End If
                ' The fair market value and the distribution code must be given together; either
                ' one without the other produces an error.
                If String.IsNullOrEmpty(formVm.AmtFair) And Not String.IsNullOrEmpty(formVm.DistributionCode) Then
                    RetErrors.Add("Validation FMV Valid|FMV", "Fair Market Value Amount is required when a distribution code is selected.")
                End If
                If Not String.IsNullOrEmpty(formVm.AmtFair) And String.IsNullOrEmpty(formVm.DistributionCode) Then
                    RetErrors("Validation Distrib Code|DISTRIBUTION_CODE") = "A distribution code is required."
                End If
                ' AndAlso binds tighter than OrElse, so this is true when any two of the three
                ' flags are '1'. Together with the none-checked rule above, exactly one box must
                ' be checked.
                If formVm.IsPrivate = "1" AndAlso formVm.IsState = "1" OrElse formVm.IsPrivate = "1" AndAlso formVm.IsCoverdell = "1" OrElse formVm.IsState = "1" AndAlso formVm.IsCoverdell = "1" Then
                    RetErrors.Add("Validation Box 5 Valid|BOX5_PRIVATE", "Only one checkbox in Box 5 is allowed.")
                End If
            End If
        End Sub

        Public Function ValidImport(ByRef formVm As IrsForm1099Qvm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
