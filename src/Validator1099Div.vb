' Validates a 1099-DIV form view model and gathers messages in the inherited RetErrors dictionary,
' keyed as a description and a field id joined by a pipe. Valid checks payer, recipient and form,
' while ValidImport omits the payer. ValidForm rewrites every box through the CheckAmtField,
' CheckIrsCountryField and CheckStateField helpers. It then applies the shared rules, then the
' original or corrected rules, and finally the state checks, which query a SQLite state table once
' per state slot. Every rule reads the values left by the rewriting pass, so that pass must come
' first.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

Public Class Validator1099Div
  Inherits ValidatorBase

  ''' <summary>
  ''' Returns the same RetErrors instance, so it holds the payer, recipient and form messages
  ''' together.
  ''' </summary>
  Public Function Valid(ByRef formVm As IrsForm1099DivVm) As Dictionary(Of String, String)
    ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    Valid = RetErrors
  End Function

  ''' <summary>
  ''' Each box is written back with the value its checker returns, and the IsCorrected flag goes to
  ''' every amount check.
  ''' </summary>
  Public Sub ValidForm(ByRef formVm As IrsForm1099DivVm)
    formVm.TotalDividends = CheckAmtField(formVm.TotalDividends, "f1a", formVm.IsCorrected, "")
    formVm.QualifiedDividends = CheckAmtField(formVm.QualifiedDividends, "f1b", formVm.IsCorrected, "")
    formVm.TotalCapital = CheckAmtField(formVm.TotalCapital, "f2a", formVm.IsCorrected, "")
    formVm.Sec1250Gain = CheckAmtField(formVm.Sec1250Gain, "f2b", formVm.IsCorrected, "")
    formVm.Sec1202Gain = CheckAmtField(formVm.Sec1202Gain, "f2c", formVm.IsCorrected, "")
    formVm.Collectibles = CheckAmtField(formVm.Collectibles, "f2d", formVm.IsCorrected, "")
    formVm.Ordinary897 = CheckAmtField(formVm.Ordinary897, "f2e", formVm.IsCorrected, "")
    formVm.Capital897 = CheckAmtField(formVm.Capital897, "f2f", formVm.IsCorrected, "")
    formVm.NonDividend = CheckAmtField(formVm.NonDividend, "f3", formVm.IsCorrected, "")
    formVm.FederalTax = CheckAmtField(formVm.FederalTax, "f4", formVm.IsCorrected, "")
    formVm.Section199A = CheckAmtField(formVm.Section199A, "f5", formVm.IsCorrected, "")
    formVm.Expenses = CheckAmtField(formVm.Expenses, "f6", formVm.IsCorrected, "")
    formVm.ForeignTax = CheckAmtField(formVm.ForeignTax, "f7", formVm.IsCorrected, "")
    formVm.CountryPossession = CheckIrsCountryField(formVm.CountryPossession, "f8")
    formVm.CashLiquidation = CheckAmtField(formVm.CashLiquidation, "f9", formVm.IsCorrected, "")
    formVm.NonCashLiquidation = CheckAmtField(formVm.NonCashLiquidation, "f10", formVm.IsCorrected, "")
    formVm.ExemptInterest = CheckAmtField(formVm.ExemptInterest, "f12", formVm.IsCorrected, "")
    formVm.BondInterest = CheckAmtField(formVm.BondInterest, "f13", formVm.IsCorrected, "")
    formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", formVm.IsCorrected, "")
    formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", formVm.IsCorrected, "")
    formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "f15a")
    formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "f15b")

    ' The state checks run for both original and corrected forms, after the branch.
    SharedValidations(formVm)

    If formVm.IsCorrected Then
      CorrectedValidations(formVm)
    Else
      OriginalValidations(formVm)
    End If
    StateValidations(formVm)
  End Sub

  Private Sub SharedValidations(ByRef formVm As IrsForm1099DivVm)
    ' The account number is checked even when blank; IsAcctNumberValid returns the text "Valid" or
    ' the message to show, and Item assignment replaces any earlier message under the key.
    Dim acctNumCheck As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-DIV")
    If acctNumCheck <> "Valid" Then
      RetErrors.Item("Valid accountNumber|raccountno") = acctNumCheck
    End If

    ' Each box is checked once with its own field id; the cross-box rules below call
    ' IsValidIrsAmount again with an empty id and run only when all of their inputs pass.
    Dim amountsAreValid = True
    If Not IsValidIrsAmount(formVm.TotalDividends, "f1a") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.QualifiedDividends, "f1b") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.TotalCapital, "f2a") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Sec1250Gain, "f2b") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Sec1202Gain, "f2c") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Collectibles, "f2d") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Ordinary897, "f2e") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Capital897, "f2f") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.NonDividend, "f3") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.FederalTax, "f4") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Section199A, "f5") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.Expenses, "f6") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.ForeignTax, "f7") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.CashLiquidation, "f9") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.NonCashLiquidation, "f10") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.ExemptInterest, "f12") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.BondInterest, "f13") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.StateTaxWithheld1, "f16a") Then amountsAreValid = False
    If Not IsValidIrsAmount(formVm.StateTaxWithheld2, "f16b") Then amountsAreValid = False

    ' Box 1a must cover Boxes 1b, 2e and 6 together: 1a = 100 with 1b = 60, 2e = 30 and 6 = 20
    ' sums to 110, so Compare is negative and the error is added, while an equal sum passes.
    If IsValidIrsAmount(formVm.TotalDividends, "") AndAlso
         IsValidIrsAmount(formVm.QualifiedDividends, "") AndAlso
         IsValidIrsAmount(formVm.Ordinary897, "") AndAlso
         IsValidIrsAmount(formVm.Expenses, "") Then

      Dim qualifiedDividends = Convert.ToDecimal(Val(formVm.QualifiedDividends))
      Dim section897Ordinary = Convert.ToDecimal(Val(formVm.Ordinary897))
      Dim expenses = Convert.ToDecimal(Val(formVm.Expenses))
      Dim totalDividends = Convert.ToDecimal(Val(formVm.TotalDividends))

      If Decimal.Compare(totalDividends, qualifiedDividends + section897Ordinary + expenses) < 0 Then
        RetErrors.Add("Valid box2e|f2e", "Values in Box 1b + 2e + 6 must be less than or equal to the value in Box 1a.")
      End If
    End If

    ' Box 2a must be at least Boxes 2b, 2c, 2d and 2f combined; 2a = 50 against 20 + 10 + 10 + 15
    ' = 55 is reported under f2a.
    If IsValidIrsAmount(formVm.TotalCapital, "") AndAlso
         IsValidIrsAmount(formVm.Sec1250Gain, "") AndAlso
         IsValidIrsAmount(formVm.Sec1202Gain, "") AndAlso
         IsValidIrsAmount(formVm.Collectibles, "") AndAlso
         IsValidIrsAmount(formVm.Capital897, "") Then
      Dim sumCapital =
          Convert.ToDecimal(Val(formVm.Sec1250Gain)) +
          Convert.ToDecimal(Val(formVm.Sec1202Gain)) +
          Convert.ToDecimal(Val(formVm.Collectibles)) +
          Convert.ToDecimal(Val(formVm.Capital897))
      Dim totalCap = Convert.ToDecimal(Val(formVm.TotalCapital))
      If Decimal.Compare(totalCap, sumCapital) < 0 Then
        RetErrors.Add("Valid box2|f2a", "Sum total of Boxes 2b, 2c, 2d, and 2f cannot be greater than value in Box 2a.")
      End If
    End If

    ' Box 4 withholding is capped at (1a + 2a + 9) times FedTaxWithholdDIV, rounded to cents with
    ' Math.Round's default half-to-even rule; only a Box 4 amount above that rounded cap is
    ' reported, using the FedTaxWithheldLimit message.
    If IsValidIrsAmount(formVm.FederalTax, "") AndAlso
         IsValidIrsAmount(formVm.TotalDividends, "") AndAlso
         IsValidIrsAmount(formVm.TotalCapital, "") AndAlso
         IsValidIrsAmount(formVm.CashLiquidation, "") Then
      Dim sumDiv = (Convert.ToDecimal(Val(formVm.TotalDividends)) + Convert.ToDecimal(Val(formVm.TotalCapital)) +
                    Convert.ToDecimal(Val(formVm.CashLiquidation))) * FedTaxWithholdDIV
      If Decimal.Compare(Convert.ToDecimal(Val(formVm.FederalTax)), Math.Round(sumDiv, 2)) > 0 Then
        RetErrors.Add("Valid box4|f4", FedTaxWithheldLimit)
      End If
    End If

    ' Boxes 7 and 8 go together: a country with no foreign tax text reports f7, and a valid
    ' foreign tax with no country reports f8.
    If Not String.IsNullOrEmpty(formVm.CountryPossession.Trim) AndAlso String.IsNullOrEmpty(formVm.ForeignTax) Then
      RetErrors.Add("Valid ForeignTax|f7", "There is a value in Box 8, therefore Box 7 is required.")
    End If

    If Not String.IsNullOrEmpty(formVm.ForeignTax) AndAlso IsValidIrsAmount(formVm.ForeignTax, "") AndAlso String.IsNullOrEmpty(formVm.CountryPossession.Trim) Then
      RetErrors.Add("Valid ForeignPossession|f8", "There is a value in Box 7, therefore Box 8 is required.")
    End If
  End Sub

  Private Sub OriginalValidations(ByRef formVm As IrsForm1099DivVm)
    ' An original form needs a nonzero value in at least one of Boxes 1a, 2a, 3, 9, 10 or 12.
    If IsNullOrZero(formVm.TotalDividends) AndAlso IsNullOrZero(formVm.TotalCapital) AndAlso
         IsNullOrZero(formVm.NonDividend) AndAlso IsNullOrZero(formVm.CashLiquidation) AndAlso
         IsNullOrZero(formVm.NonCashLiquidation) AndAlso IsNullOrZero(formVm.ExemptInterest) Then
      RetErrors.Add("Valid not full state information|f1a", "There must be a value in at least one of these Boxes: 1a, 2a, 3, 9, 10, or 12.")
    End If

    ' On original forms a Box 7 amount that parses to zero is rejected, so foreign tax is either
    ' left out or positive.
    If Not String.IsNullOrEmpty(formVm.ForeignTax) AndAlso IsValidIrsAmount(formVm.ForeignTax, "") AndAlso Val(formVm.ForeignTax) = 0.0 Then
      RetErrors.Add("Invalid ForeignTax|f7", "Amount in Box 7 must be greater than zero.")
    End If
  End Sub

  Private Sub CorrectedValidations(ByRef formVm As IrsForm1099DivVm)
    ' Corrected forms fail only when all six boxes are blank text, so zeros entered in a
    ' correction count as values.
    If String.IsNullOrWhiteSpace(formVm.TotalDividends) AndAlso
         String.IsNullOrWhiteSpace(formVm.TotalCapital) AndAlso
         String.IsNullOrWhiteSpace(formVm.NonDividend) AndAlso
         String.IsNullOrWhiteSpace(formVm.CashLiquidation) AndAlso
         String.IsNullOrWhiteSpace(formVm.NonCashLiquidation) AndAlso
         String.IsNullOrWhiteSpace(formVm.ExemptInterest) Then
      RetErrors.Add("Valid not full state information|f1a", "There must be a value in at least one of these Boxes: 1a, 2a, 3, 9, 10, or 12.")
    End If
  End Sub

  Private Sub StateValidations(ByRef formVM As IrsForm1099DivVm)
    ' Both state slots are looked up by upper-cased code with the GetUSstateRecordByCode query,
    ' and an empty result table is treated as an unknown state.
    Dim params(1) As SQLiteParameter
    params(0) = New SQLiteParameter("@StateCode", formVM.State1.ToUpper)
    Dim dsState As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params)
    Dim params2(1) As SQLiteParameter
    params2(0) = New SQLiteParameter("@StateCode", formVM.State2.ToUpper)
    Dim dsState2 As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params2)

    ' Row checks run unless both result tables are Nothing; a blank state never reports here,
    ' because the message also needs a non-empty code.
    If (Not (dsState.Tables(0) Is Nothing And dsState2.Tables(0) Is Nothing)) Then

      If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVM.State1) Then
        RetErrors.Add("Valid State|f14a", "State '" & formVM.State1 & "' is invalid.")
      End If

      If dsState2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVM.State2) Then
        RetErrors.Add("Valid State|f14b", "State '" & formVM.State2 & "' is invalid.")
      End If

    End If

    ' When Box 16a holds a valid amount, Boxes 14a and 15a are both required; otherwise the two
    ' must be filled together, so State1 "TX" with a blank id reports f15a and an id with no state
    ' reports f14a.
    If Not String.IsNullOrWhiteSpace(formVM.StateTaxWithheld1) AndAlso IsValidIrsAmount(formVM.StateTaxWithheld1, "") Then
      If String.IsNullOrWhiteSpace(formVM.State1) Or String.IsNullOrWhiteSpace(formVM.StateIdNo1) Then
        RetErrors.Add("Valid not full state Data|f16a", "A value is entered in Box 16a, therefore Boxes 14a and 15a are required.")
      End If
    Else
      If Not String.IsNullOrWhiteSpace(formVM.State1) AndAlso String.IsNullOrWhiteSpace(formVM.StateIdNo1) Then
        RetErrors.Item("Valid not full state information|f15a") = "Payer's State identification no. in Box 15a is missing."
      ElseIf String.IsNullOrWhiteSpace(formVM.State1) AndAlso Not String.IsNullOrWhiteSpace(formVM.StateIdNo1) Then
        RetErrors.Item("Valid not full state information|f14a") = "State in Box 14a is missing."
      End If
    End If

    ' The second slot follows the same pairing rules for Boxes 14b, 15b and 16b.
    If Not String.IsNullOrWhiteSpace(formVM.StateTaxWithheld2) AndAlso IsValidIrsAmount(formVM.StateTaxWithheld2, "") Then
      If String.IsNullOrWhiteSpace(formVM.State2) Or String.IsNullOrWhiteSpace(formVM.StateIdNo2) Then
        RetErrors.Add("Valid not full state Data|f16b", "A value is entered in Box 16b, therefore Boxes 14b and 15b are required.")
      End If
    Else
      If Not String.IsNullOrWhiteSpace(formVM.State2) AndAlso String.IsNullOrWhiteSpace(formVM.StateIdNo2) Then
        RetErrors.Item("Valid not full state information|f15b") = "Payer's State identification no. in Box 15b is missing."
      ElseIf String.IsNullOrWhiteSpace(formVM.State2) AndAlso Not String.IsNullOrWhiteSpace(formVM.StateIdNo2) Then
        RetErrors.Item("Valid not full state information|f14b") = "State in Box 14b is missing."
      End If
    End If
  End Sub

  ''' <summary>
  ''' The import path skips payer validation and checks recipient and form only.
  ''' </summary>
  Public Function ValidImport(ByRef formVm As IrsForm1099DivVm) As Dictionary(Of String, String)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    ValidImport = RetErrors
  End Function

End Class
