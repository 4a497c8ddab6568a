' Validates a 1098-E view model. Valid checks the payer, then the current recipient, then the
' form, while ValidImport skips the payer; all three add to the inherited RetErrors dictionary.
' ValidForm normalizes Box 1 through CheckAmtField and requires it. It also rejects an SSN-shaped
' recipient TIN that begins with 9.
Imports System.Text.RegularExpressions

Namespace Validation.FormValidation

Public Class _1098EValidator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsForm1098EVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Function ValidForm(ByRef formVm As IrsForm1098EVM)
        formVm.AmtLoanInterest = CheckAmtField(formVm.AmtLoanInterest, "BOX1", False)
        Dim correctedSuffix As String = String.Empty
        If formVm.IsCorrected = True Then correctedSuffix = " or box 1 should be zero"
        If formVm.IsBoolean = False Then RetErrors.Add("Validation Box 2|BOX2", "Box 2 is invalid.")
        If String.IsNullOrEmpty(formVm.AmtLoanInterest) Then RetErrors.Add("Validation Box 1|BOX1", "Please provide an amount in box 1" + correctedSuffix + ".")

        'Validate Recipient SSN
        If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                RetErrors.Add("Validation EmployerSSN|TIN", "Recipient's SSN is invalid.")
            End If
        End If


        Return RetErrors
    End Function

    Public Function ValidImport(ByRef formVm As IrsForm1098EVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
End Namespace
