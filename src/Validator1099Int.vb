Imports LanraNix.TaxSoftware.Base
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Enums.EnumUtil
Imports LanraNix.TaxSoftware.ViewModel.ValidatorConstants
Imports LanraNix.Utilities
Imports System.Data.SQLite
''' <summary>
''' Validates a 1099-INT view model and collects messages in the inherited RetErrors dictionary.
''' Each key is a description and a control id joined by "|", such as "Valid box4|f4", so the caller
''' can tie each message to an input box. Checks add to the same dictionary rather than stopping at
''' the first failure.
''' </summary>
Public Class Validator1099Int
    Inherits ValidatorBase


    ''' <summary>
    ''' Runs the full check in a fixed order: payer (the recipient's parent filer), then recipient,
    ''' then form fields. All messages land in the shared RetErrors, so the returned dictionary
    ''' holds the results of all three stages.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099IntVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Field checks come first, and each result is assigned back to the ByRef view model. The
    ''' cross-field rules in SharedValidations and StateValidations then read these written-back
    ''' values, not the raw input, so this order must be kept.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099IntVm)
        formVm.PayerRtn = CheckNumeric(formVm.PayerRtn, "prtn")
        ' Federal boxes 1–6 and 8–13 pass the form's IsCorrected flag to CheckAmtField, so an
        ' original and a corrected form can be checked differently for the same box.
        formVm.InterestIncome = CheckAmtField(formVm.InterestIncome, "f1", formVm.IsCorrected, "")
        formVm.EarlyWithdrawal = CheckAmtField(formVm.EarlyWithdrawal, "f2", formVm.IsCorrected, "")
        formVm.UsSavingsAndTreas = CheckAmtField(formVm.UsSavingsAndTreas, "f3", formVm.IsCorrected, "")
        formVm.FederalIncome = CheckAmtField(formVm.FederalIncome, "f4", formVm.IsCorrected, "")
        formVm.Investment = CheckAmtField(formVm.Investment, "f5", formVm.IsCorrected, "")
        formVm.ForeignTax = CheckAmtField(formVm.ForeignTax, "f6", formVm.IsCorrected, "")
        ' Box 7 holds a country or possession name rather than an amount, so it goes through the
        ' country check. Its result is later trimmed and compared against Box 6.
        formVm.ForeignOrUSpossession = CheckIrsCountryField(formVm.ForeignOrUSpossession, "f7")
        formVm.TaxExempt = CheckAmtField(formVm.TaxExempt, "f8", formVm.IsCorrected, "")
        formVm.SpecifiedPrivate = CheckAmtField(formVm.SpecifiedPrivate, "f9", formVm.IsCorrected, "")
        formVm.MarketDiscount = CheckAmtField(formVm.MarketDiscount, "f10", formVm.IsCorrected, "")
        formVm.BondPremium = CheckAmtField(formVm.BondPremium, "f11", formVm.IsCorrected, "")
        formVm.BondPremiumOnTreasury = CheckAmtField(formVm.BondPremiumOnTreasury, "f12", formVm.IsCorrected, "")
        formVm.BondPremiumOnTaxExempt = CheckAmtField(formVm.BondPremiumOnTaxExempt, "f13", formVm.IsCorrected, "")
        ' The two state withholding boxes always pass True in place of IsCorrected. They get the
        ' same treatment whether or not the form is a correction.
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f17a", True, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f17b", True, "")
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "f16a")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "f16b")
        SharedValidations(formVm)
        StateValidations(formVm)
    End Sub
    ''' <summary>
    ''' Cross-field rules for the account number, routing number length, required boxes, the Box 4
    ''' limit, Box 6/7 pairing and Box 8/9/13 relations.
    ''' </summary>
    Private Sub SharedValidations(ByRef formVm As IrsForm1099IntVm)
        'check to be sure account number is valid
        Dim accountNumErrMsg = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-INT")
        ' IsAcctNumberValid signals success with the literal "Valid"; any other return value is
        ' the message to show. It is stored with the indexer, which replaces an existing entry
        ' under the same key instead of raising.
        If accountNumErrMsg <> "Valid" Then
            'ValidAcctNumber does not include Form name in the Control Id
            RetErrors("Valid accountNumber|raccountno") = accountNumErrMsg
        End If

        ' The length limit is checked on the value after CheckNumeric has processed it, and is
        ' skipped when the value is null or empty. For example, a 31-character value gets this
        ' error and a 30-character one does not.
        If Not (String.IsNullOrEmpty(formVm.PayerRtn)) AndAlso formVm.PayerRtn.Length > 30 Then
            ' Add, unlike the indexer assignment used elsewhere, raises an exception if this key
            ' is already in RetErrors. Keys added with Add must therefore be unique within one
            ' validation pass.
            RetErrors.Add("Max Payer RTN|prtn", "Payer’s Routing Transit Number cannot be longer than 30 characters.")
        End If

        Dim hasReportedAmount As Boolean = Not IsValidIrsAmount(formVm.InterestIncome, "") _
                            Or Not IsValidIrsAmount(formVm.EarlyWithdrawal, "") _
                            Or Not IsValidIrsAmount(formVm.UsSavingsAndTreas, "") _
                            Or Not IsValidIrsAmount(formVm.FederalIncome, "") _
                            Or Not IsValidIrsAmount(formVm.Investment, "") _
                            Or Not IsValidIrsAmount(formVm.ForeignTax, "") _
                            Or Not IsValidIrsAmount(formVm.TaxExempt, "") _
                            Or Not IsValidIrsAmount(formVm.SpecifiedPrivate, "") _
                            Or Not IsValidIrsAmount(formVm.MarketDiscount, "") _
                            Or Not IsValidIrsAmount(formVm.BondPremium, "") _
                            Or Not IsValidIrsAmount(formVm.BondPremiumOnTreasury, "") _
                            Or Not IsValidIrsAmount(formVm.BondPremiumOnTaxExempt, "") _
                            Or Not IsValidIrsAmount(formVm.StateTaxWithheld1, "") _
                            Or Not IsValidIrsAmount(formVm.StateTaxWithheld2, "")


        ' On an original form, a box that is blank or zero counts as not reported. On a corrected
        ' form, the Else branch below tests only for blank text, so an explicit 0.00 counts as an
        ' entry there.
        If Not formVm.IsCorrected Then
            ' At least one of boxes 1, 3, 8, 10, 11 or 13 must carry a value. Boxes 2, 4, 5, 6, 9
            ' and 12 alone do not satisfy this rule.
            If IsNullOrZero(formVm.InterestIncome) AndAlso
               IsNullOrZero(formVm.UsSavingsAndTreas) AndAlso
                IsNullOrZero(formVm.TaxExempt) AndAlso IsNullOrZero(formVm.MarketDiscount) AndAlso
                IsNullOrZero(formVm.BondPremium) AndAlso IsNullOrZero(formVm.BondPremiumOnTaxExempt) Then
                RetErrors.Add("Valid not full state information|f1", "There must be at least one value entered in boxes 1, 3, 8, 10, 11, or 13.")
            End If

            ' The Box 4 ceiling is applied in both branches, after the required-box test and
            ' before the Box 6/7 pairing.
            Box4Limit30percent(formVm)

            ' Box 6 and Box 7 must be filled together. A non-zero, valid Box 6 requires Box 7. A
            ' Box 6 that is blank or zero with Box 7 filled requires Box 6. A Box 6 value that is
            ' non-zero but fails IsValidIrsAmount matches neither arm, so no pairing message is
            ' added.
            If Not IsNullOrZero(formVm.ForeignTax) AndAlso
                IsValidIrsAmount(formVm.ForeignTax, "") Then
                If String.IsNullOrEmpty(formVm.ForeignOrUSpossession.Trim()) Then
                    RetErrors.Add("Valid ForeignPossession|f7", "Box 7 is required when a value is entered in Box 6.")
                End If
            ElseIf IsNullOrZero(formVm.ForeignTax) AndAlso
                    Not String.IsNullOrEmpty(formVm.ForeignOrUSpossession.Trim()) Then
                RetErrors.Add("Valid ForeignTax|f6", "Box 6 is required when a value is entered in Box 7.")
            End If
        Else
            ' Same required-box rule as the original-form branch, but only blank or
            ' whitespace-only text counts as missing. So "0" in Box 1 alone satisfies it on a
            ' corrected form.
            If String.IsNullOrWhiteSpace(formVm.InterestIncome) AndAlso
               String.IsNullOrWhiteSpace(formVm.UsSavingsAndTreas) AndAlso
                String.IsNullOrWhiteSpace(formVm.TaxExempt) AndAlso String.IsNullOrWhiteSpace(formVm.MarketDiscount) AndAlso
                String.IsNullOrWhiteSpace(formVm.BondPremium) AndAlso String.IsNullOrWhiteSpace(formVm.BondPremiumOnTaxExempt) Then
                RetErrors.Add("Valid not full state information|f1", "There must be at least one value entered in boxes 1, 3, 8, 10, 11, or 13.")
            End If

            Box4Limit30percent(formVm)

            ' Corrected-form version of the Box 6/7 pairing. Here a Box 6 of 0.00 counts as
            ' entered, so it requires Box 7.
            If Not String.IsNullOrWhiteSpace(formVm.ForeignTax) AndAlso
                IsValidIrsAmount(formVm.ForeignTax, "") Then
                If String.IsNullOrEmpty(formVm.ForeignOrUSpossession.Trim()) Then
                    RetErrors.Add("Valid ForeignPossession|f7", "Box 7 is required when a value is entered in Box 6.")
                End If
            ElseIf String.IsNullOrWhiteSpace(formVm.ForeignTax) AndAlso
                    Not String.IsNullOrEmpty(formVm.ForeignOrUSpossession.Trim()) Then
                RetErrors.Add("Valid ForeignTax|f6", "Box 6 is required when a value is entered in Box 7.")
            End If

        End If

        ' Box 9 is compared with Box 8 only when both are valid amounts and Box 9 is positive. A
        ' blank or zero Box 9 skips the rule entirely.
        If IsValidIrsAmount(formVm.TaxExempt, "") AndAlso
            IsValidIrsAmount(formVm.SpecifiedPrivate, "") AndAlso
            (Val(formVm.SpecifiedPrivate) > 0) Then

            ' Box 9 must be strictly less than Box 8. For example, Box 8 = 500 and Box 9 = 500
            ' gives 500 <= 500 and adds the error, while Box 9 = 400 passes. Val yields a Double,
            ' which CDec converts to Decimal before the comparison.
            If CDec(Val(formVm.TaxExempt)) <= CDec(Val(formVm.SpecifiedPrivate)) Then
                RetErrors.Add("Valid box9 and box8 not full|f9", "The value in Box 9 must be less than Box 8.")
            End If
        End If

        ' Boxes 8 and 13 may not both be positive valid amounts. The two branches below add the
        ' same key and differ only in wording: a corrected form's message also allows zero.
        If IsValidIrsAmount(formVm.TaxExempt, "") AndAlso
                    (Val(formVm.TaxExempt) > 0) AndAlso
                     IsValidIrsAmount(formVm.BondPremiumOnTaxExempt, "") AndAlso
                                      (Val(formVm.BondPremiumOnTaxExempt) > 0) Then
            If formVm.IsCorrected Then
                RetErrors.Add("Valid BondPremium|f13", "There is a value in Box 8, therefore, Box 13 must be blank or zero.")
            Else
                RetErrors.Add("Valid BondPremium|f13", "There is a value in Box 8, therefore, Box 13 must be blank.")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Looks up State1 and State2 in the local SQLite state table to validate the codes. It then
    ''' checks direct-filing eligibility, the state ID format for supported states, and that the
    ''' 15/16/17 box groups are filled together.
    ''' </summary>
    Private Sub StateValidations(ByRef formVm As IrsForm1099IntVm)
        'Validate State filings flags
        Dim Req(1) As SQLiteParameter

        ' The code is upper-cased before it is bound to @StateCode, so "ar" and "AR" find the same
        ' row.
        Req(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper())
        Dim dsCurrent1 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, Req)

        Dim Req2(1) As SQLiteParameter
        Req2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper())
        Dim dsCurrent2 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, Req2)

        ' When both lookups return no table, the existence and eligibility checks are skipped. The
        ' later ID-format and box-completeness checks run either way.
        If dsCurrent1.Tables(0) Is Nothing And dsCurrent2.Tables(0) Is Nothing Then
            'do nothing
        Else
            ' A blank State1 is not reported here, because an empty code finds no row and would
            ' otherwise always produce an error. Only a non-empty code with zero matching rows is
            ' invalid.
            If (dsCurrent1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1)) Then _
                RetErrors.Add("Valid State|f15a", $"State '{formVm.State1}' is invalid.")


            ' The eligibility error is raised only for a state that exists in the table, is
            ' flagged for direct filing, and fails IsStateEligible1099INT. The message uses the
            ' Name column of the first matching row together with the upper-cased code.
            If ((dsCurrent1.Tables(0).Rows.Count > 0) And formVm.IsStateFiling1 And Not IsStateEligible1099INT(formVm.State1)) Then
                RetErrors.Add("Invalid StateDirect|f16a_bit", $"Direct State Filing is not supported for the State of {dsCurrent1.Tables(0).Rows(0)("Name").ToString()} ({ UCase(formVm.State1)}).")
            End If

            ' Same existence check for the second state, reported against control f15b.
            If (dsCurrent2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2)) Then _
                RetErrors.Add("Valid State|f15b", $"State '{formVm.State2}' is invalid.")

            ' Same eligibility check for the second state, reported against f16b_bit.
            If ((dsCurrent2.Tables(0).Rows.Count > 0) And formVm.IsStateFiling2 And Not IsStateEligible1099INT(formVm.State2)) Then
                RetErrors.Add("Invalid StateDirect|f16b_bit", $"Direct State Filing is not supported for the State of {dsCurrent2.Tables(0).Rows(0)("Name").ToString()} ({UCase(formVm.State2)}).")
            End If

        End If


        ' Each state is matched by comparing the code, ignoring case, with the description of the
        ' DirectStateFilingList member, and only the first matching ElseIf runs. A state not in
        ' this chain, or a blank Box 16a, gets no format check at all.
        If String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Arkansas), StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
           Not ValidationStateID.ValidArkansasID(formVm.StateIdNo1) Then
            ' Written with the indexer, so if the same key is already present this message
            ' replaces it rather than raising.
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Delaware), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidDelawareID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Kansas), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidKansasID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Massachusetts), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Maine), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidMaineID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Montana), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidMontanaID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.NorthDakota), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.RhodeIsland), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        ElseIf String.Equals(formVm.State1, EnumUtil.GetEnumDescription(DirectStateFilingList.Wisconsin), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) AndAlso
          Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo1) Then
            RetErrors("Valid not full state information|f16a") =
                "Please enter a valid Payer’s State Identification No. in Box 16a."
        End If

        ' Repeats the state-specific ID format chain for the second state slot, checking
        ' StateIdNo2 against State2 and reporting on f16b.
        If String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Arkansas), StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
           Not ValidationStateID.ValidArkansasID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Delaware), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidDelawareID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Kansas), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidKansasID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Massachusetts), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Maine), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidMaineID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Montana), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidMontanaID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.NorthDakota), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.RhodeIsland), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        ElseIf String.Equals(formVm.State2, EnumUtil.GetEnumDescription(DirectStateFilingList.Wisconsin), StringComparison.OrdinalIgnoreCase) AndAlso
          Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) AndAlso
          Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo2) Then
            RetErrors("Valid not full state information|f16b") =
                "Please enter a valid Payer’s State Identification No. in Box 16b."
        End If

        ' Without direct filing, a valid Box 17a amount requires both Box 15a and Box 16a. When
        ' 17a is blank or not a valid amount, 15a and 16a must still be both present or both
        ' absent.
        If Not formVm.IsStateFiling1 Then
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso
                IsValidIrsAmount(formVm.StateTaxWithheld1, "") Then
                If (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                    RetErrors.Add("Valid not full state 1 Filing|f17a", "Box 17a is filled out, therefore, Box 15a and Box 16a are required.")
                End If
            Else 'Box17a Empty or Zero or Invalid
                ' Both mismatch messages use the same f15a key with the indexer, so at most one of
                ' them is stored. The message about a missing Box 16a is also attached to the f15a
                ' control.
                If Not String.IsNullOrWhiteSpace(formVm.State1) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                    RetErrors("Valid not full state information|f15a") = "Payer's State identification no. in Box 16a is missing."
                ElseIf String.IsNullOrWhiteSpace(formVm.State1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                    RetErrors("Valid not full state information|f15a") = "State in Box 15a is missing."
                End If
            End If
        Else
            ' With direct filing, state, ID and withholding must all be non-blank. Only blank text
            ' is tested here, so a withholding of "0" passes this rule.
            If String.IsNullOrWhiteSpace(formVm.State1) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo1) OrElse String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
                RetErrors("Valid not full state 1 Filing|f17a") = "State tax withheld, State, and Payer's state no. cannot be blank for Direct-to-State filing."
            End If
        End If

        ' Same completeness rules for the second state slot, using boxes 15b, 16b and 17b.
        If Not formVm.IsStateFiling2 Then
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso
                IsValidIrsAmount(formVm.StateTaxWithheld2, "") Then
                If String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors.Add("Valid not full state 2 Filing|f17b", "Box 17b is filled out, therefore, Box 15b and Box 16b are required.")
                End If
            Else 'Box17b Empty or Zero or Invalid
                If Not String.IsNullOrWhiteSpace(formVm.State2) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors("Valid not full state information|f15b") = "Payer's State identification no. in Box 16b is missing."
                ElseIf String.IsNullOrWhiteSpace(formVm.State2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors("Valid not full state information|f15b") = "State in Box 15b is missing."
                End If
            End If
        Else
            ' Direct filing for the second state likewise requires State2, StateIdNo2 and
            ' StateTaxWithheld2 to be non-blank.
            If String.IsNullOrWhiteSpace(formVm.State2) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo2) OrElse String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
                RetErrors("Valid not full state 2 Filing|f17b") = "State tax withheld, State, and Payer's state no. cannot be blank for Direct-to-State filing."
            End If
        End If
    End Sub
    ''' <summary>
    ''' Caps Box 4 at the FedTaxWithholdINT rate applied to the sum of Box 1 and Box 3, rounded to
    ''' cents. The check runs only when all three boxes are valid amounts.
    ''' </summary>
    Private Sub Box4Limit30percent(ByRef formVm As IrsForm1099IntVm)
        If (IsValidIrsAmount(formVm.FederalIncome, "") AndAlso
            IsValidIrsAmount(formVm.InterestIncome, "") AndAlso
            IsValidIrsAmount(formVm.UsSavingsAndTreas, "")) AndAlso
            CDec(Val(formVm.FederalIncome)) > Math.Round((CDec(Val(formVm.InterestIncome)) + CDec(Val(formVm.UsSavingsAndTreas))) * FedTaxWithholdINT, 2) Then
            RetErrors.Add("Valid box4|f4", FedTaxWithheldLimit)
        End If
    End Sub
    ''' <summary>
    ''' Import path: the recipient and form are checked, but ValidPayer is not called, so payer
    ''' messages appear only through Valid.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099IntVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
