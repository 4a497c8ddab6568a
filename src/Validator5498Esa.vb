''' <summary>
''' Validates a Form 5498-ESA view model into the inherited RetErrors dictionary. Valid checks the
''' payer, recipient and form, while ValidImport skips the payer. ValidForm rewrites Boxes 1 and 2
''' through the base amount check before testing them.
''' </summary>
Public Class Validator5498Esa
    Inherits ValidatorBase


    Public Overloads Function Valid(ByRef formVm As IrsForm5498EsaVm) As Dictionary(Of String, String)
        With formVm
            ValidPayer(.CurrRecipientVm.ParentFilerVm)

            'recipient
            ValidRecipient(.CurrRecipientVm)
        End With


        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Sub ValidForm(ByRef formVm As IrsForm5498EsaVm)
        formVm.Esa = Me.CheckAmtField(formVm.Esa, "BOX1", formVm.IsCorrected, "")
        formVm.Rollover = Me.CheckAmtField(formVm.Rollover, "BOX2", formVm.IsCorrected, "")
        ' Both boxes are tested after the rewrite, and the shared message is filed under the BOX1
        ' key.
        If String.IsNullOrEmpty(formVm.Esa) AndAlso
            String.IsNullOrEmpty(formVm.Rollover) Then
            Me.RetErrors.Add("Validation Box 1|BOX1", "An amount is required in Box 1 or Box 2.")
        End If


    End Sub


    Public Function ValidImport(ByRef formVm As IrsForm5498EsaVm) As Dictionary(Of String, String)
        With formVm
            'recipient
            ValidRecipient(.CurrRecipientVm)
        End With

        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

End Class
