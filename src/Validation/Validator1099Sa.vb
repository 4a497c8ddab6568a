' Validates a 1099-SA view model, writing normalized amounts back onto it and collecting errors in
' the inherited RetErrors dictionary. Valid checks the payer, then the recipient, then the form.
' ValidImport instead begins with its own count of account-type flags, then checks the recipient
' and the form. Most required-field rules in ValidForm apply only to uncorrected forms, while a
' corrected form only needs a Box 1 amount.
#Region " Imports "

#End Region

Namespace Validation

    Public Class Validator1099Sa
        Inherits ValidatorBase

#Region " Public Methods "

        Public Function Valid(ByRef formVm As IrsForm1099SaVm) As Dictionary(Of String, String)

            ' CurrRecipientVm must be set, since its ParentFilerVm is read here.
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

        ''' <summary>
        ''' This returns RetErrors, the same dictionary its callers return, so they can ignore the
        ''' value.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm1099SaVm)

            '------------- Amounts
            formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1", formVm.IsCorrected, "")
            formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2", formVm.IsCorrected, "")
            formVm.AmtFairMaket = CheckAmtField(formVm.AmtFairMaket, "BOX4", formVm.IsCorrected, "")

            '--------- Validate mandatory fields
            If formVm.IsCorrected = True Then
                ' Box 1 is required in both states, but the error goes under the fCorrect key here
                ' and under BOX1 on the uncorrected path.
                If String.IsNullOrEmpty(formVm.AmtGrossDistribution) = True Then
                    Dim msg As String = "An amount in Box 1 is required. You can enter $0 as an amount."
                    RetErrors.Add("Validation Correction|fCorrect", msg)
                End If
            End If

            If Not formVm.IsCorrected Then
                If String.IsNullOrEmpty(formVm.AmtGrossDistribution) = True Then
                    RetErrors.Add("Validation Box 1|BOX1", "An amount in Box 1 is required.")
                End If

                If String.IsNullOrEmpty(formVm.DistributionCode) Then
                    RetErrors("Validation Box 3|BOX3") = "Distribution Code Selection (Box 3) is required."
                Else
                    Dim code As Integer
                    ' The code must parse as an integer from 1 to 6. For example, "7" fails the
                    ' range test and "A" fails parsing, and both produce the same message.
                    If Int32.TryParse(formVm.DistributionCode, code) Then
                        If (code < 1) OrElse (code > 6) Then
                            RetErrors.Add("Validation Box 3|BOX3", "Distribution Code Selection (Box 3) is invalid. Code Range (1-6).")
                        End If
                    Else
                        RetErrors.Add("Validation Box 3|BOX3", "Distribution Code Selection (Box 3) is invalid. Code Range (1-6).")
                    End If


                End If

                ' The flags are compared as the strings "0" and "1". All three "0" means no
                ' account type and any two "1" means more than one, so these two errors never
                ' occur together.
                If formVm.IsArcherHsa = "0" AndAlso formVm.IsHsa = "0" AndAlso formVm.IsMaHsa = "0" Then
                    RetErrors("Validation Box 5 Valid|Box5_HSA") = "Type of Account in Box 5 (HSA, Archer MSA, or MA MSA) is required."
                End If

                If ((formVm.IsArcherHsa = "1" AndAlso formVm.IsHsa = "1")) OrElse (formVm.IsArcherHsa = "1" AndAlso formVm.IsMaHsa = "1") OrElse (formVm.IsHsa = "1" AndAlso formVm.IsMaHsa = "1") Then
                    RetErrors.Add("Validation Box 5 Valid|Box5_HSA", "Only one type of account in Box 5 is allowed.")
                End If


            End If

            Return RetErrors

        End Function

#End Region

#Region "Public Functiona"
        Public Function ValidImport(ByRef formVm As IrsForm1099SaVm) As Dictionary(Of String, String)
            Dim HsaCount As Integer = 0
            ' This counts the flags that evaluate as true, and two or more add one error. Its key
            ' differs from the Box 5 keys in ValidForm, so both messages can appear for the same
            ' input.
            If formVm.IsArcherHsa Then HsaCount = HsaCount + 1
            If formVm.IsHsa Then HsaCount = HsaCount + 1
            If formVm.IsMaHsa Then HsaCount = HsaCount + 1
            If (HsaCount > 1) Then
                RetErrors.Add("Validation Box 5|Archer_MSA", "Only one 1 can be entered in columns H.S.A., Archer_MSA and MA_MSA.")
            End If
            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)
            Return RetErrors
        End Function

#End Region

    End Class

End Namespace
