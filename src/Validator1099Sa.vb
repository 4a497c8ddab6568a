' Checks a Form 1099-SA view model, putting messages in the inherited RetErrors dictionary. Valid
' runs the payer, recipient and form checks, and ValidImport skips the payer step. ValidForm
' writes Boxes 1, 2 and 4 back through CheckAmtField. SharedValidations then applies the Box 1,
' Box 3 distribution code and Box 5 account-type rules to every form, corrected or not.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Public Class Validator1099Sa
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099SaVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    ''' <summary>
    ''' Validates 1099 SA fields
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099SaVm)
        formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "BOX1", formVm.IsCorrected, "")
        formVm.AmtEarnings = CheckAmtField(formVm.AmtEarnings, "BOX2", formVm.IsCorrected, "")
        formVm.AmtFairMaket = CheckAmtField(formVm.AmtFairMaket, "BOX4", formVm.IsCorrected, "")
        SharedValidations(formVm)
    End Sub
    Private Sub SharedValidations(ByRef formVm As IrsForm1099SaVm)
        'Box1
        If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
            RetErrors.Add("Validation Box 1|BOX1", "Amount in Box 1 is required.")
        End If
        'Box3
        If String.IsNullOrEmpty(formVm.DistributionCode) Then
            ' An empty code gets the missing-code message, and the later branches never run.
            RetErrors("Validation Box 3|BOX3") = "A Distribution Code in Box 3 must be selected.  Select distribution code 1, 2, 3, 4, 5 or 6."
        ElseIf formVm.DistributionCode.Length > 1 Then
            ' Codes longer than one character are rejected before parsing, so "12" or "02" gets
            ' the invalid message here.
            RetErrors("Validation Box 3|BOX3") = "Distribution Code in Box 3 is invalid. Enter either distribution code 1, 2, 3, 4, 5 or 6."
        Else
            Dim distributionCodeValue As Integer
            ' A single character must parse to 1 through 6, and code 2 also needs Box 2 above
            ' zero. Example: code "2" with Box 2 at 0.00 or empty sets the Box 2 message. Code "2"
            ' with a Box 2 that fails IsValidIrsAmount does not.
            If Int32.TryParse(formVm.DistributionCode, distributionCodeValue) Then
                If Not (distributionCodeValue >= 1 AndAlso distributionCodeValue <= 6) Then
                    RetErrors.Add("Validation Box 3|BOX3", "Distribution Code in Box 3 is invalid. Enter either distribution code 1, 2, 3, 4, 5 or 6.")
                ElseIf distributionCodeValue = 2 AndAlso
                    (String.IsNullOrEmpty(formVm.AmtEarnings) OrElse
                    (IsValidIrsAmount(formVm.AmtEarnings, "") AndAlso Val(formVm.AmtEarnings) = 0)) Then
                    RetErrors("Validation Box 2|BOX2") = "If distribution code 2 is selected in Box 3, then an amount greater than zero is required in Box 2."
                End If
            Else
                RetErrors.Add("Validation Box 3|BOX3", "Distribution Code in Box 3 is invalid. Enter either distribution code 1, 2, 3, 4, 5 or 6.")
            End If
        End If

        'Box 5
        If formVm.IsArcherHsa = "0" AndAlso formVm.IsHsa = "0" AndAlso formVm.IsMaHsa = "0" Then
            ' The flags are the strings "0" and "1". With none set, returning here skips only the
            ' multiple-selection test, which could not fire anyway.
            RetErrors("Validation Box 5 Valid|Box5_HSA") = "You must select one type of account in Box 5 - HSA, Archer MSA, or MA MSA."
            Exit Sub
        End If

        ' Any two flags set, including all three, gives the single-type message under the same key
        ' as the none-selected case.
        If (formVm.IsArcherHsa = "1" AndAlso formVm.IsHsa = "1") OrElse (formVm.IsArcherHsa = "1" AndAlso formVm.IsMaHsa = "1") OrElse (formVm.IsHsa = "1" AndAlso formVm.IsMaHsa = "1") Then
            RetErrors.Add("Validation Box 5 Valid|Box5_HSA", "Only one type of account in Box 5 is allowed - HSA, Archer MSA, or MA MSA.")
        End If

    End Sub
    ''' <summary>
    ''' Runs the same recipient and form checks as Valid without ValidPayer.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099SaVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
