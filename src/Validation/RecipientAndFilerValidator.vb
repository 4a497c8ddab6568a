' Wraps the validation routines inherited from ValidatorBase for recipients, filers and email
' addresses; each function runs one check, then returns the base class's RetErrors dictionary.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model.Enum
Imports DocumentFormat.OpenXml.Presentation
Imports LanraNix.TaxSoftware.ViewModel.Intf

Namespace Validation
    Public Class RecipientAndFilerValidator
        Inherits ValidatorBase

        Public Function RecipientValid(ByRef recipientVm As RecipientVm, Optional formType As String = Nothing) As Dictionary(Of String, String)

            ' Only these three form types reach ValidRecipient; any other value, such as "1099" or
            ' Nothing, is passed on as Nothing.
            If formType = "ACA" OrElse formType = "w2" OrElse formType = "w2c" Then

                ValidRecipient(recipientVm, formType)

            Else

                ValidRecipient(recipientVm, Nothing)

            End If

            Return RetErrors

        End Function

        Public Function PayerValid(ByRef filerVm As FilerVm, Optional formType As String = Nothing) As Dictionary(Of String, String)

            ' Unlike RecipientValid, any form type is passed through unchanged.
            ValidPayer(filerVm, formType)

            Return RetErrors

        End Function

        Public Function EmailValid(ByRef email As String) As Dictionary(Of String, String)

            ValidateEmailFormat(email)

            Return RetErrors

        End Function

    End Class
End Namespace
