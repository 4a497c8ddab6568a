' Validates a 1099-C form view model and collects error messages in the inherited RetErrors
' dictionary, keyed as a description and a field id joined by a pipe. Valid checks payer,
' recipient and form, while ValidImport skips the payer. ValidForm first writes each box back
' through CheckAmtField or CheckStringField. It then runs the checks shared by both kinds of form,
' then either the corrected or the original rules, so later checks see the rewritten values.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

Public Class Validator1099C
  Inherits ValidatorBase

  ''' <summary>
  ''' Checks run in the order payer, recipient, form, and the dictionary returned is the same
  ''' RetErrors instance that all three steps added messages to.
  ''' </summary>
  Public Function Valid(ByRef formVm As IrsForm1099CVm) As Dictionary(Of String, String)
    ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    Valid = RetErrors
  End Function

  ''' <summary>
  ''' Box values are replaced by what the checkers return before any rule below reads them, which is
  ''' why the form model is passed ByRef.
  ''' </summary>
  Public Sub ValidForm(ByRef formVm As IrsForm1099CVm)
    formVm.AmtDebt = CheckAmtField(formVm.AmtDebt, "f2", formVm.IsCorrected, "")
    formVm.AmtInterest = CheckAmtField(formVm.AmtInterest, "f3", formVm.IsCorrected, "")
    formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "f7", formVm.IsCorrected, "")
    formVm.Description1 = CheckStringField(formVm.Description1, "f4a")
    formVm.Description2 = CheckStringField(formVm.Description2, "f4b")

    SharedValidations(formVm)

    If formVm.IsCorrected Then
      CorrectedValidations(formVm)
    Else
      OriginalValidations(formVm)
    End If

  End Sub

  Private Sub SharedValidations(ByRef formVm As IrsForm1099CVm)
    Dim dtDate As DateTime
    ' Box 1 dates must fall between FirstDayOf1800 and LastDayOfTaxYear, both ends inclusive; a
    ' blank date is reported with the same range message.
    Dim tfirst As DateTime = DateTime.Parse(FirstDayOf1800)
    Dim tLast As DateTime = DateTime.Parse(LastDayOfTaxYear)

    Dim acctNumCheck As String = ""
    ' An account number is optional on this form; IsAcctNumberValid returns the text "Valid" on
    ' success or else the message to show, and Item assignment replaces any earlier message under
    ' that key.
    If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
      acctNumCheck = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-C")
      If acctNumCheck <> "Valid" Then
        RetErrors.Item("Valid accountNumber|raccountno") = acctNumCheck
      End If
    End If

    If Not String.IsNullOrEmpty(formVm.EventDate) Then
      ' The length test rejects short entries that still parse, such as an m/d/yy entry of six
      ' characters, so only dates written out to at least eight characters reach the range test.
      If (Not (DateTime.TryParse(formVm.EventDate, dtDate))) OrElse formVm.EventDate.Length < 8 Then
        RetErrors.Add("Valid not full date information|f1_date", "Invalid date format in Box 1.")
      ElseIf DateTime.Compare(dtDate, tfirst) < 0 OrElse DateTime.Compare(dtDate, tLast) > 0 Then
        RetErrors.Add("Valid not full date information|f1_date", "Please enter a date between 1/1/1800 and 12/31/2026 in Box 1.")
      End If
    Else
      RetErrors.Add("Valid not full date information|f1_date", "Please enter a date between 1/1/1800 and 12/31/2026 in Box 1.")
    End If

    Dim amountsAreValid = True
    If Not IsValidIrsAmount(formVm.AmtDebt, "f2") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.AmtInterest, "f3") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.AmtFairMarket, "f7") Then amountsAreValid = False

    ' Box 4 counts as filled when either description line has non-blank text.
    If String.IsNullOrWhiteSpace(formVm.Description1) AndAlso String.IsNullOrWhiteSpace(formVm.Description2) Then
      RetErrors.Add("Valid not full desc information|f4a", "Description in Box 4 is required.")
    End If

    If String.IsNullOrEmpty(formVm.EventCode) Then
      RetErrors.Add("Valid not full code information|f6", "Please enter a code in Box 6.  Allowable codes are: A, B, C, D, E, F, G, and H.")
    Else
      ' The pattern accepts exactly one letter from A through H in either case, so "b" passes
      ' while "AB" or "I" fail.
      If Not Regex.IsMatch(formVm.EventCode, "(^[a-hA-H]$)") Then
        RetErrors.Add("Valid not full code information|f6", "Allowable codes in Box 6 are: A, B, C, D, E, F, G, and H.")
      End If
    End If
  End Sub

  Private Sub OriginalValidations(ByRef formVm As IrsForm1099CVm)
    ' An original form needs a nonzero amount in Box 2 or Box 7.
    If IsNullOrZero(formVm.AmtDebt) AndAlso IsNullOrZero(formVm.AmtFairMarket) Then
      RetErrors.Add("Valid not full amount information|f7", "Please enter a value in Box 2 or 7.")
    End If

    ' Interest must be strictly less than the debt: Val reads each string as a number, so debt
    ' "500" with interest "500" gives Compare = 0 and an error, while interest "499.99" passes.
    If Not String.IsNullOrEmpty(formVm.AmtInterest) Then
      If IsValidIrsAmount(formVm.AmtInterest, "") AndAlso IsValidIrsAmount(formVm.AmtDebt, "") Then
        If Decimal.Compare(Convert.ToDecimal(Val(formVm.AmtDebt)), Convert.ToDecimal(Val(formVm.AmtInterest))) <= 0 Then
          RetErrors.Add("Valid box2 and box3 not full information|f3", "The value in Box 3 must be less than the value in Box 2.")
        End If
      End If
    End If
  End Sub

  Private Sub CorrectedValidations(ByRef formVm As IrsForm1099CVm)
    ' Corrected forms fail here only when both boxes are blank text, so a box entered as 0 still
    ' counts as present.
    If String.IsNullOrWhiteSpace(formVm.AmtDebt) AndAlso String.IsNullOrWhiteSpace(formVm.AmtFairMarket) Then
      RetErrors.Add("Valid no Corrected amount|fCorrect", "Please enter a value in Box 2 or 7.")
    End If
    If IsValidIrsAmount(formVm.AmtInterest, "") AndAlso IsValidIrsAmount(formVm.AmtDebt, "") Then
      ' Unlike the original-form rule, a zero interest amount skips the Box 3 versus Box 2
      ' comparison.
      If Val(formVm.AmtInterest) > 0.0 AndAlso Decimal.Compare(Convert.ToDecimal(Val(formVm.AmtDebt)), Convert.ToDecimal(Val(formVm.AmtInterest))) <= 0 Then
        RetErrors.Add("Valid box2 and box3 not full state information|f3", "The value in Box 3 must be less than the value in Box 2.")
      End If
    End If
  End Sub

  ''' <summary>
  ''' The import path validates recipient and form only; no payer checks run here.
  ''' </summary>
  Public Function ValidImport(ByRef formVm As IrsForm1099CVm) As Dictionary(Of String, String)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    ValidImport = RetErrors
  End Function

End Class
