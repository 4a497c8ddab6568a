' Validates a 1099-NEC form view model and records each problem as a message in the RetErrors
' dictionary. Each key is a label and a field code joined by a pipe. Valid checks the payer, then
' the recipient, then the form, while ValidImport leaves out the payer check. ValidForm first
' writes back every amount and tipped-occupation field with the value its checker returns, so all
' later checks read those returned values. SharedValidations then applies the rules common to both
' kinds of form: box-total limits, tipped-occupation codes, state lookups in a SQLite table and
' per-state payer number formats. After that, CorrectedValidations or OriginalValidations runs,
' depending on IsCorrected.
Option Strict On
Option Explicit On

Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Messages set with RetErrors(key) = replace any earlier message under that key. RetErrors.Add
''' raises an ArgumentException if the key is already present, so the two styles are not
''' interchangeable when keys repeat.
''' </summary>
Public Class Validator1099Nec
	Inherits ValidatorBase
	''' <summary>
	''' Payer, recipient and form checks run in that order and all write to the same RetErrors
	''' dictionary, which is then returned. The payer comes from CurrRecipientVm.ParentFilerVm, so
	''' the recipient and its parent filer must be set before the call.
	''' </summary>
	Public Overloads Function Valid(ByRef formVm As IrsForm1099NecVm) As Generic.Dictionary(Of String, String)
		ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
		ValidRecipient(formVm.CurrRecipientVm, Nothing)
		Me.ValidForm(formVm)
		Return RetErrors
	End Function

	''' <summary>
	''' Perform form specific validation
	''' </summary>
	''' <param name="formVm">An IrsForm1099NecVm instance (Required).</param>
	Public Sub ValidForm(ByRef formVm As IrsForm1099NecVm)
           ' Each amount is passed with its field code and replaced by the value CheckAmtField
           ' returns, so SharedValidations works on the returned text rather than the raw entry.
           ' Most boxes pass IsCorrected as the third argument, but Boxes 5a and 5b pass True.
           formVm.NonEmployeeCompensation = CheckAmtField(formVm.NonEmployeeCompensation, "f1a", formVm.IsCorrected, "")
		formVm.CashTips = CheckAmtField(formVm.CashTips, "f1b", formVm.IsCorrected, "")
		formVm.Overtime = CheckAmtField(formVm.Overtime, "f1d", formVm.IsCorrected, "")
		formVm.PmtExcessGoldenParachute = CheckAmtField(formVm.PmtExcessGoldenParachute, "f3", formVm.IsCorrected, "")
		formVm.FederalTaxWithheld = CheckAmtField(formVm.FederalTaxWithheld, "f4", formVm.IsCorrected, "")
		' The two tipped-occupation codes are likewise replaced by what CheckTTOC returns before
		' ValidTippedCode examines them in SharedValidations.
		formVm.TTOC1 = CheckTTOC(formVm.TTOC1, "f1c_1")
		formVm.TTOC2 = CheckTTOC(formVm.TTOC2, "f1c_2")

           ' State fields
           formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f5a", True, "")
           formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f5b", True, "")
           formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f7a", formVm.IsCorrected, "")
		formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f7b", formVm.IsCorrected, "")

		' SharedValidations must run after the write-backs above. Its messages and those from the
		' branch below all land in the same RetErrors dictionary.
		SharedValidations(formVm)

		' Only one of the two branch methods runs per call, which keeps the Add of the shared
		' "Valid without an amount entered|f1a" key from colliding.
		If formVm.IsCorrected Then
			CorrectedValidations(formVm)
		Else
			OriginalValidations(formVm)
		End If
	End Sub

       ''' <summary>
       ''' Applies the checks common to original and corrected forms, in this order: account number,
       ''' federal withholding limit, tipped-occupation codes and cash tips, the Box 1b plus 1d
       ''' ceiling, state lookup and direct-filing eligibility, then Box 6a/5a/7a and Box 6b/5b/7b
       ''' completeness and payer number formats. A failed check records a message and the method
       ''' goes on, except at the Exit Sub lines in the Box 6b section.
       ''' </summary>
       Private Sub SharedValidations(ByRef formVm As IrsForm1099NecVm)
           ' Stays at the Decimal default of 0 unless both Box 1a and Box 3 pass IsValidIrsAmount.
           ' A 0 here skips the withholding limit check below.
           Dim combinedAmount As Decimal

           If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
               ' IsAcctNumberValid returns the literal text "Valid" on success and an error
               ' message otherwise. It also receives the payer's TaxId and the recipient's
               ' formatted TaxId.
               Dim acctNumMsg As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-NEC")

               If Not acctNumMsg = "Valid" Then
                   ' The indexer is used here, so a repeated account-number key is overwritten
                   ' instead of raising an exception.
                   RetErrors("Valid accountNumber|raccountno") = acctNumMsg
               End If
           End If

           ' Val reads the leading number of each trimmed string as a Double, and the sum is then
           ' converted to Decimal. For example, Box 1a "1200.50" and Box 3 "300" give 1500.5.
           If IsValidIrsAmount(formVm.NonEmployeeCompensation, "") AndAlso IsValidIrsAmount(formVm.PmtExcessGoldenParachute, "") Then
               combinedAmount = CDec(Val(formVm.NonEmployeeCompensation.Trim()) + Val(formVm.PmtExcessGoldenParachute.Trim()))
           End If
           ' Or does not short-circuit, so IsValidIrsAmount is called with its field code for
           ' every listed box even after one fails. The If body is empty, so only the effects of
           ' those calls themselves matter.
           If Not IsValidIrsAmount(formVm.NonEmployeeCompensation, "f1a") Or Not IsValidIrsAmount(formVm.CashTips, "f1b") Or
               Not IsValidIrsAmount(formVm.Overtime, "f1d") Or Not IsValidIrsAmount(formVm.PmtExcessGoldenParachute, "f3") Or
               Not IsValidIrsAmount(formVm.FederalTaxWithheld, "f4") Or Not IsValidIrsAmount(formVm.StateTaxWithheld1, "f5a") Or
               Not IsValidIrsAmount(formVm.StateTaxWithheld2, "f5b") Or
               Not IsValidIrsAmount(formVm.StateIncome1, "f7a") Or Not IsValidIrsAmount(formVm.StateIncome2, "f7b") Then
           End If
           ' The withholding limit applies only when Box 4 is a valid amount above zero and
           ' combinedAmount is above zero.
           If IsValidIrsAmount(formVm.FederalTaxWithheld, "") Then
               If Val(formVm.FederalTaxWithheld.Trim()) > 0 Then
                   If combinedAmount > 0 Then
                       ' The limit is combinedAmount times FedTaxWithholdNEC, rounded to cents,
                       ' then times 0.35. Because 0.35 is a Double literal, the product and the
                       ' comparison are done as Double. If the rounded product were 1000.00, the
                       ' limit would be 350, so Box 4 of 350.01 adds the error and 350.00 does
                       ' not.
                       If (Math.Round(combinedAmount * FedTaxWithholdNEC, 2) * 0.35) < Convert.ToDecimal(Val(formVm.FederalTaxWithheld.Trim())) Then
                           RetErrors.Add("Validation Box4|f4", FedTaxWithheldLimit)
                       End If
                   End If
               End If
           End If

           ' A blank code is allowed. Only a non-empty code that ValidTippedCode rejects is
           ' reported, and each code is reported under its own field key.
           If Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso Not ValidTippedCode(formVm.TTOC1) Then
               RetErrors.Add("Invalid TTOC1|f1c_1", "Box 1c Treasury Tipped Occupation Code 1 (TTOC) has an invalid code.")
           End If
           If Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso Not ValidTippedCode(formVm.TTOC2) Then
               RetErrors.Add("Invalid TTOC2|f1c_2", "Box 1c Treasury Tipped Occupation Code 2 (TTOC) has an invalid code.")
           End If
           ' Duplicates are reported only when both codes are valid, so an invalid pair gets the
           ' invalid-code messages instead of this one.
           If Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso
              ValidTippedCode(formVm.TTOC1) AndAlso ValidTippedCode(formVm.TTOC2) AndAlso
              formVm.TTOC1 = formVm.TTOC2 Then
               RetErrors.Add("Duplicate TTOC|f1c_1", "Box 1c Treasury Tipped Occupation Code (TTOC) both have identical code.")
           End If

           ' Cash tips above zero need at least one code. A non-empty but invalid code counts as
           ' present here, because the checks above already report it.
           If IsValidIrsAmount(formVm.CashTips, "") Then
               If Val(formVm.CashTips.Trim()) > 0 Then
                   If String.IsNullOrEmpty(formVm.TTOC1) AndAlso String.IsNullOrEmpty(formVm.TTOC2) Then
                       RetErrors.Add("Blank TTOC|f1c_1", "Box 1c Treasury Tipped Occupation Code (TTOC) is required when Box 1b Cash tips is greater than zero.")
                   End If
               End If
           End If
           ' AndAlso binds tighter than OrElse, so this reads as (code 1 present and valid) OrElse
           ' (code 2 present and valid). Any one valid code makes Box 1b required, and
           ' IsNullOrZero decides whether Box 1b counts as missing.
           If Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso ValidTippedCode(formVm.TTOC1) OrElse
              Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso ValidTippedCode(formVm.TTOC2) Then
               If IsNullOrZero(formVm.CashTips) Then
                   RetErrors.Add("Missing CashTips|f1b", "Box 1b Cash tips must be greater than zero when Box 1c Treasury Tipped Occupation Code (TTOC) has a value.")
               End If
           End If

           ' Val is applied here without Trim, but it skips blanks itself. Example: 1a 500, 1b
           ' 300, 1d 250 gives 550 > 500 and adds the error. With 1d 200 the sum is 500, which
           ' passes because the test is strictly greater.
           If IsValidIrsAmount(formVm.NonEmployeeCompensation, "") AndAlso IsValidIrsAmount(formVm.CashTips, "") AndAlso IsValidIrsAmount(formVm.Overtime, "") AndAlso Val(formVm.CashTips) + Val(formVm.Overtime) > Val(formVm.NonEmployeeCompensation) Then
               RetErrors.Add("OverIncome CashTips|f1d", "Sum total of Boxes 1b and 1d cannot be greater than value in Box 1a.")
           End If

           ' Each state code is upper-cased and looked up through the @StateCode parameter of the
           ' GetUSstateRecordByCode query. A blank code still runs the query, but its empty result
           ' is ignored below because the invalid-state message also needs a non-empty code.
           Dim params(1) As System.Data.SQLite.SQLiteParameter
           params(0) = New System.Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode1.ToUpper())
           Dim dsState = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params)

           Dim params1(1) As System.Data.SQLite.SQLiteParameter
           params1(0) = New System.Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode2.ToUpper())
           Dim dsState1 = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params1)

           If dsState.Tables(0) IsNot Nothing Or dsState1.Tables(0) IsNot Nothing Then
               ' No rows for a non-empty code means an unknown state. A known state with direct
               ' filing requested must also pass IsStateEligibleNEC, and that message names the
               ' state from the Name column of the first returned row.
               If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1) Then
                   RetErrors.Add("Valid State|f16a", $"State '{formVm.StateCode1}' is invalid.")
               ElseIf dsState.Tables(0).Rows.Count > 0 And formVm.IsStateFiling1 And Not IsStateEligibleNEC(formVm.StateCode1) Then
                   RetErrors.Add("Valid StateDirect|f6a_bit", $"Direct State Filing is not supported for the State of {dsState.Tables(0).Rows(0)("Name").ToString()} ({UCase(formVm.StateCode1)}).")
               End If
               ' The second state gets the same two checks, reported under the f16b and f6b_bit
               ' keys.
               If dsState1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2) Then
                   RetErrors.Add("Valid State|f16b", $"State '{formVm.StateCode2}' is invalid.")
               ElseIf dsState1.Tables(0).Rows.Count > 0 And formVm.IsStateFiling2 And Not IsStateEligibleNEC(formVm.StateCode2) Then
                   RetErrors.Add("Valid StateDirect|f6b_bit", $"Direct State Filing is not supported for the State of {dsState1.Tables(0).Rows(0)("Name").ToString()} ({UCase(formVm.StateCode2)}).")
               End If
           End If

           ' Runs only when Box 7a and Box 5a are both blank, and reports a state code without a
           ' payer number or a payer number without a state code. When either amount is filled,
           ' the completeness rules further down apply instead. The indexer is used, so a later
           ' f6a message replaces this one.
           If String.IsNullOrWhiteSpace(formVm.StateIncome1) AndAlso String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateCode1) AndAlso String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   RetErrors("Valid not full state information|f6a") = "Payer's State No. in Box 6a is missing."
               ElseIf String.IsNullOrWhiteSpace(formVm.StateCode1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   RetErrors("Valid not full state information|f6a") = "State in Box 6a is missing."
               End If
           End If

           ' The code is compared upper-cased against the enum description, like the database
           ' lookup above. Each check is skipped when the state number is blank; blank numbers
           ' are left to the completeness checks in this method.
           If formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) Then
               ' Each branch passes the payer number to a format check in ValidationStateID and
               ' replaces the f6a message if it fails. The branches form one ElseIf chain, so at
               ' most one of them runs.
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidOregonID(formVm.StateId1) Then
                   RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidArkansasID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidColoradoID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WASHINGTONDC) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidWashingtonDcID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DELAWARE) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidDelawareID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidGeorgiaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   ' Iowa, South Carolina and Virginia checks also receive the payer's TaxId, so
                   ' their result can depend on it as well as on the state number.
                   If Not ValidationStateID.ValidIowaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ILLINOIS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidIllinoisID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidKansasID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidLouisianaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidMassachusettsID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   ' Michigan's check gets an empty string as its second argument instead of a tax
                   ' ID.
                   If Not ValidationStateID.ValidMichiganID(formVm.StateId1, "") Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidMinnesotaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSOURI) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidMissouriID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSISSIPPI) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidMississippiID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidMontanaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHCAROLINA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHDAKOTA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidNorthDakotaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OKLAHOMA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidOklahomaID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODEISLAND) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidRhodeIslandID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTHCAROLINA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidVirginiaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidVermontID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidWisconsinID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                   If Not ValidationStateID.ValidUtahID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a."
                   End If
               End If
           End If

           ' Kentucky is checked in a separate If after the chain, under the same f6a key, so a
           ' failure here replaces any message set above. Its text adds advice about padding
           ' six-digit numbers.
           If formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then ' Not required field
                   If Not ValidationStateID.ValidKentuckyID(formVm.StateId1) Then
                       RetErrors("Valid not full state information|f6a") = "Please enter a valid Payer's State No. in Box 6a. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
                   End If
               End If
           End If

           ' Must have State Tax Withheld that is greater than $0 if VA & Direct-to-State is selected
           If Not formVm.IsStateFiling1 Then ' if 1099 form refers 6a state or is Multi-State (one 1099 form referring 2 states)
               ' Without direct filing, a valid Box 5a requires the payer number, the state code
               ' and Box 7a. Box 7a is tested with IsNullOrEmpty, so an entry of only spaces
               ' counts as filled.
               If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld1, "") Then
                   If String.IsNullOrWhiteSpace(formVm.StateId1) OrElse String.IsNullOrWhiteSpace(formVm.StateCode1) OrElse String.IsNullOrEmpty(formVm.StateIncome1) Then
                       RetErrors("Valid not full state information|f6aNum") = "You must enter values in Boxes 6a and 7a if Box 5a is filled out."
                   End If
               Else
                   ' This inner check runs only when Box 5a is blank, so a Box 5a that is filled
                   ' but fails IsValidIrsAmount reaches this Else and skips it. When the state
                   ' code or payer number is missing, corrected forms flag any non-empty Box 7a,
                   ' while original forms flag only a Box 7a that passes IsValidIrsAmount.
                   If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
                       If String.IsNullOrWhiteSpace(formVm.StateId1) OrElse String.IsNullOrWhiteSpace(formVm.StateCode1) Then
                           If formVm.IsCorrected Then
                               ' StateId1 + StateCode1 + StateTaxWithheld1 + StateIncome1 - When any data is entered, all four fields in this line must be entered
                               If Not String.IsNullOrEmpty(formVm.StateIncome1) Then
                                   RetErrors("Valid not full state information|f6aNum") = "State and Payer's state no. in Box 6a are required when there is a value in Box 7a 'State income'."
                               End If
                           Else
                               ' StateId1 + StateCode1 + StateTaxWithheld1 + StateIncome1 - When any data is entered, all four fields in this line must be entered
                               If Not String.IsNullOrEmpty(formVm.StateIncome1) AndAlso IsValidIrsAmount(formVm.StateIncome1, "") Then
                                   RetErrors("Valid not full state information|f6aNum") = "State and Payer's state no. in Box 6a are required when there is a value greater than zero in Box 7a 'State income'."

                               End If
                           End If
                       End If
                   End If
               End If
           Else ' Must have data if Direct State Filling for State Filing #1 is populated
               ' Direct filing for the first state requires Box 7a, Box 5a, the payer number and
               ' the state code all to be non-blank. This key differs from the f6a completeness
               ' keys above, so both kinds of message can appear together.
               If String.IsNullOrWhiteSpace(formVm.StateIncome1) OrElse String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) OrElse String.IsNullOrWhiteSpace(formVm.StateId1) OrElse String.IsNullOrWhiteSpace(formVm.StateCode1) Then
                   RetErrors("Valid not full state 1 Filing|f6a") = "State tax withheld, State, Payer's state no., and State income cannot be blank for Direct-to-State filing."
               End If


               ' Virginia direct filing also needs Box 5a above zero, and Val reads blank text,
               ' or text with no leading number, as 0. This message uses the f6aNum key, so it
               ' can appear alongside the blank-field message above. The code is compared
               ' upper-cased here, like the enum-description checks.
               If formVm.StateCode1.ToUpper().Equals("VA") Then
                   If Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                       ' Val returns 0 for text such as "0.00" or "abc", so either one adds the
                       ' error, while "12.5" passes.
                       If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) OrElse Val(formVm.StateTaxWithheld1) = 0 Then
                           RetErrors("Valid not full state 1 Filing|f6aNum") = $"Box 5a must be greater than $0 when Direct State Filing is selected for the state of {EnumUtil.GetEnumDescription(UsaStateEnum.VIRGINIA)}."
                       End If
                   End If
               End If
           End If

           ' The second state repeats the first state's blank-amount completeness rule under the
           ' f6b key.
           If String.IsNullOrWhiteSpace(formVm.StateIncome2) AndAlso String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateCode2) AndAlso String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Payer's State No. in Box 6b is missing."
               ElseIf String.IsNullOrWhiteSpace(formVm.StateCode2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "State in Box 6b is missing."
               End If
           End If
           ' Unlike Box 6a, Kentucky sits inside this ElseIf chain. Each failure replaces the f6b
           ' message, and only the first matching state runs.
           If formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OREGON) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidOregonID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ARKANSAS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidArkansasID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.COLORADO) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidColoradoID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WASHINGTONDC) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidWashingtonDcID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DELAWARE) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidDelawareID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GEORGIA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidGeorgiaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IOWA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   If Not ValidationStateID.ValidIowaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
                   End If
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ILLINOIS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidIllinoisID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KANSAS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidKansasID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KENTUCKY) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidKentuckyID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer's State No. in Box 6b. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LOUISIANA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidLouisianaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MASSACHUSETTS) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMassachusettsID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MICHIGAN) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   If Not ValidationStateID.ValidMichiganID(formVm.StateId2, "") Then
                       RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
                   End If
               End If

           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MINNESOTA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMinnesotaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSOURI) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMissouriID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MISSISSIPPI) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMississippiID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MONTANA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMontanaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHCAROLINA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NORTHDAKOTA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidNorthDakotaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OKLAHOMA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidOklahomaID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RHODEISLAND) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidRhodeIslandID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SOUTHCAROLINA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   If Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
                   End If
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VIRGINIA) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                   If Not ValidationStateID.ValidVirginiaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                       RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
                   End If
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VERMONT) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidVermontID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WISCONSIN) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidWisconsinID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UTAH) Then
               If Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidUtahID(formVm.StateId2) Then
                   RetErrors("Valid not full state information|f6b") = "Please enter a valid Payer’s State No. in Box 6b."
               End If
           End If
           ' Box 5b and Box 7b follow the same non-direct rules as Box 5a and Box 7a.
           If Not formVm.IsStateFiling2 Then ' if 1099 form refers 6b state or is Multi-State (one 1099 form referring 2 states)
               If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld2, "") Then
                   If String.IsNullOrWhiteSpace(formVm.StateId2) OrElse String.IsNullOrWhiteSpace(formVm.StateCode2) OrElse String.IsNullOrEmpty(formVm.StateIncome2) Then
                       RetErrors("Valid not full state information|f6bNum") = "You must enter values in Boxes 6b And 7b if Box 5b is filled out."
                       ' After the message is recorded, Exit Sub ends SharedValidations at once.
                       ' ValidForm then goes on with the corrected or original checks.
                       Exit Sub
                   End If
               Else
                   If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
                       If String.IsNullOrWhiteSpace(formVm.StateId2) OrElse String.IsNullOrWhiteSpace(formVm.StateCode2) Then
                           If formVm.IsCorrected Then
                               If Not String.IsNullOrEmpty(formVm.StateIncome2) Then
                                   RetErrors("Valid not full state information|f6bNum") = "State and Payer's state no. in Box 6b are required when there is a value in Box 7b 'State income'."
                                   Exit Sub
                               End If
                           Else
                               If Not String.IsNullOrEmpty(formVm.StateIncome2) AndAlso IsValidIrsAmount(formVm.StateIncome2, "") Then
                                   RetErrors("Valid not full state information|f6bNum") = "State and Payer's state no. in Box 6b are required when there is a value greater than zero in Box 7b 'State income'."
                                   Exit Sub
                               End If
                           End If
                       End If
                   End If
               End If
           Else
               ' Direct filing for the second state needs all four fields non-blank, under its own
               ' key, just as for the first state.
               If String.IsNullOrWhiteSpace(formVm.StateIncome2) OrElse String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) OrElse String.IsNullOrWhiteSpace(formVm.StateId2) OrElse String.IsNullOrWhiteSpace(formVm.StateCode2) Then
                   RetErrors("Valid not full state 2 Filing|f6b") = "State tax withheld, State, Payer's state no., and State income cannot be blank for Direct-to-State filing."
               End If


               ' Virginia is matched here by the literal "VA", while the format checks above
               ' compare against the enum description.
               If formVm.StateCode2.ToUpper().Equals("VA") Then
                   If Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                       ' As with Box 5a, Val reading 0 from "0" or from non-numeric text triggers
                       ' the message.
                       If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) OrElse Val(formVm.StateTaxWithheld2) = 0 Then
                           RetErrors("Valid not full state 2 Filing|f6bNum") = $"Box 5b must be greater than $0 when Direct State Filing is selected for the state of {EnumUtil.GetEnumDescription(UsaStateEnum.VIRGINIA)}."
                       End If
                   End If
               End If

           End If


       End Sub
	''' <summary>
	''' Original forms need a nonzero Box 1a or Box 3 unless HasPayerMadeDirectSalesGt5000, the Box
	''' 2 check the message refers to, is set. IsNullOrZero decides which amounts count as missing.
	''' </summary>
	Private Sub OriginalValidations(ByRef formVm As IrsForm1099NecVm)
		If IsNullOrZero(formVm.NonEmployeeCompensation) AndAlso IsNullOrZero(formVm.PmtExcessGoldenParachute) AndAlso Not formVm.HasPayerMadeDirectSalesGt5000 Then
			RetErrors.Add("Valid without an amount entered|f1a", "You must enter an amount greater than zero in Box 1a or Box 3, or check Box 2.")
		End If
	End Sub

	''' <summary>
	''' Corrected forms only need Box 1a or Box 3 to be non-blank, so "0" satisfies the rule. A
	''' checked Box 2 does not remove the requirement here; it only changes the wording of the
	''' message.
	''' </summary>
	Private Sub CorrectedValidations(ByRef formVm As IrsForm1099NecVm)
		If String.IsNullOrWhiteSpace(formVm.NonEmployeeCompensation) AndAlso String.IsNullOrWhiteSpace(formVm.PmtExcessGoldenParachute) Then
			If Not formVm.HasPayerMadeDirectSalesGt5000 Then
				RetErrors.Add("Valid without an amount entered|f1a", "You must enter an amount in Box 1a or Box 3, when Box 2 is unchecked. Zero is accepted.")
			Else
				RetErrors.Add("Valid without an amount entered|f1a", "You must enter an amount in Box 1a or Box 3, when Box 2 is checked. Zero is accepted.")
			End If
		End If
	End Sub

	''' <summary>
       ''' Perform form specific validation
       ''' </summary>
       ''' <param name="formVm">An IrsForm1099NecVm instance (Required).</param>
       Public Overloads Function ValidImport(ByRef formVm As IrsForm1099NecVm) As Generic.Dictionary(Of String, String)
           ' Imported forms get the recipient and form checks but no ValidPayer call. The messages
           ' collect in and are returned from the same RetErrors dictionary that Valid uses.
           ValidRecipient(formVm.CurrRecipientVm, Nothing)

           Me.ValidForm(formVm)
           Return RetErrors
       End Function

   End Class
