' Collects validation errors for a 1098-E form view model into the inherited RetErrors dictionary,
' with keys written as "caption|field name". Valid checks payer, recipient and form, while
' ValidImport skips the payer check; both hand the Box 1 checks to ValidForm.
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class _1098EValidator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsForm1098EVM) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)


        Return (RetErrors)

    End Function
    Public Function ValidForm(ByRef formVm As IrsForm1098EVM)

        ' The processed value is written back, so the checks below see what CheckAmtField returned
        ' rather than the raw entry.
        formVm.AmtLoanInterest = CheckAmtField(formVm.AmtLoanInterest, "BOX1", formVm.IsCorrected)

        Dim errorMsg As String = String.Empty
        ' A corrected form must pass CheckAmtZero, which the message says may be zero; an original
        ' form only needs Box 1 to be non-empty.
        If formVm.IsCorrected = True Then
            Dim CorrectMsg As String = formVm.AmtLoanInterest.Trim()
            If Not ValidationList.CheckAmtZero(CorrectMsg) Then
                errorMsg = "Please enter an amount in corrected box. The corrected amount could be zero."
                RetErrors.Add("Validation Correction|fCorrect", errorMsg)
            End If
        Else

            If String.IsNullOrEmpty(formVm.AmtLoanInterest) Then
                RetErrors.Add("Validation Box 1|BOX1", "An amount in Box 1 is required.")
            End If
        End If

        Return RetErrors

    End Function
    Public Function ValidImport(ByRef formVm As IrsForm1098EVM) As Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)


        Return (RetErrors)

    End Function

End Class
