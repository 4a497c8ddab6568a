' Validates a Form 1099-A view model and accumulates errors in the inherited RetErrors dictionary,
' keyed by a label and a field code. ValidForm normalizes Boxes 2, 4 and 6 through base-class
' checks. SharedValidations then applies the date, account, liability and description rules and
' dispatches to OriginalValidations or CorrectedValidations by IsCorrected. The Box 6 total-length
' check runs last, and Valid adds a payer check that ValidImport omits.
Option Strict On

Public Class Validator1099A
  Inherits ValidatorBase

  Public Function Valid(ByRef formVm As IrsForm1099Avm) As Dictionary(Of String, String)

    ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)

    Return RetErrors

  End Function

  Public Sub ValidForm(ByRef formVm As IrsForm1099Avm)

    formVm.AmtBalance = CheckAmtField(formVm.AmtBalance, "BOX2", formVm.IsCorrected, "")
    formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4", formVm.IsCorrected, "")

    formVm.Desc1 = CheckStringField35Chars(formVm.Desc1, "BOX6_1")
    formVm.Desc2 = CheckStringField35Chars(formVm.Desc2, "BOX6_2")
    formVm.Desc3 = CheckStringField35Chars(formVm.Desc3, "BOX6_3")

    SharedValidations(formVm)

    ' The three description lines together may hold at most 105 characters; for example, lines of
    ' 40, 40 and 30 characters total 110 and fail.
    If (formVm.Desc1.Length + formVm.Desc2.Length + formVm.Desc3.Length) > 105 Then
      RetErrors("Validation MaxBOX6_3|BOX6_3") = "The maximum characters allowed in Box 6 is 105 characters."
    End If

  End Sub

  Private Sub SharedValidations(ByRef formVm As IrsForm1099Avm)

    Dim tDate As Date
    Dim firstDate As Date = DateTime.Parse(FirstDayOf1800)
    Dim lastDate As Date = DateTime.Parse(LastDayOfTaxYear)

    '====================
    ' VALIDATE - Valid accountNumber
    '==============================================
    If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
      Dim errormsg As String
      errormsg = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId,
                                   formVm.CurrRecipientVm.TaxIdFormatted, "1099-A")
      If errormsg <> "Valid" Then
        RetErrors("Valid accountNumber|ACCOUNT_NO") = errormsg
      End If
    End If

    '====================
    ' VALIDATE - out of bound dates - Box 1 value must be from 1/1/1800 to 12/31/2026
    '==============================================
    If Not String.IsNullOrEmpty(formVm.AcquisitionDate) Then
      ' A parseable date shorter than eight characters is rejected, and a blank Box 1 gets the
      ' same message as an out-of-range date.
      If Not Date.TryParse(formVm.AcquisitionDate, tDate) OrElse formVm.AcquisitionDate.Length < 8 Then
        RetErrors.Add("Valid not full date information|BOX1", "Invalid date format in Box 1.")
      ElseIf tDate < firstDate OrElse tDate > lastDate Then
        RetErrors.Add("Validation Box 1a format|BOX1", "A date between 1/1/1800 and 12/31/2026 is required in Box 1.")
      End If
    Else
      RetErrors.Add("Validation Box 1a format|BOX1", "A date between 1/1/1800 and 12/31/2026 is required in Box 1.")
    End If

    If formVm.IsCorrected Then
      CorrectedValidations(formVm)
    Else
      OriginalValidations(formVm)
    End If

    ' A checked Box 5 makes Box 4 mandatory; only emptiness is tested here, not the amount itself.
    If formVm.IsLiabilities Then
      If String.IsNullOrEmpty(formVm.AmtFairMarket) Then
        RetErrors.Add("Validation Amount Box 4|BOX4", "An amount in Box 4 is required when Box 5 is checked.")
      End If
    End If

    If String.IsNullOrEmpty(formVm.Desc1) AndAlso String.IsNullOrEmpty(formVm.Desc2) AndAlso String.IsNullOrEmpty(formVm.Desc3) Then
      RetErrors("Validation no description BOX6|BOX6_1") = "Description in Box 6 is required."
    End If

  End Sub

  Private Sub OriginalValidations(ByRef formVm As IrsForm1099Avm)

    ' Original forms fail here only when Box 2 is empty after normalization.
    If String.IsNullOrEmpty(formVm.AmtBalance) Then
      RetErrors.Add("Validation Amount Box 2|BOX2", "An amount greater than zero is required in Box 2.")
    End If

  End Sub

  Private Sub CorrectedValidations(ByRef formVm As IrsForm1099Avm)

    ' Corrected forms are checked only when IsValidIrsAmount accepts Box 2; the trimmed value must
    ' then also pass IsValidAmtOrZero, which lets zero through.
    If IsValidIrsAmount(formVm.AmtBalance, "") Then
      If Not ValidationList.IsValidAmtOrZero(formVm.AmtBalance.Trim()) Then
        RetErrors.Add("Validation Correction|fCorrect", "An amount is required in Box 2.  Zero is accepted.")
      End If
    End If

  End Sub

  ''' <summary>
  ''' Same as Valid without the payer check.
  ''' </summary>
  Public Function ValidImport(ByRef formVm As IrsForm1099Avm) As Dictionary(Of String, String)

    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)

    Return RetErrors

  End Function

End Class
