' Validates a 5498-ESA view model. It normalizes the Box 1 and Box 2 amounts, rejects a payer TIN
' laid out like an SSN, and requires an amount in at least one of the two boxes, with a test that
' depends on IsCorrected. Valid runs the payer and recipient checks first, and ValidImport runs
' only the recipient check. Errors go into the inherited RetErrors dictionary.
#Region " Imports "

Imports System.Text.RegularExpressions

#End Region

Namespace Validation

    Public Class Validator5498Esa
        Inherits ValidatorBase

#Region " Public Methods "

        Public Function Valid(ByRef formVm As IrsForm5498EsaVm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm5498EsaVm)

            formVm.Esa = CheckAmtField(formVm.Esa, "BOX1", formVm.IsCorrected, "")
            formVm.Rollover = CheckAmtField(formVm.Rollover, "BOX2", formVm.IsCorrected, "")

            ' The pattern is unanchored, so digits in the 3-2-4 dash layout anywhere in TaxId
            ' match. This runs from both entry points, including ValidImport, which skips
            ' ValidPayer.
            If (Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then

                RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 5498-Esa form.")

            End If

            If (formVm.IsCorrected = False) Then

                ' On an uncorrected form, an amount counts only if it is non-empty and accepted by
                ' ValidateIrsAmountWithZeroAllowed. The error needs both boxes to fail.
                If (String.IsNullOrEmpty(formVm.Esa) OrElse ValidationList.ValidateIrsAmountWithZeroAllowed(formVm.Esa) = False) And (String.IsNullOrEmpty(formVm.Rollover) OrElse ValidationList.ValidateIrsAmountWithZeroAllowed(formVm.Rollover) = False) Then

                    RetErrors.Add("Validation Box 1|BOX1", "An amount is required in Box 1 and/or Box 2.")

                    Exit Sub

                End If

            ElseIf ValidationList.CheckAmtZero(formVm.Esa.Trim) = False And ValidationList.CheckAmtZero(formVm.Rollover.Trim) = False Then

                RetErrors.Add("Validation Box 1|BOX1", "An amount is required in Box 1 and/or Box 2. You can enter $0 as an amount.")

            End If


        End Sub

#End Region

#Region "Import Data Validation"

        Public Function ValidImport(ByRef formVm As IrsForm5498EsaVm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

#End Region

    End Class

End Namespace
