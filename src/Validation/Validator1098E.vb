' Validates a 1098-E form. Valid checks payer, recipient and form in that order, and ValidImport
' skips the payer. All of them add to the same inherited RetErrors dictionary, which is returned.
Namespace Validation
    ''' <summary>
    ''' Validator for 1098E
    ''' </summary>
    Public Class Validator1098E
        Inherits ValidatorBase
        'Validates Payer, Recipient, Form 
        Public Function Valid(ByRef formVm As IrsForm1098Enm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)

            Return RetErrors
        End Function
        'Validates Form Info
        Public Function ValidForm(ByRef formVm As IrsForm1098Enm) As Object

            ' Box 1 is written back from CheckAmtField before the tests below read it. The Trim
            ' below needs that result to be non-Nothing.
            formVm.AmtLoanInterest = CheckAmtField(formVm.AmtLoanInterest, "BOX1", formVm.IsCorrected, "")
            ' A corrected form needs CheckAmtZero to accept box 1 and reports under the correction
            ' key. An original form only needs box 1 to be non-empty.
            If formVm.IsCorrected Then
                If Not ValidationList.CheckAmtZero(formVm.AmtLoanInterest.Trim) Then
                    Dim correctionMessage = "An amount in Box 1 is required.  You can enter $0 for an amount."
                    RetErrors.Add("Validation Correction|fCorrect", correctionMessage)
                End If
            Else
                If String.IsNullOrEmpty(formVm.AmtLoanInterest) Then
                    RetErrors.Add("Validation Box 1|BOX1", "An amount in Box 1 is required.")
                End If
            End If

            Return RetErrors
        End Function
        'Validates the import data
        Public Function ValidImport(ByRef formVm As IrsForm1098Enm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class


End Namespace
