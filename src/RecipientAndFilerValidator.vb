''' <summary>
''' Runs the inherited recipient or payer checks and returns the shared RetErrors dictionary.
''' RecipientValid passes FormType on only when it is "1095C" and passes Nothing for any other
''' value.
''' </summary>
Public Class RecipientAndFilerValidator
    Inherits Validation.ValidatorBase

    Public Function RecipientValid(ByRef recipientVm As RecipientVM, Optional FormType As String = Nothing) As Dictionary(Of String, String)
        If FormType = "1095C" Then
            ValidRecipient(recipientVm, FormType)
        Else
            ValidRecipient(recipientVm, Nothing)
        End If
        Return RetErrors
    End Function

    Public Function PayerValid(ByRef filerVm As FilerVm) As Dictionary(Of String, String)
        ValidPayer(filerVm, Nothing)
        Return RetErrors
    End Function

End Class
