' Checks a 5498-SA form view model and gathers its errors in the inherited RetErrors. Valid runs
' the payer, recipient and form checks, while ValidImport runs only the recipient and form checks.
' ValidForm passes the five amounts through the base helpers. It then reports records already on
' file or repeated in the import, a recipient SSN starting with 9 and an empty box 1. ValidForm
' returns RetErrors as Object.
Imports System.Text.RegularExpressions

Namespace Validation.FormValidation
    Public Class _5498SaValidator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm5498SaVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)

            ValidForm(formVm)

            Return RetErrors
        End Function

        Public Function ValidForm(ByRef formVm As IrsForm5498SaVM)
            formVm.AmtTotalContributions = CheckAmtField(formVm.AmtTotalContributions, "BOX1")
            formVm.AmtContributionCurrentYear = CheckAmtField(formVm.AmtContributionCurrentYear, "BOX2")
            formVm.AmtContributionNextYear = CheckAmtField(formVm.AmtContributionNextYear, "BOX3")
            formVm.AmtRollover = CheckAmtField(formVm.AmtRollover, "BOX4")
            formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX5")

            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or box 1 should be zero"
            End If

            ' Any count above zero is an error. Both errors can appear together because their keys
            ' differ.
            If formVm.ExsitingCount > 0 Then
                RetErrors.Add("Validation fullname Valid|BOX1", "This recipient has an existing data for this form type in record.")
            End If
            If formVm.RowinExcelCount > 0 Then
                RetErrors.Add("Validation fullname Invalid|BOX1", "Duplicate entry for the same person")
            End If

            ' TaxId must not be Nothing. A dashed SSN starting with 9, such as '912-34-5678', is
            ' rejected, while an undashed value passes this check.
            If (Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
                If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                    RetErrors.Add("Validation EmployerSSN|TIN", "Recipient's SSN is invalid for this form type.")
                End If
            End If

            ' Only box 1 is required here. strmsg changes the wording for corrected forms but not
            ' the test.
            If String.IsNullOrEmpty(formVm.AmtTotalContributions) Then
                RetErrors.Add("Validation Box 1|BOX1", "Please enter an amount in box 1" & strmsg & ".")
            End If
            Return RetErrors
        End Function

        Public Function ValidImport(ByRef formVm As IrsForm5498SaVM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
