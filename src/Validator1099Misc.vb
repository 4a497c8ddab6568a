' Checks a 1099-MISC form view model and collects problems in the inherited RetErrors dictionary.
' Each key is "description|field id" and each value is the message shown to the user. Valid runs
' the payer, recipient and form checks, while ValidImport runs the same checks without the payer;
' both return RetErrors. ValidForm first rewrites every amount box through CheckAmtField and both
' tip codes through CheckTTOC, so all later rules read the normalized values. It then runs
' SharedValidations, followed by either OriginalValidations or CorrectedValidations depending on
' IsCorrected. Entries added with Add throw if the key already exists, while indexer assignments
' replace an earlier message under the same key, so checks that share a key keep only the last
' message.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports Microsoft.VisualBasic.ApplicationServices


''' <summary>
''' Each check adds a message to RetErrors and carries on instead of stopping, so one call reports
''' every problem it finds, except where a Return statement below ends a sub early.
''' </summary>
Public Class Validator1099Misc
	Inherits ValidatorBase

	''' <summary>
	''' Runs the payer, recipient and form checks in that order. The payer is reached through
	''' CurrRecipientVm.ParentFilerVm, so the form must already hang off a recipient that has a
	''' parent filer.
	''' </summary>
	Public Function Valid(ByRef formVm As IrsForm1099MiscVm) As Dictionary(Of String, String)
		'Payer
		ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

		'Recipient
		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Form
		ValidForm(formVm)
		' Returns the shared dictionary, so messages from all three stages come back together; an
		' empty dictionary means no rule fired.
		Return RetErrors
	End Function

	''' <summary>
	''' Writes each cleaned amount back onto formVm before any rule runs, so the shared and
	''' branch-specific checks judge the same values the form keeps afterwards.
	''' </summary>
	Public Sub ValidForm(ByRef formVm As IrsForm1099MiscVm)
		' The field id string passed here is the same id that appears after the pipe in that box's
		' error keys. IsCorrected is forwarded to CheckAmtField for each income box.
		formVm.Rents = CheckAmtField(formVm.Rents, "f1", formVm.IsCorrected, "")
		formVm.Royalties = CheckAmtField(formVm.Royalties, "f2", formVm.IsCorrected, "")
		formVm.OtherIncome = CheckAmtField(formVm.OtherIncome, "f3", formVm.IsCorrected, "")
		formVm.FederalTaxWithheld = CheckAmtField(formVm.FederalTaxWithheld, "f4", formVm.IsCorrected, "")
		formVm.FishingBoatProceeds = CheckAmtField(formVm.FishingBoatProceeds, "f5", formVm.IsCorrected, "")
		formVm.PmtMedicalAndHealthCare = CheckAmtField(formVm.PmtMedicalAndHealthCare, "f6", formVm.IsCorrected, "")
		' The ids skip f7 because Box 7 is the checkbox HasPayerMadeDirectSalesGt5000, which
		' OriginalValidations reads instead of an amount.
		formVm.PmtSubstituteInLieuOfDivOrInt = CheckAmtField(formVm.PmtSubstituteInLieuOfDivOrInt, "f8", formVm.IsCorrected, "")
		formVm.CropInsuranceProceeds = CheckAmtField(formVm.CropInsuranceProceeds, "f9", formVm.IsCorrected, "")
		formVm.PmtGrossProceedsToAttorney = CheckAmtField(formVm.PmtGrossProceedsToAttorney, "f10", formVm.IsCorrected, "")
		formVm.FishPurchased = CheckAmtField(formVm.FishPurchased, "f11", formVm.IsCorrected, "")
		formVm.Section409ADeferrals = CheckAmtField(formVm.Section409ADeferrals, "f12", formVm.IsCorrected, "")
		' Box 13a cash tips and Box 14 overtime are normalized here; SharedValidations later ties
		' them to the tipped occupation codes and to Box 3.
		formVm.CashTips = CheckAmtField(formVm.CashTips, "f13a", formVm.IsCorrected, "")
		formVm.Overtime = CheckAmtField(formVm.Overtime, "f14", formVm.IsCorrected, "")
		formVm.Section409AIncome = CheckAmtField(formVm.Section409AIncome, "f15", formVm.IsCorrected, "")
		' The two state tax withheld boxes pass True instead of IsCorrected, so CheckAmtField
		' handles them the same way on original and corrected forms.
		formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", True, "")
		formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", True, "")
		formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f18a", formVm.IsCorrected, "")
		formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f18b", formVm.IsCorrected, "")
		' Tip codes go through CheckTTOC rather than CheckAmtField, and the returned text is what
		' ValidTippedCode examines in SharedValidations.
		formVm.TTOC1 = CheckTTOC(formVm.TTOC1, "f13b_1")
		formVm.TTOC2 = CheckTTOC(formVm.TTOC2, "f13b_2")
		' The shared rules run first, so their messages sit in RetErrors alongside those of the
		' branch chosen next; the branch depends only on IsCorrected.
		SharedValidations(formVm)
		If formVm.IsCorrected Then
			CorrectedValidations(formVm)
		Else
			OriginalValidations(formVm)
		End If
	End Sub

	''' <summary>
	''' Covers the account number, the tipped occupation codes, cash tips against other income, and
	''' both state rows (Boxes 16 to 18, a and b) for original and corrected forms alike. It reads
	''' the values ValidForm has just normalized.
	''' </summary>
	Private Sub SharedValidations(ByRef formVm As IrsForm1099MiscVm)
		' The message is added only when the FATCA box is checked and the account number is null
		' or empty.
		If formVm.IsFatcaFilingRequirement And String.IsNullOrEmpty(formVm.AccountNumber) Then
			RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required if FATCA Filing Requirement box is checked.")
		End If


		' Any non-empty account number is checked regardless of the FATCA box. The payer tax id
		' and the recipient's formatted tax id are passed in with the form name.
		If Not String.IsNullOrEmpty(formVm.AccountNumber) Then

			Dim AcctValidResult As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "1099-MISC")
			' Success is the literal result "Valid"; any other returned text is stored as the
			' message for the account number field.
			If AcctValidResult <> "Valid" Then
				' This uses the indexer, so it can share the FATCA key without throwing. The two
				' cannot both fire here, since the FATCA message needs an empty account number.
				RetErrors("Valid accountNumber|raccountno") = AcctValidResult
			End If

		End If

		If (Not (IsValidIrsAmount(formVm.Rents, "f1")) Or
				Not (IsValidIrsAmount(formVm.Royalties, "f2")) Or
				Not (IsValidIrsAmount(formVm.OtherIncome, "f3")) Or
				Not (IsValidIrsAmount(formVm.FishingBoatProceeds, "f5")) Or
				Not (IsValidIrsAmount(formVm.PmtMedicalAndHealthCare, "f6")) Or
				Not (IsValidIrsAmount(formVm.PmtSubstituteInLieuOfDivOrInt, "f8")) Or
				Not (IsValidIrsAmount(formVm.CropInsuranceProceeds, "f9")) Or
				Not (IsValidIrsAmount(formVm.PmtGrossProceedsToAttorney, "f10")) Or
				Not (IsValidIrsAmount(formVm.Section409ADeferrals, "f12")) Or
				Not (IsValidIrsAmount(formVm.Section409AIncome, "f15")) Or
				Not (IsValidIrsAmount(formVm.FederalTaxWithheld, "f4")) Or
				Not (IsValidIrsAmount(formVm.FishPurchased, "f11")) Or
				Not (IsValidIrsAmount(formVm.StateIncome1, "f18a")) Or
				Not (IsValidIrsAmount(formVm.StateIncome2, "f18b")) Or
				Not (IsValidIrsAmount(formVm.StateTaxWithheld1, "f16a")) Or
				Not (IsValidIrsAmount(formVm.StateTaxWithheld2, "f16b")) Or
				Not (IsValidIrsAmount(formVm.CashTips, "f13a")) Or
				Not (IsValidIrsAmount(formVm.Overtime, "f14"))) Then
		End If

		' An empty code is allowed. Each non-empty code is checked on its own, so two bad codes
		' give two messages under separate keys.
		If Not String.IsNullOrEmpty(formVm.TTOC1) Then
			If Not (ValidTippedCode(formVm.TTOC1)) Then
				RetErrors.Add("Invalid TTOC1|f13b_1", "Box 13b Treasury Tipped Occupation Code 1 (TTOC) has an invalid code.")
			End If
		End If

		If Not String.IsNullOrEmpty(formVm.TTOC2) Then
			If Not (ValidTippedCode(formVm.TTOC2)) Then
				RetErrors.Add("Invalid TTOC2|f13b_2", "Box 13b Treasury Tipped Occupation Code 2 (TTOC) has an invalid code.")
			End If
		End If

		' The duplicate check needs both codes present and both valid, so an invalid code yields
		' only its own message and never a duplicate message as well.
		If Not String.IsNullOrEmpty(formVm.TTOC1) Then
			If Not String.IsNullOrEmpty(formVm.TTOC2) Then
				If ValidTippedCode(formVm.TTOC1) AndAlso ValidTippedCode(formVm.TTOC2) Then
					If formVm.TTOC1 = formVm.TTOC2 Then
						' For example, TTOC1 and TTOC2 holding the same valid code add "Duplicate
						' TTOC" keyed to the first code's field.
						RetErrors.Add("Duplicate TTOC|f13b_1", "Box 13b Treasury Tipped Occupation Code (TTOC) both have identical code.")
					End If
				End If
			End If
		End If

		' For example, CashTips "25.00" passes IsValidIrsAmount and Val gives 25, so with both
		' codes empty the "Blank TTOC" message is added. "0.00" gives 0 and adds nothing.
		If IsValidIrsAmount(formVm.CashTips, "") Then
			If Val(formVm.CashTips.Trim()) > 0 Then
				If String.IsNullOrEmpty(formVm.TTOC1) AndAlso String.IsNullOrEmpty(formVm.TTOC2) Then
					RetErrors.Add("Blank TTOC|f13b_1", "Box 13b Treasury Tipped Occupation Code (TTOC) is required when Box 13a Cash tips is greater than zero.")
				End If
			End If
		End If


		'Payment suppression
		If String.IsNullOrEmpty(formVm.TTOC1) = False AndAlso ValidTippedCode(formVm.TTOC1) _
			OrElse String.IsNullOrEmpty(formVm.TTOC2) = False AndAlso ValidTippedCode(formVm.TTOC2) Then

			' This is the reverse rule. Once either code is present and valid, IsNullOrZero on
			' CashTips must be false. A code that fails ValidTippedCode does not by itself demand
			' tips.
			If IsNullOrZero(formVm.CashTips) Then
				RetErrors.Add("Missing CashTips|f13a", "Box 13a Cash tips must be greater than zero when Box 13b Treasury Tipped Occupation Code (TTOC) has a value.")
			End If
		End If


		' All three boxes must pass IsValidIrsAmount before they are compared, so an unparsable
		' box skips this rule.
		If IsValidIrsAmount(formVm.OtherIncome, "") Then
			If IsValidIrsAmount(formVm.CashTips, "") Then
				If IsValidIrsAmount(formVm.Overtime, "") Then
					' Example: Box 13a 300 plus Box 14 250 gives 550, which exceeds a Box 3 of 500
					' and adds an error keyed to f14. A sum exactly equal to Box 3 passes.
					If (((Val(formVm.CashTips) + Val(formVm.Overtime)) > Val(formVm.OtherIncome))) Then
						RetErrors.Add("OverIncome CashTips|f14", "Sum total of Boxes 13a and 14 cannot be greater than value in Box 3.")
					End If
				End If
			End If
		End If

		' Each state code is looked up by its upper-cased value. The returned rows decide whether
		' the code is known and supply the state's Name for the messages below.
		Dim stateCode1Ds As DataSet
		Dim StateCode1Params(1) As SQLite.SQLiteParameter
		StateCode1Params(0) = New SQLite.SQLiteParameter("@StateCode", formVm.StateCode1.ToUpper())
		' Both lookups use the same query text from QueryBuilder; only the @StateCode parameter
		' value differs between the two rows.
		stateCode1Ds = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, StateCode1Params)

		Dim stateCode2Ds As DataSet
		Dim StateCode2Params(1) As SQLite.SQLiteParameter
		StateCode2Params(0) = New SQLite.SQLiteParameter("@StateCode", formVm.StateCode2.ToUpper())
		stateCode2Ds = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, StateCode2Params)

		' The state checks run unless the first table of both result sets is Nothing.
		If Not (stateCode1Ds.Tables(0) Is Nothing And stateCode2Ds.Tables(0) Is Nothing) Then

			' Empty value is valid
			' Check State 1 for valid value.
			If stateCode1Ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1) Then
				RetErrors.Add("Invalid State|f17a", "State '" & formVm.StateCode1 & "' is invalid.")
			Else  ' Check State 1 for direct filing support.
				' Direct filing is rejected only for a state found in the lookup, with
				' IsStateFiling1 set, that IsStateEligibleMISC refuses. The message combines the
				' first row's Name column with the upper-cased code.
				If stateCode1Ds.Tables(0).Rows.Count > 0 And formVm.IsStateFiling1 = True And IsStateEligibleMISC(formVm.StateCode1) = False Then
					RetErrors.Add("Invalid StateDirect|f17a_bit", "Direct State Filing is not supported for the State of " & stateCode1Ds.Tables(0).Rows(0)("Name").ToString() & " (" & UCase(formVm.StateCode1) & ").")
				End If
			End If

			' Empty value is valid
			' Check State 2 for valid value.
			If stateCode2Ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2) Then
				RetErrors.Add("Invalid State|f17b", "State '" & formVm.StateCode2 & "' is invalid.")
			Else  ' Check State 2 for direct filing support.
				If stateCode2Ds.Tables(0).Rows.Count > 0 And formVm.IsStateFiling2 = True And IsStateEligibleMISC(formVm.StateCode2) = False Then
					RetErrors.Add("Invalid StateDirect|f17b_bit", "Direct State Filing is not supported for the State of " & stateCode2Ds.Tables(0).Rows(0)("Name").ToString() & " (" & UCase(formVm.StateCode2) & ").")
				End If
			End If

		End If

		' When row 1 has neither state income nor state tax, the state code and payer state number
		' must come as a pair. A code without a number, or a number without a code, each get a
		' message; both blank is accepted.
		If (String.IsNullOrWhiteSpace(formVm.StateIncome1) AndAlso String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) Then
			If (Not String.IsNullOrWhiteSpace(formVm.StateCode1)) AndAlso String.IsNullOrWhiteSpace(formVm.StateId1) Then
				RetErrors("Valid not full state information|f17a") = "Payer's State No. in Box 17a is missing."
			ElseIf (String.IsNullOrWhiteSpace(formVm.StateCode1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) Then
				RetErrors("Valid not full state information|f17a") = "State in Box 17a is missing."
			End If
		End If

		' Checks the payer state number format for each state that has a validator. The
		' upper-cased code is compared with the description of each DirectStateFilingList member,
		' and only the first matching branch runs. A failing number replaces any earlier message
		' under this f17a key, and a blank StateId1 skips every branch.
		If (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OR) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidOregonID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.AR) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidArkansasID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.CO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidColoradoID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidWashingtonDcID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DE) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidDelawareID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidGeorgiaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidIowaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IL) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidIllinoisID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidKansasID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KY) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidKentuckyID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer's State No. in Box 17a. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidLouisianaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMassachusettsID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMichiganID(formVm.StateId1, "") Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMinnesotaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMissouriID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMississippiID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidMontanaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ND) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidNorthDakotaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OK) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidOklahomaID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidRhodeIslandID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidUtahID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidVirginiaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidVermontID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."
		ElseIf (formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) AndAlso
			Not ValidationStateID.ValidWisconsinID(formVm.StateId1) Then
			RetErrors("Valid not full state information|f17a") = "Please enter a valid Payer’s State No. in Box 17a."

		End If
		' State code 1
		If formVm.IsStateFiling1 = False Then
			If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) AndAlso
				(IsValidIrsAmount(formVm.StateTaxWithheld1, "")) Then
				If (String.IsNullOrWhiteSpace(formVm.StateId1) OrElse
					  String.IsNullOrWhiteSpace(formVm.StateCode1) OrElse
					  String.IsNullOrEmpty(formVm.StateIncome1)) Then
					RetErrors("Valid not full state information|f17aNum") = "You must enter values in Boxes 17a and 18a if Box 16a is filled out."
				End If
			End If
			' When Box 16a is blank and the code or number is missing, a corrected form gets the
			' message for any text in Box 18a. An original form gets it only if Box 18a also
			' passes IsValidIrsAmount.
			If (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) AndAlso
			   (String.IsNullOrWhiteSpace(formVm.StateId1) OrElse
				   String.IsNullOrWhiteSpace(formVm.StateCode1)) Then
				If formVm.IsCorrected = True Then
					If String.IsNullOrEmpty(formVm.StateIncome1) = False Then
						RetErrors("Valid not full state information|f17aNum") = "State and Payer's state no. in Box 17a are required when there is a value in Box 18a 'State income'."
					End If
				Else
					If Not String.IsNullOrEmpty(formVm.StateIncome1) Then
						If IsValidIrsAmount(formVm.StateIncome1, "") Then
							RetErrors("Valid not full state information|f17aNum") = "State and Payer's state no. in Box 17a are required when there is a value greater than zero in Box 18a 'State income'."
						End If
					End If
				End If
			End If
		Else
			' With direct filing on, Box 16a, the state code, the payer state number and Box 18a
			' must all be non-blank. This uses a different key from the checks above, so both
			' kinds of message can appear together.
			If (String.IsNullOrWhiteSpace(formVm.StateIncome1) OrElse
					String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) OrElse
					String.IsNullOrWhiteSpace(formVm.StateId1) OrElse
					String.IsNullOrWhiteSpace(formVm.StateCode1)) Then
				RetErrors("Valid not full state 1 Filing|f17a") = "State tax withheld, State, Payer's state no., and State income cannot be blank for Direct-to-State filing."
			End If
				' For Virginia with a payer number present, Box 16a must also be above zero. For
				' example, "0.00" gives Val 0 and adds the message, while "12.50" gives 12.5 and
				' passes. The state name in the text comes from the UsaStateEnum.VA description.
				If (formVm.StateCode1.ToUpper().Equals("VA") AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) Then
					If (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) OrElse Val(formVm.StateTaxWithheld1) = 0) Then
						RetErrors("Valid not full state 1 Filing|f17aNum") = "Box 16a must be greater than $0 when Direct State Filing is selected for the state of " & EnumUtil.GetEnumDescription(UsaStateEnum.VA) & "."
					End If
				End If
		End If

		' Row 2 repeats the row 1 rules against Boxes 16b, 17b and 18b, using f17b keys.
		If (String.IsNullOrWhiteSpace(formVm.StateIncome2) AndAlso String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2)) Then
			If (Not String.IsNullOrWhiteSpace(formVm.StateCode2)) AndAlso String.IsNullOrWhiteSpace(formVm.StateId2) Then
				RetErrors("Valid not full state information|f17b") = "Payer's State No. in Box 17b is missing."
			ElseIf (String.IsNullOrWhiteSpace(formVm.StateCode2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) Then
				RetErrors("Valid not full state information|f17b") = "State in Box 17b is missing."
			End If
		End If

		' The same per-state number validators check StateId2; Iowa, South Carolina and Virginia
		' again receive the payer tax id.
		If (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OR) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidOregonID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.AR) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidArkansasID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.CO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidColoradoID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidWashingtonDcID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DE) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidDelawareID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.GA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidGeorgiaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidIowaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.IL) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidIllinoisID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidKansasID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.KY) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidKentuckyID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer's State No. in Box 17b. If your number has six digits, add three leading zeros to the beginning of the Payer's State No."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.LA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidLouisianaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMassachusettsID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMichiganID(formVm.StateId2, "") Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MN) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMinnesotaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MO) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMissouriID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MS) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMississippiID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.MT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidMontanaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.ND) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidNorthDakotaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.OK) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidOklahomaID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidRhodeIslandID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SC) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.UT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidUtahID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VA) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidVirginiaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.VT) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidVermontID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		ElseIf (formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.WI) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) AndAlso
			Not ValidationStateID.ValidWisconsinID(formVm.StateId2) Then
			RetErrors("Valid not full state information|f17b") = "Please enter a valid Payer’s State No. in Box 17b."
		End If
		' State code 2
		If formVm.IsStateFiling2 = False Then
			' Unlike row 1, Box 18b must also pass IsValidIrsAmount, not just be non-empty,
			' whenever Box 16b holds a valid amount.
			If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2)) AndAlso
				(IsValidIrsAmount(formVm.StateTaxWithheld2, "")) Then
				If (String.IsNullOrWhiteSpace(formVm.StateId2) OrElse
					  String.IsNullOrWhiteSpace(formVm.StateCode2) OrElse
					  String.IsNullOrEmpty(formVm.StateIncome2) OrElse
					  Not IsValidIrsAmount(formVm.StateIncome2, "")) Then
					RetErrors("Valid not full state information|f17bNum") = "You must enter values in Boxes 17b and 18b if Box 16b is filled out."
				End If
			End If

			If (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2)) AndAlso
					(String.IsNullOrWhiteSpace(formVm.StateId2) OrElse
						String.IsNullOrWhiteSpace(formVm.StateCode2)) Then
				' The Return statements in this branch end SharedValidations. Control goes back to
				' ValidForm, which still runs the original or corrected checks afterwards.
				If formVm.IsCorrected = True Then
					If String.IsNullOrEmpty(formVm.StateIncome2) = False Then
						RetErrors("Valid not full state information|f17bNum") = "State and Payer's state no. in Box 17b are required when there is a value in Box 18b 'State income'."
						Return
					End If
				Else
					If Not String.IsNullOrEmpty(formVm.StateIncome2) Then
						If IsValidIrsAmount(formVm.StateIncome2, "") Then
							RetErrors("Valid not full state information|f17bNum") = "State and Payer's state no. in Box 17b are required when there is a value greater than zero in Box 18b 'State income'."
							Return
						End If
					End If
				End If
			End If
		Else
			' Row 2 follows the same direct-filing completeness and Virginia Box 16b rules as row
			' 1, under "state 2" keys.
			If (String.IsNullOrWhiteSpace(formVm.StateIncome2) OrElse
					String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) OrElse
					String.IsNullOrWhiteSpace(formVm.StateId2) OrElse
					String.IsNullOrWhiteSpace(formVm.StateCode2)) Then
				RetErrors("Valid not full state 2 Filing|f17b") = "State tax withheld, State, Payer's state no., and State income cannot be blank for Direct-to-State filing."
			End If
				If (formVm.StateCode2.ToUpper().Equals("VA") AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) Then
					If (String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) OrElse Val(formVm.StateTaxWithheld2) = 0) Then
						RetErrors("Valid not full state 2 Filing|f17bNum") = "Box 16b must be greater than $0 when Direct State Filing is selected for the state of " & EnumUtil.GetEnumDescription(UsaStateEnum.VA) & "."
					End If
				End If
		End If
	End Sub

	''' <summary>
	''' Runs only when IsCorrected is false. It requires at least one income amount or Box 7, then
	''' bounds Box 4 federal tax withheld by the income total.
	''' </summary>
	Private Sub OriginalValidations(ByRef formVm As IrsForm1099MiscVm)
		' The message fires when Box 7 is unchecked and all eleven listed amount boxes are null,
		' empty or whitespace. Boxes 4, 13a, 14 and the state boxes do not count toward this test.
		If Not formVm.HasPayerMadeDirectSalesGt5000 And String.IsNullOrWhiteSpace(formVm.Rents) And
		   String.IsNullOrWhiteSpace(formVm.Royalties) And String.IsNullOrWhiteSpace(formVm.OtherIncome) And
		   String.IsNullOrWhiteSpace(formVm.FishingBoatProceeds) And String.IsNullOrWhiteSpace(formVm.PmtMedicalAndHealthCare) And
		   String.IsNullOrWhiteSpace(formVm.PmtSubstituteInLieuOfDivOrInt) And String.IsNullOrWhiteSpace(formVm.CropInsuranceProceeds) And
		   String.IsNullOrWhiteSpace(formVm.Section409ADeferrals) And String.IsNullOrWhiteSpace(formVm.Section409AIncome) _
		   And String.IsNullOrWhiteSpace(formVm.FishPurchased) And String.IsNullOrWhiteSpace(formVm.PmtGrossProceedsToAttorney) _
		Then
			RetErrors.Add("Valid Box 7 unchecked and without an amount entered|f1", "You must enter an amount greater than 0 in either Boxes 1, 2, 3, 5, 6, 8, 9, 10, 11, 12, or 15, Or check Box 7.")
		End If

		' TotalBox stays 0 unless all eight boxes below pass IsValidIrsAmount. The federal tax
		' check is nested inside that test, so it is skipped entirely when any one of them fails.
		Dim TotalBox As Decimal = 0

		If (IsValidIrsAmount(formVm.Rents, "")) Then
			If (IsValidIrsAmount(formVm.Royalties, "")) Then
				If (IsValidIrsAmount(formVm.OtherIncome, "")) Then
					If (IsValidIrsAmount(formVm.FishingBoatProceeds, "")) Then
						If (IsValidIrsAmount(formVm.PmtMedicalAndHealthCare, "")) Then
							If (IsValidIrsAmount(formVm.PmtSubstituteInLieuOfDivOrInt, "")) Then
								If (IsValidIrsAmount(formVm.CropInsuranceProceeds, "")) Then
									If (IsValidIrsAmount(formVm.PmtGrossProceedsToAttorney, "")) Then
										' Sums Boxes 1, 2, 3, 5, 6, 8, 9 and 10, the same list
										' named in the zero-total message below; Boxes 11, 12 and
										' 15 are left out of this total.
										TotalBox = CDec(Val(formVm.Rents.Trim()) + Val(formVm.Royalties.Trim()) + Val(formVm.OtherIncome.Trim()) + Val(formVm.FishingBoatProceeds.Trim()) + Val(formVm.PmtMedicalAndHealthCare.Trim()) + Val(formVm.PmtSubstituteInLieuOfDivOrInt.Trim()) + Val(formVm.CropInsuranceProceeds.Trim()) + Val(formVm.PmtGrossProceedsToAttorney.Trim()))

										If (IsValidIrsAmount(formVm.FederalTaxWithheld, "")) Then
											If (Val(formVm.FederalTaxWithheld.Trim()) > 0) Then
												If TotalBox > 0 Then
													' The allowed withholding is the total times
													' FedTaxWithholdMISC, rounded to cents, then times
													' 0.35. For example, if the rounded product is
													' 1000.00 the limit is 350, so a Box 4 of 400 adds
													' FedTaxWithheldLimit and 300 passes.
													If CDbl(Decimal.Round(TotalBox * FedTaxWithholdMISC, 2)) * 0.35 < CDec(Val(formVm.FederalTaxWithheld.Trim())) Then
														RetErrors.Add("Validation Fedtax|f4", FedTaxWithheldLimit)
														Return
													End If
												ElseIf TotalBox = 0 Then
													' A positive Box 4 with a zero total gets its own
													' message; a negative total matches neither branch
													' and adds nothing.
													RetErrors.Add("Validation Fedtax|f4", "You are required to enter at least one amount greater than 0 in Box 1, 2, 3, 5, 6, 8, 9, or 10 if Box 4 is filled out.")
												End If
											End If

										End If
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Runs only for corrected forms. Its total adds Box 11 fish purchased to the eight boxes used
	''' for originals, and it writes its Box 4 messages with the indexer, so a later one replaces an
	''' earlier one.
	''' </summary>
	Private Sub CorrectedValidations(ByRef formVm As IrsForm1099MiscVm)
		If ((IsValidIrsAmount(formVm.Rents, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.Rents.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.Royalties, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.Royalties.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.OtherIncome, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.OtherIncome.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.FishingBoatProceeds, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.FishingBoatProceeds.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.PmtMedicalAndHealthCare, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.PmtMedicalAndHealthCare.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.PmtSubstituteInLieuOfDivOrInt, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.PmtSubstituteInLieuOfDivOrInt.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.CropInsuranceProceeds, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.CropInsuranceProceeds.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.PmtGrossProceedsToAttorney, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.PmtGrossProceedsToAttorney.Trim()))) AndAlso
			(IsValidIrsAmount(formVm.FishPurchased, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.FishPurchased.Trim()))) _
			AndAlso (IsValidIrsAmount(formVm.Section409ADeferrals, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.Section409ADeferrals.Trim()))) _
			AndAlso (IsValidIrsAmount(formVm.Section409AIncome, "") AndAlso Not (ValidationList.IsValidAmtOrZero(formVm.Section409AIncome.Trim())))) Then
			' Added only when every one of the eleven boxes is accepted by IsValidIrsAmount and
			' also rejected by ValidationList.IsValidAmtOrZero. AndAlso stops at the first box
			' that breaks this, so later boxes are not evaluated.
			RetErrors.Add("Valid no amount entered|f1", "Boxes 1, 2, 3, 5, 6, 8, 9, 10, 11, 12 and 15 cannot all be blank. You must enter a value in at least one box. Zero is accepted.")

		End If

		' A valid, non-empty Box 4 with all nine income boxes null or empty gives an error, and
		' Return then skips the limit check below. Boxes 12 and 15 are not part of this list.
		If (String.IsNullOrEmpty(formVm.Rents)) AndAlso
			(String.IsNullOrEmpty(formVm.Royalties)) AndAlso
			(String.IsNullOrEmpty(formVm.OtherIncome)) AndAlso
			(String.IsNullOrEmpty(formVm.FishingBoatProceeds)) AndAlso
			(String.IsNullOrEmpty(formVm.PmtMedicalAndHealthCare)) AndAlso
			(String.IsNullOrEmpty(formVm.PmtSubstituteInLieuOfDivOrInt)) AndAlso
			(String.IsNullOrEmpty(formVm.CropInsuranceProceeds)) AndAlso
			(String.IsNullOrEmpty(formVm.PmtGrossProceedsToAttorney)) AndAlso
			(String.IsNullOrEmpty(formVm.FishPurchased)) AndAlso
			(Not String.IsNullOrEmpty(formVm.FederalTaxWithheld) AndAlso
				 IsValidIrsAmount(formVm.FederalTaxWithheld, "")) Then
			RetErrors("Validation Correction|f4") = "You are required to enter an amount in Box 1, 2, 3, 5, 6, 8, 9, 10, or 11 if Box 4 is filled out."
			Return
		End If

		' The total is computed only when at least one of the nine boxes holds text.
		Dim TotalBox As Decimal = 0
		If Not (String.IsNullOrEmpty(formVm.Rents) = True AndAlso
		   String.IsNullOrEmpty(formVm.Royalties) = True AndAlso
		   String.IsNullOrEmpty(formVm.OtherIncome) = True AndAlso
		   String.IsNullOrEmpty(formVm.FishingBoatProceeds) = True AndAlso
		   String.IsNullOrEmpty(formVm.PmtMedicalAndHealthCare) = True AndAlso
		   String.IsNullOrEmpty(formVm.PmtSubstituteInLieuOfDivOrInt) = True AndAlso
		   String.IsNullOrEmpty(formVm.CropInsuranceProceeds) = True AndAlso
		   String.IsNullOrEmpty(formVm.PmtGrossProceedsToAttorney) = True AndAlso
		   String.IsNullOrEmpty(formVm.FishPurchased) = True) Then
			' All nine boxes must pass IsValidIrsAmount for the sum. Otherwise TotalBox stays 0,
			' and then any positive Box 4 fails the limit below, because 0 times 0.35 is below it.
			If IsValidIrsAmount(formVm.Rents, "") = True AndAlso
				 IsValidIrsAmount(formVm.Royalties, "") = True AndAlso
				 IsValidIrsAmount(formVm.OtherIncome, "") = True AndAlso
				 IsValidIrsAmount(formVm.FishingBoatProceeds, "") = True AndAlso
				 IsValidIrsAmount(formVm.PmtMedicalAndHealthCare, "") = True AndAlso
				 IsValidIrsAmount(formVm.PmtSubstituteInLieuOfDivOrInt, "") = True AndAlso
				 IsValidIrsAmount(formVm.CropInsuranceProceeds, "") = True AndAlso
				 IsValidIrsAmount(formVm.PmtGrossProceedsToAttorney, "") = True AndAlso
				 IsValidIrsAmount(formVm.FishPurchased, "") Then

				TotalBox = CDec(Val(formVm.Rents.Trim()) + Val(formVm.Royalties.Trim()) + Val(formVm.OtherIncome.Trim()) + Val(formVm.FishingBoatProceeds.Trim()) + Val(formVm.PmtMedicalAndHealthCare.Trim()) + Val(formVm.PmtSubstituteInLieuOfDivOrInt.Trim()) + Val(formVm.CropInsuranceProceeds.Trim()) + Val(formVm.PmtGrossProceedsToAttorney.Trim()) + Val(formVm.FishPurchased.Trim()))
			End If

			If (((IsValidIrsAmount(formVm.FederalTaxWithheld, ""))) AndAlso
				Val(formVm.FederalTaxWithheld.Trim()) > 0) Then
				' Uses the same limit formula as OriginalValidations. With no separate zero-total
				' branch here, a zero total is caught by this comparison instead.
				If CDbl(Decimal.Round(TotalBox * FedTaxWithholdMISC, 2)) * 0.35 < CDec(Val(formVm.FederalTaxWithheld.Trim())) Then
					RetErrors("Validation Correction|f4") = FedTaxWithheldLimit
				End If
			End If
		End If

	End Sub

	''' <summary>
	''' Works like Valid but skips the payer checks. The recipient is still reached through
	''' CurrRecipientVm, and the form rules are the same.
	''' </summary>
	Public Function ValidImport(ByRef formVm As IrsForm1099MiscVm) As Dictionary(Of String, String)
		'Recipient
		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Form
		ValidForm(formVm)
		' Returns the same RetErrors dictionary that the recipient and form checks filled.
		Return RetErrors
	End Function
End Class
