Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ImportExport
Imports LanraNix.TaxSoftware.Utilities
Imports TaxSoftware.Library

''' <summary>
''' Validates one 5498 view model. Messages collect in the inherited RetErrors, keyed by a label, a
''' bar, and the form field to flag.
''' </summary>
Public Class Validator5498
	Inherits ValidatorBase

	Public Sub New()
		MyBase.New()
	End Sub
	Public Function Valid(ByRef formVm As IrsForm5498Vm) As Dictionary(Of String, String)

		ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Validate the recipient form Vm
		Call ValidForm(formVm)

		Return RetErrors
	End Function
	''' <summary>
	''' Each check's result is written back into the view model, and SharedValidations reads those
	''' returned values, so these calls must stay ahead of it.
	''' </summary>
	Public Sub ValidForm(ByRef formVm As IrsForm5498Vm)

		formVm.AmtIraContributions = CheckAmtField(formVm.AmtIraContributions, "BOX1", formVm.IsCorrected, "")   'This is the amount of IRA contributions made for the year. Do not include any contributions you made for 2023 after the end of that year. You are not required to report the amount of repayments of qualified reservists repayment distributions or contributions to an inherited IRA.
		formVm.AmtRollover = CheckAmtField(formVm.AmtRollover, "BOX2", formVm.IsCorrected, "")   'This is the amount of rollover contributions to the traditional IRA. Include rollover amounts you received by check or another way into your traditional IRA this year and within 60 days from the date you received them from another account, or roll over directly if you are an inherited IRA or a beneficiary spouse. Include rollover contributions you made by transferring property directly from another trustee to your IRA.
		formVm.AmtRothIraConversion = CheckAmtField(formVm.AmtRothIraConversion, "BOX3", formVm.IsCorrected, "")   'This is the amount of conversion contributions to the traditional IRA. Include amounts from conversions, including recharacterizations of conversions, you made in 2023, including both direct rollovers you made directly to any of the following types of plans: A designated Roth contribution account in an applicable retirement plan, a traditional, SIMLE, or SEP IRA, or also rollovers you made by transferring assets from any type of qualified plan, including your designated Roth account in a 401(k) plan, to your traditional IRA (other than a designated Roth contribution account in an applicable retirement plan). Also include the amount of any conversion made in 2023 to a Roth IRA from a traditional, SIMLE, or SEP IRA. Do not include in box 3 the amount of any required minimum distribution. Also, you are not required to report conversion contributions to a Roth IRA from other Roth IRAs, as well as IRA to IRA transactions.
		formVm.AmtRecharacterized = CheckAmtField(formVm.AmtRecharacterized, "BOX4", formVm.IsCorrected, "")   'This is the amount of a recharacterization. A recharacterization occurs when a contribution made to one type of IRA is treated as made to another type of IRA.
		formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX5", formVm.IsCorrected, "")   'This is the fair market value of your SEP, SIMPLE, Roth, or other IRA, or of your annuity contract or custodial account, at the end of 2023. If your IRA, annuity contract, or account is in a qualified plan, only include the value attributable to IRA contributions. You should also provide the fair market value of your other (nonannuity) account in the qualified plan to the plan administrator.  An annual statement of fair market value is not required to be reported. However, a trustee must provide the yearend fair market value to the IRA owner by January 31 of the following year.
		formVm.AmtLifeInsurance = CheckAmtField(formVm.AmtLifeInsurance, "BOX6", formVm.IsCorrected, "")   'This is the cost of life insurance protection from current- term life insurance that was included on the coverage for the contract. To determine the life insurance portion of the cost, please check  your financial institution's disclosure statement.
		formVm.AmtSep = CheckAmtField(formVm.AmtSep, "BOX8", formVm.IsCorrected, "")   'This is the amount in box 8 that was included in the payer's employment records. This is the amount involving the employer and employee as per any written employment agreement.
		formVm.AmtSimple = CheckAmtField(formVm.AmtSimple, "BOX9", formVm.IsCorrected, "")   'This is the amount of the participant's compensation that was contributed to the SIMPLE account.
		formVm.AmtRothIra = CheckAmtField(formVm.AmtRothIra, "BOX10", formVm.IsCorrected, "")   'This is the amount of Roth IRA contributions. Enter the amount of regular contributions and contributions as a reservist or qualified performing artist from other than an employer. You should also enter annual contributions to an inherited Roth IRA. Conversion contributions to a Roth IRA from a traditional, SIMPLE, or SEP IRA  or rollover contributions to a designated Roth account in an applicable retirement plan should not be included in this box 10. You should include them in box 3.
		formVm.AmtRmd = CheckAmtField(formVm.AmtRmd, "BOX12B", formVm.IsCorrected, "")   'This is the amount of the required minimum distribution for 2019, if any, or the amount that must be taken in 2020 to satisfy the required minimum distribution rules for 2019. This amount may be required to be distributed by either December 31, 2019, for IRAs with no designated beneficiary, or by December 31, 2020, for IRAs with designated beneficiaries. Also, the amount of the 2019 required minimum distribution that was calculated in 2018 and now required to be distributed for 2019 is to be reported in box 12b. If you were the owner of an inherited IRA, also report in box 12b your required distribution for 2019. Do not include amounts in box 12b that are included in box 13b, 13c or 15a.
		formVm.AmtPostponed = CheckAmtField(formVm.AmtPostponed, "BOX13A", formVm.IsCorrected, "")   'This is the amount in box 13c that was postponed from the previous year etc.
		formVm.YearPostponed = CheckNumeric(formVm.YearPostponed, "BOX13B")   'This is the year postponed from amount in box 13c.
		formVm.AmtRepayments = CheckAmtField(formVm.AmtRepayments, "BOX14A", formVm.IsCorrected, "")    'Enter in box 14a the amount of any qualified reservist repayment distribution (QRRD) you repaid to your IRA during 2023.
		formVm.AmtAssetFairMarket = CheckAmtField(formVm.AmtAssetFairMarket, "BOX15A", formVm.IsCorrected, "")     'Enter in box 15a the portion of the fair market value of your account that is attributable to specified assets listed in the boxes in box 15b, and a code for each. Do not report any liabilities that you borrowed for the acquisition of a specified asset.
		SharedValidations(formVm)
		If formVm.IsCorrected Then
			Call CorrectedValidations(formVm)
		Else
			Call OriginalValidations(formVm)
		End If
	End Sub
	Private Sub SharedValidations(ByRef formVm As IrsForm5498Vm)
		' Box 13c codes are checked against this list. Contains compares case-sensitively, so 'FD'
		' passes and 'fd' fails.
		Dim CodeAllowed15a() As String = {"FD", "PO", "SC", "EO13239", "EO12744", "EO13119", "PL106-21", "PL115-97"}
		' Used to reject a Box 15b pair that repeats one letter, such as 'AA'. Contains
		' compares case-sensitively, so the code is upper-cased before the check.
		Dim CodeAllowed14b() As String = {"AA", "BB", "CC", "DD", "EE", "FF", "GG"}
		Dim postponeYears As Short
		Dim datecurr As Date
		Dim MinimumYear As Date = Date.Parse(FirstDayOf1900)
		Dim TaxYear As Date = Date.Parse(FirstDayOfNextApril)

		'Verify Account Number for Valid Characters (allowed Alpha Numeric Value including hyphens and spaces)
		If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
			Dim AccountValidate = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId,
												 formVm.CurrRecipientVm.TaxIdFormatted, "5498")
			' IsAcctNumberValid returns the text 'Valid' on success, and any other text is used as
			' the message.
			If AccountValidate <> "Valid" Then
				RetErrors("Valid accountNumber|ACCOUNT_NO") = AccountValidate
			End If
		End If
		' Box 6 is not in this list, so a form with only Box 6 filled still gets this error. A box
		' holding only spaces counts as filled here.
		If String.IsNullOrEmpty(formVm.AmtIraContributions) And
			 String.IsNullOrEmpty(formVm.AmtRollover) And
			 String.IsNullOrEmpty(formVm.AmtRothIraConversion) And
			 String.IsNullOrEmpty(formVm.AmtRecharacterized) And
			 String.IsNullOrEmpty(formVm.AmtFairMarket) And
			String.IsNullOrEmpty(formVm.AmtSep) And
			 String.IsNullOrEmpty(formVm.AmtSimple) And
			 String.IsNullOrEmpty(formVm.AmtRothIra) And
			 String.IsNullOrEmpty(formVm.AmtRmd) And
			 String.IsNullOrEmpty(formVm.AmtPostponed) And
			 String.IsNullOrEmpty(formVm.AmtRepayments) And
			 String.IsNullOrEmpty(formVm.AmtAssetFairMarket) Then
			RetErrors.Add("Validation Box 1 value|BOX1", "You must enter an amount in at least one of the following Boxes: 1, 2, 3, 4, 5, 8, 9, 10, 12b, 13a, 14a, or 15a.")
		End If
		' Box 6 may equal Box 1 but not exceed it, so Box 1 = 100 with Box 6 = 150 fails.
		If Not String.IsNullOrEmpty(formVm.AmtLifeInsurance) AndAlso
		   IsValidIrsAmount(formVm.AmtLifeInsurance, "") AndAlso
		   IsValidIrsAmount(formVm.AmtIraContributions, "") AndAlso
		   Convert.ToDecimal(Val(formVm.AmtIraContributions.Trim)) < Convert.ToDecimal(Val(formVm.AmtLifeInsurance.Trim)) Then
			RetErrors.Add("Validation Box6 value|BOX6", "Box 6 cannot be greater than Box 1.")
		End If

		' Allowed are one option alone, SEP with Roth IRA, SIMPLE with Roth IRA, or none. Any pair
		' with IRA fails, as does SEP with SIMPLE, so SEP + SIMPLE + Roth IRA fails too.
		If (formVm.IsIra AndAlso formVm.IsSep) OrElse (formVm.IsIra AndAlso formVm.IsSimple) OrElse
			(formVm.IsIra AndAlso formVm.IsRothIra) OrElse (formVm.IsSep AndAlso formVm.IsSimple) Then
			RetErrors.Add("Validation BOX 7 Checkboxes|BOX7_IRA", "The account selection(s) in Box 7 is not allowed.")
		End If

		' With no Box 7 option, Boxes 2, 5 and 15a must each be blank or zero.
		If Not formVm.IsIra AndAlso Not formVm.IsSep AndAlso Not formVm.IsSimple AndAlso Not formVm.IsRothIra Then
			If (Not String.IsNullOrEmpty(formVm.AmtRollover) AndAlso Val(formVm.AmtRollover) > 0) OrElse
				(Not String.IsNullOrEmpty(formVm.AmtFairMarket) AndAlso Val(formVm.AmtFairMarket) > 0) OrElse
				(Not String.IsNullOrEmpty(formVm.AmtAssetFairMarket) AndAlso Val(formVm.AmtAssetFairMarket) > 0) Then
				RetErrors("Invalid BOX 7 Checkboxes|BOX7_SEP") = "A selection is required in Box 7 when Box 2, Box 5, or Box 15a is greater than zero."
			End If
		End If
		' The converse rule: with any option, at least one of Boxes 2, 5 and 15a must be above
		' zero. Both rules write the same key, and their conditions never overlap.
		If formVm.IsIra OrElse formVm.IsSep OrElse formVm.IsSimple OrElse formVm.IsRothIra Then
			If String.IsNullOrWhiteSpace(formVm.AmtRollover) OrElse Val(formVm.AmtRollover) = 0 Then
				If String.IsNullOrWhiteSpace(formVm.AmtFairMarket) OrElse Val(formVm.AmtFairMarket) = 0 Then
					If String.IsNullOrWhiteSpace(formVm.AmtAssetFairMarket) OrElse Val(formVm.AmtAssetFairMarket) = 0 Then
						RetErrors("Invalid BOX 7 Checkboxes|BOX7_SEP") = "A value greater than zero is required in Box 2, Box 5, or Box 15a when an option in Box 7 is selected."
					End If
				End If
			End If
		End If
		If formVm.IsRmd Then
			' Box 11 needs both Box 12a and Box 12b. A 12a date without 12b is reported again
			' below under BOX12B.
			If String.IsNullOrEmpty(formVm.DateRmd) OrElse String.IsNullOrEmpty(formVm.AmtRmd) Then
				RetErrors.Add("Validation IsRMD|BOX11", "Boxes 12a and 12b are required if Box 11 is TRUE.")
			End If
		End If

		If Not String.IsNullOrEmpty(formVm.DateRmd) Then
			' The length test rejects short entries with a two-digit year that TryParse would
			' accept. Box 12a has no range check.
			If Not Date.TryParse(formVm.DateRmd, datecurr) OrElse formVm.DateRmd.Length < 8 Then
				RetErrors.Add("Validation BOX 12A format|BOX12A", "Invalid date in Box 12a.")
			ElseIf String.IsNullOrEmpty(formVm.AmtRmd) Then
				RetErrors.Add("Validation AmtPostponed|BOX12B", "Box 12b is required if Box 12a is filled out.")
			End If
		Else
			' When Box 11 is checked, a missing 12a date is already reported under BOX11, so only
			' the unchecked case is reported here.
			If Not String.IsNullOrEmpty(formVm.AmtRmd) AndAlso IsValidIrsAmount(formVm.AmtRmd, "") Then
				If Not formVm.IsRmd Then
					RetErrors.Add("Validation BOX 12A format|BOX12A", "A valid date in Box 12a is required if Box 12b is filled out.")
				End If
			End If
		End If

		' Box 13a must be filled when 13b or 13c is, and a value of only spaces counts as filled.
		If String.IsNullOrEmpty(formVm.AmtPostponed) Then
			If Not String.IsNullOrEmpty(formVm.YearPostponed) OrElse Not String.IsNullOrEmpty(formVm.CodePostponed) Then
				RetErrors.Add("Validation AmtPostponed|BOX13A", "Box 13a is required if Box 13b and Box 13c are filled out.")
			End If
		End If

		If Not String.IsNullOrEmpty(formVm.YearPostponed) Then
			' Short.TryParse fails on non-digits and on values beyond 32767.
			If Not Short.TryParse(formVm.YearPostponed, postponeYears) Then
				RetErrors("Invalid numeric value|BOX13B") = "Invalid year in Box 13b."
			ElseIf postponeYears < BeginningYear OrElse
					postponeYears > BaseVm.SoftwareTaxYear - 1 Then
				' Only past years are accepted, so with SoftwareTaxYear N the latest allowed year
				' is N - 1.
				RetErrors.Add("Validation YearPostponed format|BOX13B", "The year in Box 13b must be between " & BeginningYear.ToString & " and " & (BaseVm.SoftwareTaxYear - 1).ToString & ".")
			End If
		Else
			If String.IsNullOrEmpty(formVm.YearPostponed) Then
				' Box 13b is required once Box 13a holds a valid amount or Box 13c has a code.
				If (Not String.IsNullOrEmpty(formVm.AmtPostponed) AndAlso IsValidIrsAmount(formVm.AmtPostponed, "")) OrElse Not String.IsNullOrEmpty(formVm.CodePostponed) Then
					RetErrors.Add("Validation YearPostponed|BOX13B", "Box 13b is required if Box 13a and Box 13c are filled out.")
				End If
			End If
		End If

		If String.IsNullOrEmpty(formVm.CodePostponed) Then
			' A code is demanded only when 13a is a valid amount. A 13a that fails
			' IsValidIrsAmount does not trigger it.
			If (Not String.IsNullOrEmpty(formVm.AmtPostponed)) AndAlso IsValidIrsAmount(formVm.AmtPostponed, "") Then
				RetErrors.Add("Validation CodePostponed|BOX13C", "You must enter one type of code in Box 13c (FD, PO, SC, EO13239, EO12744, PL115-97, EO13119 (or PL106-21)).")
			End If
		Else
			If Not String.IsNullOrEmpty(formVm.CodePostponed) AndAlso
				   Not CodeAllowed15a.Contains(formVm.CodePostponed) Then
				' Any code not matching the list exactly, case included, gets the same message as
				' a missing one.
				RetErrors("Validation CodePostponed|BOX13C") = "You must enter one type of code in Box 13c (FD, PO, SC, EO13239, EO12744, PL115-97, EO13119 (or PL106-21))."
			End If
		End If

		If Not String.IsNullOrEmpty(formVm.CodeRepayments) Then
			' Box 14b codes are compared after UCase, so lower case is accepted here, unlike Box
			' 13c.
			If Not (UCase(formVm.CodeRepayments).Equals("QR") OrElse
								UCase(formVm.CodeRepayments).Equals("DD") OrElse
								UCase(formVm.CodeRepayments).Equals("BA") OrElse
								UCase(formVm.CodeRepayments).Equals("HP") OrElse
								UCase(formVm.CodeRepayments).Equals("EP") OrElse
								UCase(formVm.CodeRepayments).Equals("DA") OrElse
								UCase(formVm.CodeRepayments).Equals("TI")) Then
				RetErrors.Add("Validation Code|BOX14B", "Invalid code in Box 14b.")
			End If
		End If


		' A valid Box 14a needs a 14b code. A 14b code without a valid 14a is flagged on Box 14a
		' instead.
		If Not String.IsNullOrEmpty(formVm.AmtRepayments) AndAlso
   			(IsValidIrsAmount(formVm.AmtRepayments, "")) Then

			If String.IsNullOrEmpty(formVm.CodeRepayments) Then
				RetErrors.Add("Validation Code|BOX14B", "You must enter one type of repayment code in Box 14b (QR, DD, BA, HP, EP, TI, or DA) when Box 14a is filled out.")
			End If
		Else
			If Not String.IsNullOrEmpty(formVm.CodeRepayments) Then
				RetErrors.Add("Validation Code|BOX14A", "You must fill in Box 14a when a code is entered in Box 14b.")
			End If
		End If

		' One character must be a letter from A to H in either case. Two characters must both be
		' letters from A to G, so H only stands alone. Three or more characters always fail, such
		' as 'ABC'.
		If Not String.IsNullOrEmpty(formVm.CodeAsset) Then
			If formVm.CodeAsset.Length = 1 Then
				If Not System.Text.RegularExpressions.Regex.IsMatch(formVm.CodeAsset, "[a-h]|[A-H]") Then
					RetErrors("Validation Box 15Code|BOX15B") = "Box 15b should have code(s) from the following list: A, B, C, D, E, F, G or H."
				End If

			ElseIf formVm.CodeAsset.Length = 2 Then
				If Not System.Text.RegularExpressions.Regex.IsMatch(formVm.CodeAsset, "([a-g]|[A-G])([a-g]|[A-G])") Then
					' The H message wins whenever an H is present, as in 'AH' or 'ZH'. Any other
					' pair outside A to G gets the list message.
					If UCase(formVm.CodeAsset).Contains("H") Then
						RetErrors("Validation Box 15Code|BOX15B") = "Code H cannot be used with any other codes in Box 15b."
					Else
						RetErrors("Validation Box 15Code|BOX15B") = "Box 15b should have code(s) from the following list: A, B, C, D, E, F, G or H."
					End If
				ElseIf CodeAllowed14b.Contains(UCase(formVm.CodeAsset)) Then
					RetErrors("Valid State Box7include|BOX15B") = "Valid values are required in Box 15b."
				End If

			Else
				RetErrors("Validation Box 15Code|BOX15B") = "If you are trying to enter more than two codes in Box 15b, you must enter Code H as the only code."
			End If
		End If

		' Box 15 mirrors Box 14: a valid 15a needs a 15b code, and a code without a valid 15a is
		' flagged on Box 15a. The key assigned here cannot replace a code-format message, since
		' those are set only when a code is present.
		If Not String.IsNullOrEmpty(formVm.AmtAssetFairMarket) AndAlso
					(IsValidIrsAmount(formVm.AmtAssetFairMarket, "")) Then

			If String.IsNullOrEmpty(formVm.CodeAsset) Then
				RetErrors("Validation Box 15Code|BOX15B") = "You must enter the type of investment code in Box 15b when Box 15a is filled out."
			End If
		Else
			If Not String.IsNullOrEmpty(formVm.CodeAsset) Then
				RetErrors.Add("Validation Box 15 amount|BOX15A", "You must fill in Box 15a when a code is entered in Box 15b.")
			End If
		End If
	End Sub
	Private Sub OriginalValidations(ByRef formVm As IrsForm5498Vm)

		'none

	End Sub

	Private Sub CorrectedValidations(ByRef formVm As IrsForm5498Vm)

		'none

	End Sub
	''' <summary>
	''' Same as Valid but without the payer check.
	''' </summary>
	Public Function ValidImport(ByRef formVm As IrsForm5498Vm) As Dictionary(Of String, String)


		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Validate the recipient form Vm
		Call ValidForm(formVm)

		Return RetErrors
	End Function

End Class
