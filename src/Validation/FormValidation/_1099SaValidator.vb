' Checks a 1099-SA form view model and gathers its errors in the inherited RetErrors. Valid runs
' the payer, recipient and form checks. ValidImport first counts the three account-type flags and
' then runs the recipient and form checks. ValidForm passes the amounts through the base helpers,
' limits the distribution code to 1 through 6 and requires box 1.
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

Namespace Validation.FormValidation
    Public Class _1099SaValidator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099SaVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function

        ''' <summary>
        ''' The method is declared without a return type, so it returns RetErrors as Object. Its
        ''' callers ignore that result and return RetErrors directly.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm1099SaVM)
            formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1")
            formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2")
            formVm.AmtFairMaket = CheckAmtField(formVm.AmtFairMaket, "BOX4")
            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or box 1 should be zero"
            End If

            Dim BOXAmount As Integer
            ' IIf turns a blank or Nothing code into 0, which the second test lets through because
            ' the code is empty. A non-blank code must parse to 1 through 6: '0' and '7' fail the
            ' range, 'A' fails the parse, and both failures use the same BOX3 key.
            If Integer.TryParse(IIf(String.IsNullOrEmpty(formVm.DistributionCode), 0, formVm.DistributionCode), BOXAmount) Then
                If BOXAmount > 6 OrElse (BOXAmount < 1 AndAlso Not String.IsNullOrEmpty(formVm.DistributionCode)) Then
                    RetErrors.Add("Validation Box 3|BOX3", "Please provide 1,2,3,4,5 or 6 in box 3.")
                End If
            Else
                RetErrors.Add("Validation Box 3|BOX3", "Please provide 1,2,3,4,5 or 6 in box 3.")
            End If


            If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
                RetErrors.Add("Validation Box 1|BOX1", "Please provide an amount in box 1" & strmsg & ".")
            End If
            Return RetErrors
        End Function

        Public Function ValidImport(ByRef formVm As IrsForm1099SaVM) As Generic.Dictionary(Of String, String)
            ' On import, at most one of the H.S.A., Archer and MA flags may be set, and two or
            ' more give a single error. Valid does not run this check.
            Dim msacount As Integer = 0
            If formVm.IsArcherHSA Then msacount = msacount + 1
            If formVm.IsHSA Then msacount = msacount + 1
            If formVm.IsMaHSA Then msacount = msacount + 1

            If msacount > 1 Then
                RetErrors.Add("Validation Box 5|Archer_MSA", "Only one 'TRUE' can be entered in columns H.S.A., Archer_MSA and MA_MSA.")
            End If

            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
