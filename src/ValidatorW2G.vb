' Validates a W-2G form view model and collects errors into the inherited RetErrors dictionary.
' Each key is a message id and a box tag joined by a pipe, and each value is the text shown for
' that box. ValidForm first rewrites each amount and text field with the value its checker
' returns. Only then do the cross-field rules run, so those rules read the rewritten values. Valid
' and ValidImport both hand back the same RetErrors dictionary after all checks have added to it.
Imports System.Data.SQLite
Imports LanraNix.Utilities

Public Class ValidatorW2G : Inherits ValidatorBase

  ''' <summary>
  ''' Checks the payer, then the recipient, then the form, and returns the combined errors.
  ''' </summary>
  Public Function Valid(ByRef formVm As IrsFormW2GVm) As Dictionary(Of String, String)
    ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    Return RetErrors
  End Function

  ''' <summary>
  ''' Field checks run before SharedValidations and StateValidations, which compare and parse the
  ''' values these calls store back.
  ''' </summary>
  Public Sub ValidForm(ByRef formVm As IrsFormW2GVm)
    formVm.AmtReportWinnings = CheckAmtField(formVm.AmtReportWinnings, "BOX1", formVm.IsCorrected, "")
    formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected, "")
    formVm.AmtWagerWinnings = CheckAmtField(formVm.AmtWagerWinnings, "BOX7", formVm.IsCorrected, "")
    formVm.StateWinnings = CheckAmtField(formVm.StateWinnings, "BOX14", formVm.IsCorrected, "")
    ' Unlike the other amount boxes, Box 15 always passes True to CheckAmtField rather than the
    ' form's IsCorrected flag.
    formVm.StateTaxWithheld = CheckAmtField(formVm.StateTaxWithheld, "BOX15", True, "")
    formVm.LocalWinnings = CheckAmtField(formVm.LocalWinnings, "BOX16", formVm.IsCorrected, "")
    formVm.LocalTaxWithheld = CheckAmtField(formVm.LocalTaxWithheld, "BOX17", formVm.IsCorrected, "")
    formVm.TransactionName = CheckFifteenCharField(formVm.TransactionName, "BOX5")
    formVm.RaceName = CheckFifteenCharField(formVm.RaceName, "BOX6")
    formVm.CashierNumber = CheckFifteenCharField(formVm.CashierNumber, "BOX8")
    formVm.WindowNumber = CheckFifteenCharField(formVm.WindowNumber, "BOX10")
    formVm.FirstId = CheckFifteenCharField(formVm.FirstId, "BOX11")
    formVm.SecondId = CheckFifteenCharField(formVm.SecondId, "BOX12")
    formVm.StateId = CheckStateField(formVm.StateId, "STATE_ID")
    formVm.LocalName = CheckFifteenCharField(formVm.LocalName, "BOX18")
    SharedValidations(formVm)
    StateValidations(formVm)
  End Sub

  ''' <summary>
  ''' Dictionary.Add throws if a key is already present, so each rule here relies on its key being
  ''' added at most once per run.
  ''' </summary>
  Private Sub SharedValidations(ByRef formVm As IrsFormW2GVm)
    Dim d As DateTime
    Dim dateStart As DateTime = DateTime.Parse(FirstDayOf1800)
    Dim dateEnd As DateTime = DateTime.Parse(LastDayOfTaxYear)
    ' Only the Box 1 blank message differs between corrected and original forms; both branches use
    ' the same key.
    If formVm.IsCorrected Then
      CorrectedValidations(formVm)
    Else
      OriginalValidations(formVm)
    End If

    ' TryParse uses the current culture. A date that parses but falls outside FirstDayOf1800 to
    ' LastDayOfTaxYear gets the same key as a missing date.
    If Not String.IsNullOrEmpty(formVm.DateWon) Then
      If Not DateTime.TryParse(formVm.DateWon, d) Then
        RetErrors.Add("Valid not full date information|BOX2", "The Date in Box 2 is invalid.")
      Else
        If DateTime.Compare(d, dateStart) < 0 OrElse DateTime.Compare(d, dateEnd) > 0 Then
          RetErrors.Add("Valid not full date BOX2|BOX2", "A date between 1/1/1800 and 12/31/2026 must be entered in Box 2.")
        End If
      End If
    Else
      RetErrors.Add("Valid not full date BOX2|BOX2", "A date between 1/1/1800 and 12/31/2026 must be entered in Box 2.")
    End If
    Dim wagerType As Integer
    ' Underscores are stripped before parsing, so "_4" becomes 4. If parsing fails, wagerType
    ' stays 0, which also keeps the Box 5 rule below from firing.
    If Not String.IsNullOrEmpty(formVm.WagerType) AndAlso Integer.TryParse(formVm.WagerType.Replace("_", ""), wagerType) Then
      If wagerType < 1 OrElse wagerType > 9 Then
        RetErrors.Add("Validation BOX3 amount Valid|BOX3", "A wager code is required in Box 3. Valid codes include 1, 2, 3, 4, 5, 6, 7, 8, or 9.")
      End If
    Else
      RetErrors.Add("Validation BOX3 amount Valid|BOX3", "A wager code is required in Box 3. Valid codes include 1, 2, 3, 4, 5, 6, 7, 8, or 9.")
    End If
    ' Fires only when withholding is positive and at least the winnings. For example, winnings 100
    ' with tax 100 is flagged, while tax 0 is skipped. Val reads the leading numeric part of each
    ' string.
    If Not String.IsNullOrWhiteSpace(formVm.AmtReportWinnings) AndAlso IsValidIrsAmount(formVm.AmtFederalTax, "") AndAlso IsValidIrsAmount(formVm.AmtReportWinnings, "") AndAlso Val(formVm.AmtFederalTax) > 0.00 AndAlso Convert.ToDecimal(Val(formVm.AmtFederalTax)) >= Convert.ToDecimal(Val(formVm.AmtReportWinnings)) Then
      RetErrors.Add("Validation Box 4|BOX4", "Amount in Box 4 must be less than amount in Box 1.")
    End If
    ' Box 5 is required for wager codes 4 through 7 only.
    If String.IsNullOrEmpty(formVm.TransactionName) AndAlso wagerType > 3 AndAlso wagerType < 8 Then
      RetErrors.Add("Validation Box 5|BOX5", "Box 5 is required if the code entered in Box 3 is 4, 5, 6, or 7.")
    End If
  End Sub

  ''' <summary>
  ''' An original form needs some entry in Box 1.
  ''' </summary>
  Private Sub OriginalValidations(ByRef formVm As IrsFormW2GVm)
    If String.IsNullOrEmpty(formVm.AmtReportWinnings) Then
      RetErrors.Add("Validation amount in BOX1 blank|BOX1", "An amount greater than zero is required in Box 1.")
    End If
  End Sub

  ''' <summary>
  ''' A corrected form also needs a Box 1 entry, but its message allows zero.
  ''' </summary>
  Private Sub CorrectedValidations(ByRef formVm As IrsFormW2GVm)
    'We want show the same errors for Box1 as we do for Other
    If String.IsNullOrEmpty(formVm.AmtReportWinnings) Then
      RetErrors.Add("Validation amount in BOX1 blank|BOX1", "An amount is required in Box 1. Zero is allowed.")
    End If
  End Sub

  ''' <summary>
  ''' These rules use the indexer for some keys, which replaces an existing entry instead of
  ''' throwing as Add does.
  ''' </summary>
  Private Sub StateValidations(ByRef formVm As IrsFormW2GVm)
    Dim sqlParamUsState(1) As SQLiteParameter
    ' The lookup is by upper-cased state code, and a null name is sent as an empty string.
    sqlParamUsState(0) = New SQLiteParameter("@StateCode", If(formVm.StateName, "").ToUpper)
    Dim dsUSState As DataSet
    dsUSState = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, sqlParamUsState)
    ' The state is reported invalid only when the query returns no rows and a name was actually
    ' entered.
    If (dsUSState.Tables(0) IsNot Nothing AndAlso dsUSState.Tables(0).Rows.Count < 1) And Not String.IsNullOrEmpty(formVm.StateName) Then
      RetErrors.Add("Valid State|STATE_NAME", "State '" + formVm.StateName + "' is invalid.")
    End If

    ' The state name and Payer's State No. must be given together; either one alone is flagged on
    ' the missing side.
    If (Not (String.IsNullOrWhiteSpace(formVm.StateName))) AndAlso String.IsNullOrWhiteSpace(formVm.StateId) Then
      RetErrors("Valid not full state information|STATE_ID") = "Payer's State No. in Box 13 is missing."
    ElseIf String.IsNullOrWhiteSpace(formVm.StateName) AndAlso Not (String.IsNullOrWhiteSpace(formVm.StateId)) Then
      RetErrors("Valid not full state information|STATE_NAME") = "State name in Box 13 is missing."
    End If

    ' If Box 15 is blank, a valid Box 14 amount needs Box 13 complete. If Box 15 holds a valid
    ' amount, Box 13 and Box 14 are both required. Both cases write the same BOX14 key.
    If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld) AndAlso Not (String.IsNullOrWhiteSpace(formVm.StateWinnings)) AndAlso IsValidIrsAmount(formVm.StateWinnings, "") Then
      If (String.IsNullOrWhiteSpace(formVm.StateName) OrElse String.IsNullOrWhiteSpace(formVm.StateId)) Then
        RetErrors("Valid not full state income|BOX14") = "Box 13 must be completed if there is an amount entered in Box 14."
      End If
    ElseIf Not (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld)) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld, "") Then
      If (String.IsNullOrWhiteSpace(formVm.StateName) OrElse String.IsNullOrWhiteSpace(formVm.StateId) OrElse String.IsNullOrEmpty(formVm.StateWinnings)) Then
        RetErrors("Valid not full state income|BOX14") = "Box 13 and Box 14 must be completed if there is an amount entered in Box 15."
      End If
    End If

    ' Same rule as Box 4 against Box 1. For example, Box 14 of 50 with Box 15 of 60 is flagged.
    If Not String.IsNullOrEmpty(formVm.StateWinnings) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld, "") AndAlso IsValidIrsAmount(formVm.StateWinnings, "") AndAlso Val(formVm.StateTaxWithheld) > 0.00 AndAlso Convert.ToDecimal(Val(formVm.StateTaxWithheld)) >= Convert.ToDecimal(Val(formVm.StateWinnings)) Then
      RetErrors.Add("Valid state income|BOX15", "Amount in Box 15 must be less than amount in Box 14.")
    End If

    ' A Box 16 amount without a locality name is flagged here only when Box 17 is empty. When Box
    ' 17 is filled, the next rule covers that case instead.
    If Not String.IsNullOrWhiteSpace(formVm.LocalWinnings) AndAlso IsValidIrsAmount(formVm.LocalWinnings, "") AndAlso String.IsNullOrWhiteSpace(formVm.LocalName) AndAlso String.IsNullOrEmpty(formVm.LocalTaxWithheld) Then
      RetErrors.Add("Valid not full local information|BOX18", "Please enter Name of locality in Box 18.")
    End If
    ' A valid Box 17 amount requires both Box 16 and Box 18.
    If Not String.IsNullOrEmpty(formVm.LocalTaxWithheld) AndAlso IsValidIrsAmount(formVm.LocalTaxWithheld, "") Then
      If (String.IsNullOrEmpty(formVm.LocalWinnings) OrElse String.IsNullOrWhiteSpace(formVm.LocalName)) Then
        RetErrors.Add("Validation local blank|BOX17", "You must enter values in Boxes 16 and 18 if Box 17 is filled out.")
      End If
    End If
    ' Local withholding must be below local winnings whenever it is positive.
    If Not String.IsNullOrEmpty(formVm.LocalWinnings) AndAlso IsValidIrsAmount(formVm.LocalTaxWithheld, "") AndAlso IsValidIrsAmount(formVm.LocalWinnings, "") AndAlso Val(formVm.LocalTaxWithheld) > 0.00 AndAlso Convert.ToDecimal(Val(formVm.LocalTaxWithheld)) >= Convert.ToDecimal(Val(formVm.LocalWinnings)) Then
      RetErrors.Add("Valid not full local income|BOX16", "Amount in Box 17 must be less than amount in Box 16.")
    End If
  End Sub

  ''' <summary>
  ''' Same as Valid except that the payer is not checked.
  ''' </summary>
  Public Function ValidImport(ByRef formVm As IrsFormW2GVm) As Dictionary(Of String, String)
    ValidRecipient(formVm.CurrRecipientVm, Nothing)
    ValidForm(formVm)
    Return RetErrors
  End Function

End Class
