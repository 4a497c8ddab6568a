' Validates one 1099-R form model and collects the problems as messages in the RetErrors
' dictionary, keyed as "description|fieldId" so each message can be tied to a form field. Valid
' checks the payer, then the recipient, then the form, and ValidImport does the same without the
' payer. ValidForm first runs every amount, year and locality field through CheckAmtField,
' CheckNumeric or CheckStateField and writes the results back onto the model. It then branches on
' IsCorrected, applies the cross-box rules in SharedValidations, and ends with StateValidations,
' which looks up both state codes in a SQLite table and checks payer state numbers and state and
' local box completeness. Every method adds to the same RetErrors instance and returns it, and
' nothing here clears it between calls.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

''' <summary>
''' Form-level validator for 1099-R models; all findings go into the shared RetErrors dictionary
''' rather than being thrown, so callers inspect the returned dictionary to decide whether the form
''' passed.
''' </summary>
Public Class Validator1099R
    Inherits ValidatorBase

    ''' <summary>
    ''' Full validation entry point: payer, recipient, then form fields, all adding to one
    ''' dictionary, so the result holds messages from all three stages. formVm must have
    ''' CurrRecipientVm and its ParentFilerVm set, because both are dereferenced before any form
    ''' check runs.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099Rvm) As Generic.Dictionary(Of String, String)

        ' The payer is reached through the current recipient's ParentFilerVm, so the form is
        ' validated against the filer that owns its recipient.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)

        ' The return value is ignored because ValidForm returns the same RetErrors instance that
        ' is returned below.
        ValidForm(formVm)

        Return RetErrors
    End Function

    ''' <summary>
    ''' Normalizes the box values, then runs the original-or-corrected branch, the shared cross-box
    ''' rules and the state and local rules, in that order. The later steps read the values written
    ''' back in the first block, so that block must stay first.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1099Rvm) As Generic.Dictionary(Of String, String)

        ' Each CheckAmtField result replaces the model's value, so the later comparisons with Val
        ' and IsValidIrsAmount work on the checked text. The third argument is fixed True for
        ' Boxes 1, 2a, 7d, 14a and 14b and follows IsCorrected for the other amount boxes, so only
        ' those other boxes are checked differently on corrected forms.
        formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "f1", True, "")
        formVm.AmtTaxable = CheckAmtField(formVm.AmtTaxable, "f2a", True, "")
        formVm.AmtCapitalGain = CheckAmtField(formVm.AmtCapitalGain, "f3", formVm.IsCorrected, "")
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "f4", formVm.IsCorrected, "")
        formVm.AmtInsurance = CheckAmtField(formVm.AmtInsurance, "f5", formVm.IsCorrected, "")
        formVm.AmtSecurities = CheckAmtField(formVm.AmtSecurities, "f6", formVm.IsCorrected, "")
        formVm.AmtEarningsExcess = CheckAmtField(formVm.AmtEarningsExcess, "f7d", True, "")
        formVm.AmtOther = CheckAmtField(formVm.AmtOther, "f8a", formVm.IsCorrected, "")
        formVm.AmtTotalContribution = CheckAmtField(formVm.AmtTotalContribution, "f9b", formVm.IsCorrected, "")
        formVm.AmtToIrr = CheckAmtField(formVm.AmtToIrr, "f10", formVm.IsCorrected, "")
        ' Box 11 holds a year rather than an amount, so it goes through CheckNumeric;
        ' SharedValidations later checks its length and range.
        formVm.FirstYearOfRoth = CheckNumeric(formVm.FirstYearOfRoth, "f11")
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f14a", True, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f14b", True, "")
        formVm.StateDistribution1 = CheckAmtField(formVm.StateDistribution1, "f16a", formVm.IsCorrected, "")
        formVm.StateDistribution2 = CheckAmtField(formVm.StateDistribution2, "f16b", formVm.IsCorrected, "")
        formVm.LocalTaxWithheld1 = CheckAmtField(formVm.LocalTaxWithheld1, "f17a", formVm.IsCorrected, "")
        formVm.LocalTaxWithheld2 = CheckAmtField(formVm.LocalTaxWithheld2, "f17b", formVm.IsCorrected, "")
        formVm.LocalDistribution1 = CheckAmtField(formVm.LocalDistribution1, "f19a", formVm.IsCorrected, "")
        formVm.LocalDistribution2 = CheckAmtField(formVm.LocalDistribution2, "f19b", formVm.IsCorrected, "")
        ' The Box 18 locality names go through CheckStateField instead of an amount check.
        formVm.Local1 = CheckStateField(formVm.Local1, "f18a")
        formVm.Local2 = CheckStateField(formVm.Local2, "f18b")

        ' Corrected and original forms each get their own rule set before the rules common to
        ' both.
        If formVm.IsCorrected Then
            CorrectedValidations(formVm)
        Else
            ' Original forms add nothing here; the original-only rule in SharedValidations is
            ' guarded by Not IsCorrected instead.
            OriginalValidations(formVm)
        End If

        ' Runs for both kinds of form, after the branch above.
        SharedValidations(formVm)

        ' State and local checks come last and can overwrite, under the same key, messages written
        ' earlier through the dictionary indexer.
        StateValidations(formVm)

        Return RetErrors
    End Function

    ''' <summary>
    ''' Applies the cross-box rules for Boxes 1 through 13. Entries written through the indexer
    ''' replace any earlier message under the same key, while RetErrors.Add throws an
    ''' ArgumentException if that key is already present. Amount comparisons run only after both
    ''' sides pass IsValidIrsAmount, and Val converts them by reading the leading numeric part of
    ''' the text (for example "1500.00" gives 1500).
    ''' </summary>
    Private Sub SharedValidations(ByRef formVm As IrsForm1099Rvm)
        ' Allowed Box 7a values, matched exactly against the whole DistributionCode string. Array
        ' Contains uses ordinal comparison, so "1B" is accepted and "1b" is not.
        Dim distributionCodeList() As String = {"1", "18", "1B", "1D", "1K", "1L", "1M", "1P", "2", "28", "2B", "2D", "2K", "2L", "2M", "2P", "3", "3D", "4", "48", "4A", "4B", "4D", "4G", "4H", "4K", "4L", "4M", "4P", "4Y", "5", "6", "6W", "7", "7A", "7B", "7D", "7K", "7L", "7M", "7Y", "8", "81", "82", "84", "8B", "8J", "8K", "9", "A", "A4", "A7", "B", "B1", "B2", "B4", "B7", "B8", "BG", "BL", "BM", "BP", "BU", "C", "CD", "D", "DC", "D1", "D2", "D3", "D4", "D7", "E", "F", "G", "G4", "GB", "GK", "H", "H4", "J", "J8", "JP", "JS", "K", "K1", "K2", "K4", "K7", "K8", "KG", "KY", "L", "L1", "L2", "L4", "L7", "LB", "M", "M1", "M2", "M4", "M7", "MB", "N", "P", "P1", "P2", "P4", "PB", "PJ", "Q", "R", "S", "SJ", "T", "U", "UB", "W", "W6", "Y", "Y4", "Y7", "YK"}
        Dim checkDateTemp As DateTime
        ' Both bounds come from the inherited year settings and are parsed on every call. They
        ' bound the Box 13 payment date check at the end of this method.
        Dim FirstDate As DateTime = DateTime.Parse(FirstDayOfTheYear)
        Dim LastDate As DateTime = DateTime.Parse(LastDayOfTaxYear)

        Dim accountValid As String
        ' IsAcctNumberValid returns the literal "Valid" on success; any other string is used
        ' directly as the message for the account field.
        accountValid = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-R")
        If accountValid <> "Valid" Then
            RetErrors("Valid accountNumber|raccountno") = accountValid
        End If

        ' Box 1 is required whether the form is original or corrected; whitespace alone counts as
        ' missing.
        If String.IsNullOrWhiteSpace(formVm.AmtGrossDistribution) Then
            RetErrors("Validation Missing Box 1|f1") = "Box 1 is required."
        End If

        ' Box 2a may not exceed Box 1. Example: Box 1 "1000" and Box 2a "1500" both pass
        ' IsValidIrsAmount, 1500 > 1000, so the f2a message is set.
        If (Not String.IsNullOrEmpty(formVm.AmtGrossDistribution)) AndAlso IsValidIrsAmount(formVm.AmtGrossDistribution, "") AndAlso IsValidIrsAmount(formVm.AmtTaxable, "") Then
            If CDec(Val(formVm.AmtTaxable)) > CDec(Val(formVm.AmtGrossDistribution)) Then
                RetErrors("Validation Box 2a|f2a") = "Box 2a cannot be greater than Box 1."
            End If

        End If

        ' This rule applies to original forms only.
        If Not formVm.IsCorrected AndAlso Not String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
            ' Val returns 0 for "0", for "0.00" and also for text with no leading digits, so any
            ' of these enters the zero branch.
            If Val(formVm.AmtGrossDistribution) = 0 Then
                ' With Box 1 at zero this fires when Box 2a is zero and Box 5 is blank, or when
                ' Box 2a is blank and Box 5 has a value. Example: Box 1 "0", Box 2a "0", Box 5
                ' "25" passes, while Box 5 "" fails. With both 2a and 5 blank this rule is silent
                ' and the Box 2b rule below applies.
                If (Not String.IsNullOrEmpty(formVm.AmtTaxable) AndAlso Val(formVm.AmtTaxable) = 0 AndAlso String.IsNullOrEmpty(formVm.AmtInsurance)) OrElse (String.IsNullOrEmpty(formVm.AmtTaxable) AndAlso Not String.IsNullOrEmpty(formVm.AmtInsurance)) Then
                    RetErrors("Validation Box 1 2a and 5|f1") = "Box 1 can only be zero when Box 2a is zero and Box 5 is greater than zero."
                End If
            End If
        End If


        ' A blank Box 2a is accepted only when the 'not determined' checkbox is set; an explicit
        ' zero counts as a value.
        If String.IsNullOrEmpty(formVm.AmtTaxable) Then
            If formVm.IsNotDetermined = False Then
                RetErrors.Add("Validation Box 2b|f2b1_bit", "Box 2a must have a value: zero is accepted or Box 2b 'Taxable Amount not determined' must be checked.")
            End If
        End If

        ' Box 3 may not exceed Box 1. This uses a different key from the Box 3 versus Box 2a check
        ' below, so both can be reported at once.
        If Not String.IsNullOrEmpty(formVm.AmtCapitalGain) AndAlso Not String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
            If IsValidIrsAmount(formVm.AmtCapitalGain, "") AndAlso IsValidIrsAmount(formVm.AmtGrossDistribution, "") Then
                If CDec(Val(formVm.AmtCapitalGain)) > CDec(Val(formVm.AmtGrossDistribution)) Then
                    RetErrors.Add("Validation Box 3and1|f3", "Box 3 cannot be greater than Box 1.")
                End If
            End If
        End If

        'ID# 211677
        If Not String.IsNullOrEmpty(formVm.AmtCapitalGain) Then
            ' Any valid Box 3 amount needs some entry in Box 2a, even zero.
            If IsValidIrsAmount(formVm.AmtCapitalGain, "") AndAlso String.IsNullOrEmpty(formVm.AmtTaxable) Then
                RetErrors.Add("Validation Box 2a|f2a", "Box 2a must be completed if an amount is entered in Box 3.")
            End If
        End If


        ' Box 3 may not exceed Box 2a. Example: Box 3 "300" and Box 2a "200" give 300 > 200 and
        ' add the f3 message.
        If Not String.IsNullOrEmpty(formVm.AmtCapitalGain) AndAlso Not String.IsNullOrEmpty(formVm.AmtTaxable) Then
            If IsValidIrsAmount(formVm.AmtCapitalGain, "") AndAlso IsValidIrsAmount(formVm.AmtTaxable, "") Then
                If CDec(Val(formVm.AmtCapitalGain)) > CDec(Val(formVm.AmtTaxable)) Then
                    RetErrors.Add("Validation Box 3|f3", "Box 3 cannot be greater than Box 2a.")
                End If
            End If
        End If

        'ID# 190045
        If formVm.IsNotDetermined Then
            ' The two Box 2b checkboxes are mutually exclusive. When only 'not determined' is
            ' checked and Box 7b is not, Box 2a must be blank. Together with the blank-2a rule
            ' above: without 2b 'not determined', 2a must be filled, and with it but without 7b,
            ' 2a must be empty.
            If formVm.IsTotalDistribution Then
                RetErrors.Add("Validation Box 2b|f2b2_bit", "Only one checkbox in Box 2b is allowed.")
            Else
                If formVm.IsIraSepSimple = False Then
                    If Not String.IsNullOrEmpty(formVm.AmtTaxable) Then
                        RetErrors.Add("Validation Box 7b|f7b_bit", "When Box 2b 'Taxable Amount not determined' is checked and Box 7b 'IRA/SEP/SIMPLE' is not checked, then Box 2a must be blank.")
                    End If
                End If
            End If
        End If

        ' A blank code gets the 'required' message and a non-blank one outside the list gets the
        ' 'invalid' message; the two keys differ, but only one of them can be set.
        If Not String.IsNullOrEmpty(formVm.DistributionCode) Then
            If Not distributionCodeList.Contains(formVm.DistributionCode) Then
                RetErrors("Validation Box 7a codes|f7a") = "Box 7a (Distribution Code) is invalid."
            End If
        Else
            RetErrors("Validation Box 7a Code Missing|f7a") = "Box 7a (Distribution Code) is required."
        End If

        ' When Box 1 holds a valid amount and Box 7b is checked, Box 2a may not be blank.
        If Not String.IsNullOrEmpty(formVm.AmtGrossDistribution) AndAlso IsValidIrsAmount(formVm.AmtGrossDistribution, "") Then
            If formVm.IsIraSepSimple Then
                If String.IsNullOrEmpty(formVm.AmtTaxable) Then
                    RetErrors.Add("Validation Box 7b|f7b_bit", "Box 7b 'IRA/SEP/SIMPLE' is checked, Box 2a cannot be blank.")
                End If
            End If
        End If

        ' Boxes 7b and 7c are exclusive checkboxes.
        If formVm.IsIraSepSimple AndAlso formVm.IsTrumpAccount Then
            RetErrors.Add("Validation Box 7c|f7c_bit", "Boxes 7b and 7c cannot both be checked.")
        End If

        ' Box 7d is first capped by Box 1. Below that cap, a positive 7d is accepted only when 7c
        ' is checked. Example: 7d "50", Box 1 "1000", 7b checked and 7c not gives the 7b message;
        ' neither checked gives the 7c message; 7c checked adds nothing here.
        If Not String.IsNullOrEmpty(formVm.AmtGrossDistribution) AndAlso IsValidIrsAmount(formVm.AmtGrossDistribution, "") AndAlso IsValidIrsAmount(formVm.AmtEarningsExcess, "") Then
            If CDec(Val(formVm.AmtEarningsExcess)) > CDec(Val(formVm.AmtGrossDistribution)) Then
                RetErrors("Validation Box 7d|f7d") = "Box 7d cannot be greater than Box 1."
            Else
                If Val(formVm.AmtEarningsExcess) > 0 Then
                    If formVm.IsIraSepSimple AndAlso Not formVm.IsTrumpAccount Then
                        RetErrors("Validation Box 7d|f7d") = "Box 7d cannot be greater than zero if Box 7b is checked."
                    ElseIf Not formVm.IsIraSepSimple AndAlso Not formVm.IsTrumpAccount Then
                        RetErrors("Validation Box 7d|f7d") = "Box 7d cannot be greater than zero if Box 7c is not checked."
                    End If
                End If
            End If
        End If


        ' A non-numeric Box 11 adds no message here.
        If Not String.IsNullOrEmpty(formVm.FirstYearOfRoth) Then
            If IsNumeric(formVm.FirstYearOfRoth) Then
                ' The "$" is removed before the length check so that a year carrying that symbol
                ' is measured without it. Example: "123" has length 3 and gets the 'incorrect'
                ' message.
                If Replace(formVm.FirstYearOfRoth, "$", "").Length = 4 Then
                    ' A four-digit year must lie between BeginningYear and BaseVm.SoftwareTaxYear
                    ' inclusive; one that does also needs a Box 5 entry.
                    If Val(formVm.FirstYearOfRoth) > BaseVm.SoftwareTaxYear Or Val(formVm.FirstYearOfRoth) < BeginningYear Then
                        RetErrors.Add("Validation Box 11|f11", "The year in Box 11 is incorrect.")
                    Else
                        If String.IsNullOrEmpty(formVm.AmtInsurance) Then
                            RetErrors.Add("Validation Box 11|f11", "Box 5 must be completed if a year is entered in Box 11.")
                        End If
                    End If
                Else
                    RetErrors.Add("Validation Box 11|f11", "The year in Box 11 is incorrect.")
                End If
            End If
        End If

        ' parsedValue only receives the TryParse result; the range test reads the text again
        ' through Val.
        Dim parsedValue As Integer
        ' Box 8b must be a whole number from 1 to 99. Example: "50" passes, "12.5" fails TryParse
        ' and gets the 'invalid' message, and "0" or "100" gets the range message.
        If Not String.IsNullOrEmpty(formVm.PercentOther) Then
            If Not Integer.TryParse(formVm.PercentOther, parsedValue) Then
                RetErrors.Add("Validation Box 8b|f8b", "The value in Box 8b percentage is invalid.")
            Else
                If Val(formVm.PercentOther) < 1 OrElse Val(formVm.PercentOther) > 99 Then
                    RetErrors.Add("Validation Box 8b|f8b", "Box 8b percentage cannot have a value greater than 99%.")
                End If
            End If
        End If

        ' Box 9a follows the same whole-number rule, 1 to 99, as Box 8b.
        If Not String.IsNullOrEmpty(formVm.YourPercentage) Then
            If Not Integer.TryParse(formVm.YourPercentage, parsedValue) Then
                RetErrors.Add("Validation Box 9a|f9a", "The value in Box 9a percentage is invalid.")
            Else
                If Val(formVm.YourPercentage) < 1 OrElse Val(formVm.YourPercentage) > 99 Then
                    RetErrors.Add("Validation Box 9a|f9a", "Box 9a percentage cannot have a value greater than 99%.")
                End If
            End If
        End If

        ' Box 13 must parse as a date and be at least 8 characters long, so a short form such as
        ' "1/1/26" is rejected even though it parses. A parsed date must also fall between
        ' FirstDate and LastDate.
        If Not String.IsNullOrEmpty(formVm.PaymentDate) Then
            If Not (DateTime.TryParse(formVm.PaymentDate, checkDateTemp) AndAlso formVm.PaymentDate.Length >= 8) Then
                RetErrors.Add("Validation Date format|rpaymentdate", "Invalid date format in Box 13.")
            ElseIf checkDateTemp < FirstDate OrElse checkDateTemp > LastDate Then
                RetErrors.Add("Validation Date Max|rpaymentdate", "Box 13 date must be between 1/1/2026 and 12/31/2026.")
            End If
        Else
            ' Any Box 7a code containing "C", such as "C", "CD" or "DC", requires Box 13.
            ' A blank DistributionCode is already reported as missing above.
            If Not String.IsNullOrEmpty(formVm.DistributionCode) AndAlso formVm.DistributionCode.Contains("C"c) Then
                RetErrors.Add("Validation Date format|rpaymentdate", "Box 13 date is required when Box 7a code is 'C'.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Checks the two state rows (Boxes 14 to 16) and the two local rows (Boxes 17 to 19). For each
    ''' state row the steps are: database existence and direct-filing eligibility, then the payer
    ''' state number format, then box completeness, which depends on whether direct-to-state filing
    ''' is checked. The local rows are checked only for completeness. State1 and State2 must not be
    ''' Nothing, because ToUpper is called on them directly.
    ''' </summary>
    Private Sub StateValidations(ByRef formVm As IrsForm1099Rvm)

        'Reusable parameters
        Dim parameters(1) As SQLite.SQLiteParameter
        Dim stateDs_1 As DataSet
        ' The state code is upper-cased before the lookup, so "ny" and "NY" look up the same row.
        parameters(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State1.ToUpper())
        ' Each lookup returns a DataSet whose first table holds the matching state record; its
        ' "Name" column is used in the direct-filing message.
        stateDs_1 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, parameters)
        'Reusable parameters
        Dim parameters_2(1) As SQLite.SQLiteParameter
        Dim stateDs_2 As DataSet
        parameters_2(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State2.ToUpper())
        stateDs_2 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, parameters_2)

        If Not (stateDs_1.Tables(0) Is Nothing And stateDs_2.Tables(0) Is Nothing) Then


            ' An unknown state is reported only when State1 is not empty, with the text exactly as
            ' entered. Example: "xx" gives "State 'xx' is invalid." Blank states reach the Else
            ' branch but have no row, so they add nothing there.
            If stateDs_1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Invalid State|f15a", "State '" & formVm.State1 & "' is invalid.")
            Else
                ' A known state with direct-to-state filing checked must also pass
                ' IsStateEligible1099R; otherwise the message names the state from the table plus
                ' the upper-cased code.
                If (stateDs_1.Tables(0).Rows.Count > 0 And formVm.IsStateFiling1 And Not IsStateEligible1099R(formVm.State1)) Then
                    RetErrors.Add("Invalid StateDirect|f15a_bit", "Direct State Filing is not supported for the State of " & "" & stateDs_1.Tables(0).Rows(0)("Name").ToString() & " (" & UCase(formVm.State1) & ").")
                End If
            End If

            ' The same existence and eligibility checks for the second state row, reported under
            ' the Box 15b keys.
            If stateDs_2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Invalid State|f15b", "State '" & formVm.State2 & "' is invalid.")
            Else
                If (stateDs_2.Tables(0).Rows.Count > 0 And formVm.IsStateFiling2 And Not IsStateEligible1099R(formVm.State2)) Then
                    RetErrors.Add("Invalid StateDirect|f15b_bit", "Direct State Filing is not supported for the State of " & "" & stateDs_2.Tables(0).Rows(0)("Name").ToString() & " (" & UCase(formVm.State2) & ").")
                End If
            End If
        End If


        ' Checks the format of the Box 15a payer state number. The first validator that rejects
        ' the number jumps to Here1, which records one Box 15a error. If State1 matches no listed
        ' state, or the number passes, GoTo Here2 skips that error. Each state is matched upper-cased
        ' against the enum description, like the database lookup above. The Iowa,
        ' South Carolina and Virginia validators also receive the payer's TaxId.
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) Then
            ' A blank payer state number skips the format check; the completeness checks further
            ' down deal with missing numbers.
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidArkansasID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidColoradoID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WASHINGTONDC) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidWashingtonDcID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DELAWARE) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidDelawareID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidGeorgiaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidIowaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ILLINOIS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidIllinoisID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidKansasID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidLouisianaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMichiganID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMinnesotaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSOURI) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMissouriID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSISSIPPI) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMississippiID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidMontanaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHCAROLINA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidNorthCarolinaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHDAKOTA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidOregonID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODEISLAND) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTHCAROLINA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidUtahID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidVirginiaID(formVm.StateIdNo1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidVermontID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If

        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo1) Then
                    GoTo Here1
                End If
            End If
        End If
        GoTo Here2

Here1:
        RetErrors("Valid incorrect state information|f15a") = "Please enter a valid Payer's State No. in Box 15a."

Here2:
        ' Kentucky sits outside the jump chain so it can write its own longer message, with the
        ' six-digit padding hint, under the same key that Here1 uses. State1 matches only one
        ' description, so the two never compete.
        If formVm.State1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                If Not ValidationStateID.ValidKentuckyID(formVm.StateIdNo1) Then
                    RetErrors("Valid incorrect state information|f15a") = "Please enter a valid Payer's State No. in Box 15a. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
                End If
            End If
        End If

        'state validations

        ' Direct to state
        If Not formVm.IsStateFiling1 Then

            'check if boxes are empty
            If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso String.IsNullOrEmpty(formVm.StateDistribution1) AndAlso
                    String.IsNullOrWhiteSpace(formVm.StateDistribution1) AndAlso
                    (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) Then

                ' Runs only when Boxes 14a and 16a are both blank: it flags a state without a
                ' payer number, or a number without a state.
                If Not (String.IsNullOrWhiteSpace(formVm.State1)) AndAlso (String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                    RetErrors("Valid not full state information|f15a") = "Payer's State No. in Box 15a is missing."
                ElseIf (String.IsNullOrWhiteSpace(formVm.State1)) AndAlso Not (String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                    RetErrors("Valid not full state information|f15a") = "State in Box 15a is missing."
                End If
            End If

            ' A valid Box 14a amount requires the state, the payer number and Box 16a. Example:
            ' 14a "100" with 16a blank adds the f14a message.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld1) Then
                If String.IsNullOrWhiteSpace(formVm.State1) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo1) OrElse
                        String.IsNullOrEmpty(formVm.StateDistribution1) Then
                    RetErrors.Add("Valid not full state income|f14a", "Box 15a and Box 16a must be completed if there is an amount entered in Box 14a.")
                End If
            ElseIf String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                ' With Box 14a blank and the state or number missing, any non-empty Box 16a is
                ' enough on corrected forms, while original forms also require 16a to pass
                ' IsValidIrsAmount.
                If formVm.IsCorrected Then
                    If Not String.IsNullOrEmpty(formVm.StateDistribution1) Then
                        RetErrors("Valid not full state information|f15aNum") = "State and Payer's state no. in Box 15a are required when there is a value in Box 16a 'State distribution'."
                    End If
                Else
                    If Not String.IsNullOrEmpty(formVm.StateDistribution1) AndAlso IsValidIrsAmount(formVm.StateDistribution1) Then
                        RetErrors("Valid not full state information|f15aNum") = "State and Payer's state no. in Box 15a are required when there is a value greater than zero in Box 16a 'State distribution'."
                    End If
                End If
            End If
        Else
            ' For direct-to-state filing all four values (Box 14a, state, payer number, Box 16a)
            ' are required together. Example: IsStateFiling1 set with Box 14a blank adds the f15a
            ' filing message.
            If (String.IsNullOrWhiteSpace(formVm.StateDistribution1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateIdNo1) OrElse
                String.IsNullOrWhiteSpace(formVm.State1)) Then
                RetErrors("Valid not full state 1 Filing|f15a") = "State tax withheld, State, Payer's state no., and State distribution cannot be blank for Direct-to-State filing."
            End If
        End If

        ' The payer state number checks for the second state row follow the same pattern as the
        ' first, jumping to Here3 on the first rejection and to Here4 otherwise; Iowa, South
        ' Carolina and Virginia again also receive the payer's TaxId.
        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidArkansasID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidColoradoID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WASHINGTONDC) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidWashingtonDcID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DELAWARE) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidDelawareID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidGeorgiaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidIowaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ILLINOIS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidIllinoisID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidKansasID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidLouisianaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMassachusettsID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMichiganID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If
        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMinnesotaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSOURI) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMissouriID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSISSIPPI) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMississippiID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidMontanaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHCAROLINA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidNorthCarolinaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHDAKOTA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidNorthDakotaID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidOregonID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODEISLAND) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidRhodeIslandID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTHCAROLINA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidUtahID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidVirginiaID(formVm.StateIdNo2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidVermontID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If

        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidWisconsinID(formVm.StateIdNo2) Then
                    GoTo Here3
                End If
            End If
        End If
        ' Reached only when State2 matched no listed state or its number passed, so the Box 15b
        ' format message is skipped.
        GoTo Here4

Here3:
        ' A single Box 15b message is written whichever state validator rejected the number.
        RetErrors("Valid incorrect state information|f15b") = "Please enter a valid Payer’s State No. in Box 15b."

Here4:
        ' Kentucky for Box 15b uses the same key as Here3, so its message would replace the
        ' generic one. State2 matches only one description, though, so they cannot both apply.
        If formVm.State2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) Then
            If Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                If Not ValidationStateID.ValidKentuckyID(formVm.StateIdNo2) Then
                    RetErrors("Valid incorrect state information|f15b") = "Please enter a valid Payer's State No. in Box 15b. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
                End If
            End If
        End If

        ' The completeness rules for Boxes 14b, 15b and 16b mirror those for the first state row,
        ' with the Box 15b and 16b keys.
        If Not formVm.IsStateFiling2 Then         '   Not Direct- to-state filng

            'check if boxes are empty
            If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso String.IsNullOrEmpty(formVm.StateDistribution2) AndAlso
               String.IsNullOrWhiteSpace(formVm.StateDistribution2) AndAlso String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then

                ' When Boxes 14b and 16b are both blank, a state without a payer number or a
                ' number without a state is flagged.
                If Not (String.IsNullOrWhiteSpace(formVm.State2)) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors("Valid not full state information|f15b") = "Payer's State No. in Box 15b is missing."
                ElseIf (String.IsNullOrWhiteSpace(formVm.State2)) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors("Valid not full state information|f15b") = "State in Box 15b is missing."
                End If
            End If

            ' A valid Box 14b amount requires the second state, its payer number and Box 16b.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld2) Then
                If (String.IsNullOrWhiteSpace(formVm.State2) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo2) OrElse
                    String.IsNullOrEmpty(formVm.StateDistribution2)) Then
                    RetErrors.Add("Valid not full state income|f14b", "Box 15b and Box 16b must be completed if there is an amount entered in Box 14b.")
                End If
            ElseIf String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
                ' As for the first row, corrected forms flag any non-empty Box 16b, and original
                ' forms only one that passes IsValidIrsAmount.
                If formVm.IsCorrected Then
                    If Not String.IsNullOrEmpty(formVm.StateDistribution2) Then
                        RetErrors("Valid not full state information|f15bNum") = "State and Payer's state no. in Box 15b are required when there is a value in Box 16b 'State distribution'."
                    End If
                Else
                    If Not String.IsNullOrEmpty(formVm.StateDistribution2) AndAlso IsValidIrsAmount(formVm.StateDistribution2) Then
                        RetErrors("Valid not full state information|f15bNum") = "State and Payer's state no. in Box 15b are required when there is a value greater than zero in Box 16b 'State distribution'."
                    End If
                End If
            End If

        Else            'Direct to state

            ' For direct-to-state filing on the second row all four values must be present.
            If (String.IsNullOrWhiteSpace(formVm.StateDistribution2) OrElse
                 String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) OrElse
                 String.IsNullOrWhiteSpace(formVm.StateIdNo2) OrElse
                 String.IsNullOrWhiteSpace(formVm.State2)) Then
                RetErrors("Valid not full state 2 Filing|f15b") = "State tax withheld, State, Payer's state no., and State distribution cannot be blank for Direct-to-State filing."
            End If

        End If 'end Direct to State validation

        ' Local row a: when Box 17a is blank, a valid Box 19a with no Box 18a name is flagged.
        ' When 17a holds a valid amount, both 18a and 19a are required. A non-blank 17a that fails
        ' IsValidIrsAmount matches neither branch. Example: 17a "" with 19a "40" and 18a "" adds
        ' the f18a message.
        If String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld1) Then
            If Not String.IsNullOrWhiteSpace(formVm.LocalDistribution1) AndAlso IsValidIrsAmount(formVm.LocalDistribution1) AndAlso String.IsNullOrWhiteSpace(formVm.Local1) AndAlso String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld1) Then
                RetErrors.Add("Valid not full local information|f18a", "Box 18a must be completed if there is an amount entered in Box 19a.")
            End If
        ElseIf Not String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld1) AndAlso IsValidIrsAmount(formVm.LocalTaxWithheld1) Then
            If String.IsNullOrWhiteSpace(formVm.Local1) OrElse String.IsNullOrWhiteSpace(formVm.LocalDistribution1) Then
                RetErrors.Add("Valid not full local information|f17a", "Box 18a and Box 19a must be completed if there is an amount entered in Box 17a.")
            End If
        End If

        ' Local row b applies the same rules to Boxes 17b, 18b and 19b under their own keys.
        If String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld2) Then
            If Not String.IsNullOrWhiteSpace(formVm.LocalDistribution2) AndAlso IsValidIrsAmount(formVm.LocalDistribution2) AndAlso String.IsNullOrWhiteSpace(formVm.Local2) AndAlso String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld2) Then
                RetErrors.Add("Valid not full local information|f18b", "Box 18b must be completed if there is an amount entered in Box 19b.")
            End If
        ElseIf Not String.IsNullOrWhiteSpace(formVm.LocalTaxWithheld2) AndAlso IsValidIrsAmount(formVm.LocalTaxWithheld2) Then
            If String.IsNullOrWhiteSpace(formVm.Local2) OrElse String.IsNullOrWhiteSpace(formVm.LocalDistribution2) Then
                RetErrors.Add("Valid not full local information|f17b", "Box 18b and Box 19b must be completed if there is an amount entered in Box 17b.")
            End If
        End If

    End Sub

    Private Sub OriginalValidations(ByRef formVm As IrsForm1099Rvm)

    End Sub

    Private Sub CorrectedValidations(ByRef formVm As IrsForm1099Rvm)
        If (IsValidIrsAmount(formVm.AmtTaxable, "") AndAlso Val(formVm.AmtTaxable) > 0) Or
           (IsValidIrsAmount(formVm.AmtCapitalGain, "") AndAlso Val(formVm.AmtCapitalGain) > 0) Or
           (IsValidIrsAmount(formVm.AmtFederalTax, "") AndAlso Val(formVm.AmtFederalTax) > 0) Or
           (IsValidIrsAmount(formVm.AmtInsurance, "") AndAlso Val(formVm.AmtInsurance) > 0) Or
           (IsValidIrsAmount(formVm.AmtSecurities, "") AndAlso Val(formVm.AmtSecurities) > 0) Or
           (IsValidIrsAmount(formVm.AmtEarningsExcess, "") AndAlso Val(formVm.AmtEarningsExcess) > 0) Or
           (IsValidIrsAmount(formVm.AmtOther, "") AndAlso Val(formVm.AmtOther) > 0) Or
           (IsValidIrsAmount(formVm.AmtTotalContribution, "") AndAlso Val(formVm.AmtTotalContribution) > 0) Or
           (IsValidIrsAmount(formVm.AmtToIrr, "") AndAlso Val(formVm.AmtToIrr) > 0) Or
           (IsValidIrsAmount(formVm.StateTaxWithheld1, "") AndAlso Val(formVm.StateTaxWithheld1) > 0) Or
           (IsValidIrsAmount(formVm.StateTaxWithheld2, "") AndAlso Val(formVm.StateTaxWithheld2) > 0) Or
           (IsValidIrsAmount(formVm.StateDistribution1, "") AndAlso Val(formVm.StateDistribution1) > 0) Or
           (IsValidIrsAmount(formVm.StateDistribution2, "") AndAlso Val(formVm.StateDistribution2) > 0) Or
           (IsValidIrsAmount(formVm.LocalTaxWithheld1, "") AndAlso Val(formVm.LocalTaxWithheld1) > 0) Or
           (IsValidIrsAmount(formVm.LocalTaxWithheld2, "") AndAlso Val(formVm.LocalTaxWithheld2) > 0) Or
           (IsValidIrsAmount(formVm.LocalDistribution1, "") AndAlso Val(formVm.LocalDistribution1) > 0) Or
           (IsValidIrsAmount(formVm.LocalDistribution2, "") AndAlso Val(formVm.LocalDistribution2) > 0) Then
        End If

    End Sub


    ''' <summary>
    ''' Import path: validates the recipient and the form but not the payer, and otherwise runs the
    ''' same form checks as Valid, adding to the same RetErrors dictionary.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099Rvm) As Generic.Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors

    End Function

End Class
