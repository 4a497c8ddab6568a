' Checks a 1099-Q form view model and gathers its errors in the inherited RetErrors. Valid runs
' the payer, recipient and form checks, while ValidImport runs only the recipient and form checks.
' ValidForm passes the amounts through the base helpers. It then reports records already on file
' or repeated in the import, a missing box 1, conflicting box 5 flags and an out-of-range
' distribution code. It also requires a fair market value whenever a code is given.
Namespace Validation.FormValidation
    Public Class _1099QValidator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099QVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099QVM)
            formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1")
            formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2")
            formVm.AmtBasis = CheckAmtField(formVm.AmtBasis, "BOX3")
            formVm.AmtFair = CheckAmtField(formVm.AmtFair, "FMV")

            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or BOX 1 should be zero"
            End If

            ' ExsitingCount and RowinExcelCount are used as given, and any count above zero is an
            ' error. For example, one matching row in the uploaded sheet gives the duplicate-entry
            ' error.
            If formVm.ExsitingCount > 0 Then
                RetErrors.Add("Validation fullname InValid|BOX1", "This recipient has an existing data for this form type in record.")
            End If
            If formVm.RowinExcelCount > 0 Then
                RetErrors.Add("Validation Excell Invalid|BOX1", "Duplicate entry for the same person.")
            End If
            If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
                RetErrors.Add("Validation Box 1 Valid|BOX1", "BOX 1 is required" & strmsg & ".")
            End If
            ' The private and state flags for box 5 may not both be set. Either one alone, or
            ' neither, passes.
            If formVm.IsPrivate AndAlso formVm.IsState Then
                RetErrors.Add("Validation Box 5 Valid|BOX5_PRIVATE", "BOX5_PRIVATE and BOX5_STATE can not be true in the same time.")

            End If

            Dim BOXAmount As Integer
            ' DistributionCode must not be Nothing here, because the non-short-circuit Or calls
            ' Replace before the blank test. Underscores are removed before parsing, and the
            ' result must be 0 through 6 unless the code is blank. For example, '2' and '_3' pass,
            ' '7' fails the range and 'A' fails the parse, and both failures use the same key.
            If Integer.TryParse(formVm.DistributionCode.Replace("_", ""), BOXAmount) Or String.IsNullOrEmpty(formVm.DistributionCode) Then
                If Not String.IsNullOrEmpty(formVm.DistributionCode) AndAlso
                    (Integer.Parse(formVm.DistributionCode.Replace("_", "")) < 0 Or Integer.Parse(formVm.DistributionCode.Replace("_", "")) > 6) Then
                    RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "DISTRIBUTION_CODE is invaild.")
                End If
            Else
                RetErrors.Add("Validation DISTRIBUTION_CODE Valid|DISTRIBUTION_CODE", "DISTRIBUTION_CODE is invaild.")
            End If
            ' A fair market value is required whenever any distribution code is entered, even one
            ' that failed the check above.
            If String.IsNullOrEmpty(formVm.AmtFair) And Not String.IsNullOrEmpty(formVm.DistributionCode) Then
                RetErrors.Add("Validation FMV Valid|FMV", "Please enter an amount in Fair Market Value Amount.")

            End If
        End Sub

        Public Function ValidImport(ByRef formVm As IrsForm1099QVM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
