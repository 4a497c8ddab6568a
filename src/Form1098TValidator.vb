' Validates a 1098-T view model. Valid runs the payer, recipient and form checks in that order,
' and ValidImport skips the payer check. Both return the same RetErrors dictionary that the base
' class fills, so all errors from one instance accumulate together. ValidForm first passes each
' amount box through CheckAmtField and stores the returned value, then applies two cross-box rules
' to those stored values.
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class Form1098TValidator
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1098TVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Function ValidForm(ByRef formVm As IrsForm1098TVM) As Dictionary(Of String, String)
        formVm.AmtQualifiledReceived = CheckAmtField(formVm.AmtQualifiledReceived, "f1", False)
        formVm.AmtAmountsBilled = CheckAmtField(formVm.AmtAmountsBilled, "f2", False)
        formVm.AmtAdjustmentsYear = CheckAmtField(formVm.AmtAdjustmentsYear, "f4", False)
        formVm.AmtScholarships = CheckAmtField(formVm.AmtScholarships, "f5", False)
        formVm.AmtAdjustCsholarships = CheckAmtField(formVm.AmtAdjustCsholarships, "f6", False)
        formVm.AmtInsrefund = CheckAmtField(formVm.AmtInsrefund, "f10", False)

        Dim EditMsg As String = String.Empty
        If formVm.IsCorrected Then
            EditMsg = " or all amount boxes should be zero"
        End If

        ' When all six amount boxes are empty, one error is added, keyed to f1. When the form is
        ' corrected, the message also allows all amounts to be zero.
        If String.IsNullOrEmpty(formVm.AmtQualifiledReceived) And String.IsNullOrEmpty(formVm.AmtAmountsBilled) And String.IsNullOrEmpty(formVm.AmtAdjustmentsYear) And String.IsNullOrEmpty(formVm.AmtScholarships) And String.IsNullOrEmpty(formVm.AmtInsrefund) And String.IsNullOrEmpty(formVm.AmtAdjustCsholarships) Then
            RetErrors.Add("Validation Box ALL|f1", "An amount is required in at least one of the boxes(1, 2, 4, 5, 6, 10)" & EditMsg & ".")
        End If
        ' Boxes 1 and 2 are mutually exclusive: for example, 1000 in box 1 and 800 in box 2 adds
        ' an error.
        If Not String.IsNullOrEmpty(formVm.AmtQualifiledReceived) And Not String.IsNullOrEmpty(formVm.AmtAmountsBilled) Then
            RetErrors.Add("Validation Box 1and2|f1", "Boxes 1 and 2 can't both have amounts")
        End If
        Return RetErrors
    End Function
    Public Function ValidImport(ByRef formVm As IrsForm1098TVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
