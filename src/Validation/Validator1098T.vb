' Validates a 1098-T form and collects errors in the inherited RetErrors dictionary. Valid checks
' payer, recipient and form in that order. ValidImport skips the payer and passes "1098t" to
' ValidRecipient, where the other validators pass Nothing. ValidForm writes boxes 1, 4, 5, 6 and
' 10 back from CheckAmtField and then requires an amount in at least one of them.
Namespace Validation
    ''' <summary>
    ''' Validator for 1098T
    ''' </summary>
    Public Class Validator1098T
        Inherits ValidatorBase
        'Validates Payer, Recipient, Form 
        Public Function Valid(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function
        'Validates form info
        Public Function ValidForm(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)

            Dim correctionMessage As String = String.Empty

            formVm.AmtQualifiledReceived = CheckAmtField(formVm.AmtQualifiledReceived, "f1", formVm.IsCorrected, "")
            formVm.AmtAdjustmentsYear = CheckAmtField(formVm.AmtAdjustmentsYear, "f4", formVm.IsCorrected, "")
            formVm.AmtScholarships = CheckAmtField(formVm.AmtScholarships, "f5", formVm.IsCorrected, "")
            formVm.AmtAdjustCsholarships() = CheckAmtField(formVm.AmtAdjustCsholarships, "f6", formVm.IsCorrected, "")
            formVm.AmtInsrefund = CheckAmtField(formVm.AmtInsrefund, "f10", formVm.IsCorrected, "")

            If formVm.IsCorrected = True Then
                ' Corrected form: the error is raised only when CheckAmtZero is False for all five
                ' trimmed amounts.
                If Not ValidationList.CheckAmtZero(formVm.AmtQualifiledReceived.Trim) AndAlso
                  Not ValidationList.CheckAmtZero(formVm.AmtAdjustmentsYear.Trim) AndAlso
                  Not ValidationList.CheckAmtZero(formVm.AmtScholarships.Trim) AndAlso
                  Not ValidationList.CheckAmtZero(formVm.AmtAdjustCsholarships.Trim) AndAlso
                  Not ValidationList.CheckAmtZero(formVm.AmtInsrefund.Trim) Then
                    correctionMessage = "Please enter an amount in corrected box. The corrected amount could be zero."
                    RetErrors.Add("Validation Correction|fCorrect", correctionMessage)
                End If
            Else
                ' Original form: the error is raised only when all five boxes are empty.
                ' correctionMessage is still empty on this path, so the message ends "(1, 4, 5, 6,
                ' 10)."
                If String.IsNullOrEmpty(formVm.AmtQualifiledReceived) And
                    String.IsNullOrEmpty(formVm.AmtAdjustmentsYear) And String.IsNullOrEmpty(formVm.AmtScholarships) And
                    String.IsNullOrEmpty(formVm.AmtInsrefund) And String.IsNullOrEmpty(formVm.AmtAdjustCsholarships) Then
                    RetErrors.Add("Validation Box ALL|f1", "An amount is required in at least one of the boxes (1, 4, 5, 6, 10)" + correctionMessage + ".")
                End If
            End If

            Return RetErrors

        End Function


        'Validates imported data
        Public Function ValidImport(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)
            ' The "1098t" argument is the only difference from the plain Nothing passed on the
            ' other import paths.
            ValidRecipient(formVm.CurrRecipientVm, "1098t")
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class


End Namespace
