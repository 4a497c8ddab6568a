' Checks a W-2 form view model and records each problem found in the RetErrors collection
' inherited from ValidatorBase. Each entry's key has the form "rule|field" and its value is a
' message for the user. Valid runs the payer, recipient and form checks in that order and returns
' the collection. ValidImport skips the payer check and passes "w2" to the recipient check.
' ValidForm first replaces each amount box with the value CheckAmtField returns, so the cross-box
' rules, SQLite state lookups, territory limits and Box 12 code rules all read those returned
' values. Most numeric rules use Val, which turns blank or non-numeric text into zero.
Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Namespace Validation
	''' <summary>
	''' The text after the pipe in each error key names the target field, such as f3 for Box 3,
	''' f12a1 for the Box 12a code or rstate for the address state.
	''' </summary>
	Public Class W2Validator
		Inherits ValidatorBase

		''' <summary>
		''' Validate the W2 form; also, validate the associated combo data
		''' </summary>
		''' <returns>Returns a list of errors</returns>
		Public Function Valid(ByRef formVm As IrsFormW2Vm) As Dictionary(Of String, String)
			' The payer is taken from the current recipient's parent filer, so CurrRecipientVm and
			' its ParentFilerVm must be set before calling; Nothing is passed where ValidImport
			' passes "w2".
			ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
			ValidRecipient(formVm.CurrRecipientVm, Nothing)
			ValidForm(formVm)
			Return RetErrors
		End Function

		''' <summary>
		''' Writes only into RetErrors and back into formVm's amount properties and returns nothing,
		''' so callers read RetErrors afterwards, as Valid and ValidImport do.
		''' </summary>
		Public Sub ValidForm(ByRef formVm As IrsFormW2Vm)
			' Each box is overwritten with CheckAmtField's result, so every later rule sees the
			' returned text rather than the raw entry; boxes f3 to f7 pass True as the third
			' argument, all others False.
			formVm.Wages = CheckAmtField(formVm.Wages, "f1", False, "W2")
			formVm.FedTax = CheckAmtField(formVm.FedTax, "f2", False, "W2")
			formVm.SsWages = CheckAmtField(formVm.SsWages, "f3", True, "W2")
			formVm.SsTax = CheckAmtField(formVm.SsTax, "f4", True, "W2")
			formVm.MedicareWagesTips = CheckAmtField(formVm.MedicareWagesTips, "f5", True, "W2")
			formVm.MedicareTax = CheckAmtField(formVm.MedicareTax, "f6", True, "W2")
			formVm.SsTips = CheckAmtField(formVm.SsTips, "f7", True, "W2")
			formVm.AllocatedTips = CheckAmtField(formVm.AllocatedTips, "f8", False, "W2")
			formVm.DependentCareBenefits = CheckAmtField(formVm.DependentCareBenefits, "f10", False, "W2")
			formVm.NonqualifiedPlans = CheckAmtField(formVm.NonqualifiedPlans, "f11", False, "W2")
			formVm.AmtA = CheckAmtField(formVm.AmtA, "f12a2", False, "W2")
			formVm.AmtB = CheckAmtField(formVm.AmtB, "f12b2", False, "W2")
			formVm.AmtC = CheckAmtField(formVm.AmtC, "f12c2", False, "W2")
			formVm.AmtD = CheckAmtField(formVm.AmtD, "f12d2", False, "W2")
			' Box 14 description lines go through CheckW2OtherField, while their paired amounts go
			' through CheckAmtField like the other boxes.
			formVm.OtherLine1 = CheckW2OtherField(formVm.OtherLine1, "f14a1")
			formVm.OtherAmtLine1 = CheckAmtField(formVm.OtherAmtLine1, "f14a2", False, "W2")
			formVm.OtherLine2 = CheckW2OtherField(formVm.OtherLine2, "f14b1")
			formVm.OtherAmtLine2 = CheckAmtField(formVm.OtherAmtLine2, "f14b2", False, "W2")
			formVm.OtherLine3 = CheckW2OtherField(formVm.OtherLine3, "f14c1")
			formVm.OtherAmtLine3 = CheckAmtField(formVm.OtherAmtLine3, "f14c2", False, "W2")

			formVm.StateWages1 = CheckAmtField(formVm.StateWages1, "f16a", False, "W2")
			formVm.StateWages2 = CheckAmtField(formVm.StateWages2, "f16b", False, "W2")
			formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f17a", False, "W2")
			formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f17b", False, "W2")

			formVm.LocalWages1 = CheckAmtField(formVm.LocalWages1, "f18a", False, "W2")
			formVm.LocalWages2 = CheckAmtField(formVm.LocalWages2, "f18b", False, "W2")
			formVm.LocalIncome1 = CheckAmtField(formVm.LocalIncome1, "f19a", False, "W2")
			formVm.LocalIncome2 = CheckAmtField(formVm.LocalIncome2, "f19b", False, "W2")

			'-Validate-Employee SSN
			If formVm.CurrRecipientVm.TaxId <> String.Empty Then
				' IsValidEmployeeTaxId returns a status string; only "Invalid" and "ITIN" produce
				' a message, and both assign the same key through Item, so at most one SSN message
				' is kept.
				If ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "Invalid" Then
					RetErrors.Item("Validation EmployeeSSN|rfin") = "Employee's SSN is invalid."
				ElseIf ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "ITIN" Then
					RetErrors.Item("Validation EmployeeSSN|rfin") = "You have entered an invalid SSN, if the number is an ITIN, go to filingportal.example and fill out form 1042-S."
				End If
			End If

			'-Validate Employee Last name
			If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
				' Only a null or empty last name is caught here; a whitespace-only name passes
				' this check.
				RetErrors.Item("Validation Blank EmployeeLastName|LastName,LAST NAME") = "Employee's Last Name is required."
			End If

			'-Validate State Code
			Dim paramVals(1) As SQLiteParameter
			' State codes are upper-cased before the lookup, so "ny" and "NY" query alike;
			' StateCode1 must be non-null for ToUpper.
			paramVals(0) = New SQLiteParameter("@StateCode", formVm.StateCode1.ToUpper)

			Dim connectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
			' Runs QueryBuilder.GetState against the TaxSoftwareConnection string; an empty result
			' table means the code was not found.
			Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(connectionString, QueryBuilder.GetState, paramVals) '-Created this function in the utilities.vb
			'-Get state code 2
			ReDim paramVals(1)
			' The parameter array is reallocated without Preserve, so the second lookup carries
			' only the Box 15b code.
			paramVals(0) = New SQLiteParameter("@StateCode", formVm.StateCode2.ToUpper)
			connectionString = System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
			Dim ds2 As DataSet = DbUtils.ExecuteSqLiteDataset(connectionString, QueryBuilder.GetState, paramVals) '-Created this function in the utilities.vb

			If Not (ds.Tables(0) Is Nothing And ds2.Tables(0) Is Nothing) Then
				' Example: StateCode1 "zz" is queried as "ZZ"; with no matching row and a
				' non-empty code, the message quotes the entered text, "State 'zz' is invalid." A
				' blank code finds no rows but is not reported.
				If ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1) Then RetErrors.Add("Valid State|state1", "State '" & formVm.StateCode1 & "' is invalid.")
				If ds2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2) Then RetErrors.Add("Valid State|state2", "State '" & formVm.StateCode2 & "' is invalid.")
			End If

			'One kind of payer and one kind of employer required if using EIN
			If Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn Then
				' Applies only when the filer's tax id is not an SSN: missing both kinds gives one
				' combined message, otherwise each missing kind gets its own key.
				If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) AndAlso
					 String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
					RetErrors.Add("Validation BothKind|kind", "Kind of Payer and Kind of Employer are required.")
				Else
					If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then RetErrors.Add("Validation EmployerKind|kind", "'Kind of Payer' is required.")
					If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) Then RetErrors.Add("Validation EmployeeKind|kind", "'Kind of Employer' is required.")
				End If
			End If

			'-Company Name
			If Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName1, "(^[a-zA-Z0-9' '\'\-\.]*$)") Or
				Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName2, "(^[a-zA-Z0-9' '\'\-\.]*$)") Then
				' The pattern is anchored at both ends and allows letters, digits, spaces,
				' apostrophes, hyphens and periods, with * letting an empty name through; "Smith &
				' Sons" fails on the ampersand. A failure in either name line gives one error.
				RetErrors.Add("Validation EmployerName Contain", "Invalid Payer Name. Payer's Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
			End If

			'-Validate Employer TIN is SSN
			If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
				' The pattern is not anchored, so any ddd-dd-dddd run inside the TaxId matches,
				' while an EIN written as 12-3456789 does not.
				RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a W-2 form.")
			End If

			'At least one amount must be entered.
			If String.IsNullOrEmpty(formVm.Wages) AndAlso
				 String.IsNullOrEmpty(formVm.FedTax) AndAlso
				 String.IsNullOrEmpty(formVm.SsWages) AndAlso
				 String.IsNullOrEmpty(formVm.SsTax) AndAlso
				 String.IsNullOrEmpty(formVm.MedicareWagesTips) AndAlso
				 String.IsNullOrEmpty(formVm.MedicareTax) AndAlso
				 String.IsNullOrEmpty(formVm.SsTips) AndAlso
				 String.IsNullOrEmpty(formVm.AllocatedTips) AndAlso
				 String.IsNullOrEmpty(formVm.DependentCareBenefits) AndAlso
				 String.IsNullOrEmpty(formVm.NonqualifiedPlans) AndAlso
				 String.IsNullOrEmpty(formVm.StateWages1) AndAlso
				 String.IsNullOrEmpty(formVm.StateWages2) AndAlso
				 String.IsNullOrEmpty(formVm.AmtA) AndAlso
				 String.IsNullOrEmpty(formVm.AmtB) AndAlso
				 String.IsNullOrEmpty(formVm.AmtC) AndAlso
				 String.IsNullOrEmpty(formVm.AmtD) AndAlso
				 String.IsNullOrEmpty(formVm.OtherAmtLine1) AndAlso
				 String.IsNullOrEmpty(formVm.OtherAmtLine2) AndAlso
				 String.IsNullOrEmpty(formVm.OtherAmtLine3) Then
				' Fires when every listed amount box is null or empty after CheckAmtField; the Box
				' 18 local wages are not part of this list.
				RetErrors.Add("Validation Amounts|f1", "Please enter an amount in at least one of the boxes ( 1, 2, 3, 4, 5, 6, 7, 8, 10, 11, 12a, 14 or 16).")
			ElseIf (Val(formVm.Wages) +
				Val(formVm.FedTax) +
				Val(formVm.SsWages) +
				Val(formVm.SsTax) +
				Val(formVm.MedicareWagesTips) +
				Val(formVm.MedicareTax) +
				Val(formVm.SsTips) +
				Val(formVm.AllocatedTips) +
				Val(formVm.DependentCareBenefits) +
				Val(formVm.NonqualifiedPlans) +
				Val(formVm.StateWages1) +
				Val(formVm.StateWages2) +
				Val(formVm.LocalWages1) +
				Val(formVm.LocalWages2) +
				Val(formVm.AmtA) +
				Val(formVm.AmtB) +
				Val(formVm.AmtC) +
				Val(formVm.AmtD) +
				Val(formVm.OtherAmtLine1) +
				Val(formVm.OtherAmtLine2) +
				Val(formVm.OtherAmtLine3)) = 0 Then
				' Reached when some box has text but the Val sum is zero, for example every filled
				' box holding "0.00"; this sum also counts LocalWages1 and LocalWages2. Reusing
				' the key from the branch above cannot collide because only one branch runs.
				RetErrors.Add("Validation Amounts|f1", "Please enter an amount in at least one of the boxes ( 1, 2, 3, 4, 5, 6, 7, 8, 10, 11, 12a, 14 or 16).")
			End If

			'-Invalid Countries For Foreign Addresses for W-2
			Dim employerState = formVm.CurrRecipientVm.ParentFilerVm.EntityAddress.StateOrProvince
			Dim employeeCountry = formVm.CurrRecipientVm.EntityAddress.CountryCode
			Dim employeeState = formVm.CurrRecipientVm.EntityAddress.StateOrProvince
			' Country codes are compared case-sensitively here, so only upper-case "VG" or "VI"
			' match; the employee CountryCode must be non-null.
			If (employeeCountry.Equals("VG") Or employeeCountry.Equals("VI")) Then
				RetErrors.Add("Validation EmployeeCountry VG and VI|rstate", "Form W-2 cannot be filed with these countries: Virgin Islands British.")
			End If

			' Territory rules apply only to US employee addresses, compared case-insensitively
			' through ToLower. The ElseIf chain adds at most one error and checks the employer
			' state first: an employer in "PR" with an employee in "GU" reports only the employer
			' PR entry.
			If formVm.CurrRecipientVm.EntityAddress.CountryCode.ToLower = "us" Then
				If (employerState.Equals("GU")) Then
					RetErrors.Add("Validation EmployerState GU|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employerState.Equals("PR")) Then
					RetErrors.Add("Validation EmployerState PR|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employerState.Equals("MP")) Then
					RetErrors.Add("Validation EmployerState MP|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employerState.Equals("VI")) Then
					RetErrors.Add("Validation EmployerState VI|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employerState.Equals("AS")) Then
					RetErrors.Add("Validation EmployerState AS|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employeeState.Equals("GU")) Then
					RetErrors.Add("Validation EmployeeState GU|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employeeState.Equals("PR")) Then
					RetErrors.Add("Validation EmployeeState PR|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employeeState.Equals("MP")) Then
					RetErrors.Add("Validation EmployeeState MP|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employeeState.Equals("VI")) Then
					RetErrors.Add("Validation EmployeeState VI|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf (employeeState.Equals("AS")) Then
					RetErrors.Add("Validation EmployeeState AS|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				End If
			End If

			' SocialWagesAmount is the numeric cap and SocialWages the text shown in the message;
			' Box 3 plus Box 7 above the cap is rejected, while a sum equal to it passes.
			If (Val(formVm.SsWages) + Val(formVm.SsTips)) > SocialWagesAmount Then
				RetErrors.Add("Validation Box 3 and 7|f3", "Social Security Wage (Box 3) + Social Security Tips (Box 7) must not be more than " & SocialWages & ".")
			End If

			' Same pattern for Box 4: compared to SocialTaxAmount, and the message shows
			' SocialTax.
			If (Val(formVm.SsTax) > SocialTaxAmount) Then
				RetErrors.Add("Validation Box 4|f4", "Social Security Tax withheld (Box 4) cannot exceed " & SocialTax & ".")
			End If

			' Any text in Box 16a requires both StateCode1 and StateId1, and whitespace-only
			' counts as missing; Box 16b below does the same with the second pair.
			If Not String.IsNullOrWhiteSpace(formVm.StateWages1) Then
				If String.IsNullOrWhiteSpace(formVm.StateCode1) Or String.IsNullOrWhiteSpace(formVm.StateId1) Then
					RetErrors.Add("Valid not full state information|f16a", "Please enter State and Payer's State Number in Box 15a.")
				End If
			End If

			If Not String.IsNullOrWhiteSpace(formVm.StateWages2) Then
				If String.IsNullOrWhiteSpace(formVm.StateCode2) Or String.IsNullOrWhiteSpace(formVm.StateId2) Then
					RetErrors.Add("Valid not full state information|f16b", "Please enter State and Payer's State Number in Box 15b.")
				End If
			End If

			' Household employers only: a Box 3 plus Box 7 sum that is positive but below
			' HouseHoldWageCap is rejected, while zero passes; Box 5 gets the same range rule on
			' its own.
			If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer" Then
				If (Val(formVm.SsWages) + Val(formVm.SsTips)) < HouseHoldWageCap _
				   AndAlso (Val(formVm.SsWages) + Val(formVm.SsTips)) > 0 Then
					RetErrors.Add("Validation Box 3 and 7 and pk|f3", "The Social Security Wages and Social Security Tips amount entered is less than the current year minimum of $2,100.00.  Enter zeros in Social Security Wages, Social Security Tips and Social Security Tax withheld.")
				End If

				If Val(formVm.MedicareWagesTips) > 0 AndAlso Val(formVm.MedicareWagesTips) < HouseHoldWageCap Then
					RetErrors.Add("Validation Box 5 pk1|f5", "The Medicare Wages entered is less than the current year minimum of $2,100.00. Enter zeros in Medicare Wages.")
				End If
			End If

			' Example: Box 5 900, Box 3 800 and Box 7 200 give 1000 after rounding to cents, and
			' 900 < 1000 adds the error. The rule is skipped when Boxes 3 and 7 sum to zero, or
			' for the "Medicare Govt. Emp." and "Railroad (CT-1)" payer kinds, which have their
			' own rules below.
			If Val(formVm.MedicareWagesTips) < Math.Round(Val(formVm.SsWages) + Val(formVm.SsTips), 2) AndAlso
					Val(formVm.SsWages) + Val(formVm.SsTips) <> 0 AndAlso
					formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Medicare Govt. Emp." AndAlso
					formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Railroad (CT-1)" Then
				RetErrors.Add("Validation Box 5, 3 and 7|f7",
											"Medicare wages and tips (Box 5) must be greater than or equal to Social Security Wage (Box 3) and Social Security Tips (Box 7).")
			End If

			' For the two exempt payer kinds, any positive Box 3, Box 7 or Box 4 is an error;
			' "Railroad (CT-1)" also forbids a positive Box 5 or Box 6.
			If (Val(formVm.SsWages) > 0 AndAlso
			    (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." _
			    Or formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
				RetErrors.Add("Validation Box 3|f3", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Wages (Box 3) must be zero.")
			End If

			If (Val(formVm.SsTips) > 0 AndAlso
			    (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." _
			    Or formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
				RetErrors.Add("Validation Box 7|f7", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Tips (Box 7) must be zero.")
			End If

			' The condition matches the later "Rejected|f3" check except for the payer-kind
			' exclusions, so for the other payer kinds both messages appear together.
			If (Val(formVm.SsWages) + Val(formVm.SsTips)) = 0 AndAlso
				 Val(formVm.SsTax) > 0 AndAlso
				 formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Medicare Govt. Emp." AndAlso
				 formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Railroad (CT-1)" Then
				RetErrors.Add("Validation Box 3 and 7 and 4|f3", "Amount in Box 4 must be less than the amount on Box 3 plus the amount in Box 7.")
			End If

			If Val(formVm.SsTax) > 0 Then
				If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." _
				   OrElse formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
					RetErrors.Add("Validation Box 4 pk|f4", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Tax withheld (Box 4) must be zero.")
				End If
			End If

			If Val(formVm.MedicareWagesTips) > 0 Then
				If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
					RetErrors.Add("Validation Box 5 pk2|f5", "For Employment Type X-Railroad Medicare wages and tips (Box 5) must be zero.")
				End If
			End If

			If Val(formVm.MedicareTax) > 0 Then
				If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
					RetErrors.Add("Validation Box 6|f6", "For Employment Type X-Railroad Medicare tax withheld (Box 6) must be zero.")
				End If
			End If

			' Box 14 amounts count toward the Box 2 limit only when IsNumeric accepts them;
			' non-numeric or blank lines add nothing.
			Dim sumBox14 As Double = 0

			If IsNumeric(formVm.OtherAmtLine1) Then sumBox14 += Double.Parse(formVm.OtherAmtLine1)
			If IsNumeric(formVm.OtherAmtLine2) Then sumBox14 += Double.Parse(formVm.OtherAmtLine2)
			If IsNumeric(formVm.OtherAmtLine3) Then sumBox14 += Double.Parse(formVm.OtherAmtLine3)

			If Not String.IsNullOrEmpty(formVm.FedTax) And Not String.IsNullOrEmpty(formVm.Wages) AndAlso
				 Not String.IsNullOrEmpty(formVm.FedTax) AndAlso Val(formVm.FedTax) <> 0 Then
				' Example: Box 1 of 1000 with Box 14 lines of 200 and blank gives a limit of 1200;
				' a Box 2 of 1300 is reported and a Box 2 of 1200 passes. Double.Parse is used
				' here rather than Val.
				If Double.Parse(formVm.FedTax) > Double.Parse(formVm.Wages) + sumBox14 Then
					RetErrors.Add("Validation Box 1 and Box 2|f2", "Amounts in Box 2 must be less than or equal to amount in Box 1 plus Box 14.")
				End If
			End If

			'-Will happen if Box 1 > 0 only
			If (formVm.Wages.Length > 0) Then
				'-Will happen if all four amounts are all formated
				If ValidationList.IsValidIrsAmount(formVm.SsWages) AndAlso ValidationList.IsValidIrsAmount(formVm.SsTax) AndAlso ValidationList.IsValidIrsAmount(formVm.SsTips) AndAlso ValidationList.IsValidIrsAmount(formVm.Wages) Then
					' When Box 1 has text, this runs only if Boxes 1, 3, 4 and 7 all pass
					' IsValidIrsAmount. Example: Box 3 100, Box 7 0 and Box 4 100 give 100 >= 100
					' and an error, while Box 4 99 passes; a zero Box 3 plus Box 7 is left to the
					' other rules.
					If (Val(formVm.SsTax) >= (Val(formVm.SsWages) + Val(formVm.SsTips))) AndAlso ((Val(formVm.SsWages) + Val(formVm.SsTips)) <> 0) Then
						RetErrors.Add("Validation Box 1, Box 3, Box 4 and Box 7|f1", "Amount in Box 4 must be less than the amount in Box 3 plus the amount in Box 7.")
					End If
				End If

			ElseIf (Val(formVm.Wages) = 0) Then
				' An empty Box 1 reads as zero through Val, so the same comparison runs here
				' without the format check.
				If (Val(formVm.SsTax) >= (Val(formVm.SsWages) + Val(formVm.SsTips))) AndAlso ((Val(formVm.SsWages) + Val(formVm.SsTips)) <> 0) Then
					RetErrors.Add("Validation Box 1, Box 3, Box 4 and Box 7|f1", "Amount in Box 4 must be less than the amount in Box 3 plus the amount in Box 7.")
				End If
			End If

			'-Would happen if Box 6 and Box 5 are greater than 0
			If Not String.IsNullOrEmpty(formVm.MedicareTax) AndAlso Val(formVm.MedicareTax) <> 0 Then
				' A blank Box 5 reads as zero, so any positive Box 6 with Box 5 blank is rejected
				' here; an explicit "0" in Box 5 skips this and is caught further down. Example:
				' Box 6 10 fails with Box 5 10 and passes with Box 5 11.
				If String.IsNullOrEmpty(formVm.MedicareWagesTips) OrElse Val(formVm.MedicareWagesTips) > 0 Then
					If (Val(formVm.MedicareTax) >= Val(formVm.MedicareWagesTips)) Then
						RetErrors.Add("Validation Box 5 and Box 6|f6", "Amount in Box 6 must be less than amount in Box 5.")
					End If
				End If
			End If

			If (Val(formVm.SsWages) + Val(formVm.SsTips) = 0 AndAlso Val(formVm.SsTax) > 0) Then
				' Unlike the similar rule above, this one has no payer-kind exclusion.
				RetErrors.Add("Validation Box 3 and 7 and Box4 Rejected|f3", "If box 3 and box 7 are both zero, then box 4 should also be zero. This entry can cause your W-2 to be rejected by the SSA.")
			End If

			If Not String.IsNullOrEmpty(formVm.MedicareTax) AndAlso Val(formVm.MedicareTax) <> 0 AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesTips) AndAlso Val(formVm.MedicareWagesTips) = 0 Then
				RetErrors.Add("Validation Box 5 and Box 6 Rejected|f6", "Medicare wages and tips (Box 5) is zero, then Medicare tax withheld (Box 6) must also be zero.")
			End If

			' Flags Box 12a when exactly one of code and amount is filled, in either direction,
			' provided IsValidIrsAmount accepts the amount text; 12b to 12d repeat this under
			' their own keys.
			If ((Not String.IsNullOrEmpty(formVm.CodeA)) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtA) AndAlso String.IsNullOrEmpty(formVm.AmtA)) Or (String.IsNullOrEmpty(formVm.CodeA) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtA) AndAlso Not String.IsNullOrEmpty(formVm.AmtA)) Then
				RetErrors.Add("Validation Box 12aFT|f12a2", "For Box 12A both Code and amount must be entered.")
			End If

			If ((Not String.IsNullOrEmpty(formVm.CodeB)) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtB) AndAlso String.IsNullOrEmpty(formVm.AmtB)) Or (String.IsNullOrEmpty(formVm.CodeB) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtB) AndAlso Not String.IsNullOrEmpty(formVm.AmtB)) Then
				RetErrors.Add("Validation Box 12bFT|f12b2", "For Box 12B both Code and amount must be entered.")
			End If
			If ((Not String.IsNullOrEmpty(formVm.CodeC)) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtC) AndAlso String.IsNullOrEmpty(formVm.AmtC)) Or (String.IsNullOrEmpty(formVm.CodeC) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtC) AndAlso Not String.IsNullOrEmpty(formVm.AmtC)) Then
				RetErrors.Add("Validation Box 12cFT|f12c2", "For Box 12C both Code and amount must be entered.")
			End If
			If ((Not String.IsNullOrEmpty(formVm.CodeD)) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtD) AndAlso String.IsNullOrEmpty(formVm.AmtD)) Or (String.IsNullOrEmpty(formVm.CodeD) AndAlso ValidationList.IsValidIrsAmount(formVm.AmtD) AndAlso Not String.IsNullOrEmpty(formVm.AmtD)) Then RetErrors.Add("Validation Box 12dFT|f12d2", "For Box 12D both Code and amount must be entered.")

			' The accepted Box 12 codes are the names of W2Box12CodesEnum, and the member with
			' value 0 is listed as the empty string so that a blank code passes.
			Dim w2Codes = System.Enum.GetValues(GetType(W2Box12CodesEnum))
			Dim validBox12Codes As New List(Of String)
			For Each w2 As W2Box12CodesEnum In w2Codes
				If w2 = 0 Then validBox12Codes.Add("") Else validBox12Codes.Add(w2.ToString())
			Next

			MyMsg.FlushMemory()
			' Codes are upper-cased before the lookup, so lower-case entries match the enum names;
			' each Code property must be non-null for ToUpper.
			If Not validBox12Codes.Contains(formVm.CodeA.ToUpper) Then RetErrors.Add("Validation CodeA|f12a1", "Box 12a Code is invalid.")
			If Not validBox12Codes.Contains(formVm.CodeB.ToUpper) Then RetErrors.Add("Validation CodeB|f12b1", "Box 12b Code is invalid.")
			If Not validBox12Codes.Contains(formVm.CodeC.ToUpper) Then RetErrors.Add("Validation CodeC|f12c1", "Box 12c Code is invalid.")
			If Not validBox12Codes.Contains(formVm.CodeD.ToUpper) Then RetErrors.Add("Validation CodeD|f12d1", "Box 12d Code is invalid.")

			'Validations for Box No. 12A, 12B, 12C and 12D.
			'1.  12b cannot be filled in, unless 12a is filled.
			'2.  12c cannot be filled in, unless 12a and 12b is filled.
			'3.  12d cannot be filled in, unless 12a,12b and 12c is filled.
			If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso String.IsNullOrEmpty(formVm.CodeA) Then
				' The order rules look only at the code fields, and each uses a different field
				' after the pipe, so all three can be reported together.
				RetErrors.Add("Validation Box 12Code Order|f12a1", "12b cannot be filled in unless 12a is filled.")
			End If
			If Not String.IsNullOrEmpty(formVm.CodeC) Then
				If String.IsNullOrEmpty(formVm.CodeA) OrElse String.IsNullOrEmpty(formVm.CodeB) Then
					RetErrors.Add("Validation Box 12Code Order|f12b1", "12c cannot be filled in unless 12a and 12b is filled.")
				End If
			End If
			If Not String.IsNullOrEmpty(formVm.CodeD) Then
				If String.IsNullOrEmpty(formVm.CodeA) OrElse String.IsNullOrEmpty(formVm.CodeB) OrElse String.IsNullOrEmpty(formVm.CodeC) Then
					RetErrors.Add("Validation Box 12Code Order|f12c1", "12d cannot be filled in unless 12a, 12b and 12c is filled.")
				End If
			End If

			'Duplicate codes in form W-2
			'1.   Cannot have identical values in code field A, B, C, D.
			If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeB) AndAlso
				 formVm.CodeA.ToUpper = formVm.CodeB.ToUpper Then
				' Duplicates are compared case-insensitively and blank codes are skipped, so two
				' empty boxes never clash; all six pairs are checked, each under its own key.
				RetErrors.Add("Duplicate CodeAB|f12a1", "The Box 12A Code cannot use the same code as the Box 12B Code.")
			End If

			If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeC) AndAlso
				 formVm.CodeA.ToUpper = formVm.CodeC.ToUpper Then
				RetErrors.Add("Duplicate CodeAC|f12a1", "The Box 12A Code cannot use the same code as the Box 12C Code.")
			End If

			If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeD) AndAlso
				 formVm.CodeA.ToUpper = formVm.CodeD.ToUpper Then
				RetErrors.Add("Duplicate CodeAD|f12a1", "The Box 12A Code cannot use the same code as the Box 12D Code.")
			End If

			If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeC) AndAlso
				 formVm.CodeB.ToUpper = formVm.CodeC.ToUpper Then
				RetErrors.Add("Duplicate CodeBC|f12b1", "The Box 12B Code cannot use the same code as the Box 12C Code.")
			End If

			If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeD) AndAlso
				 formVm.CodeB.ToUpper = formVm.CodeD.ToUpper Then
				RetErrors.Add("Duplicate CodeBD|f12b1", "The Box 12B Code cannot use the same code as the Box 12D Code.")
			End If

			If Not String.IsNullOrEmpty(formVm.CodeC) AndAlso
				 Not String.IsNullOrEmpty(formVm.CodeD) AndAlso
				 formVm.CodeC.ToUpper = formVm.CodeD.ToUpper Then
				RetErrors.Add("Duplicate CodeCD|f12c1", "The Box 12C Code cannot use the same code as the Box 12D Code.")
			End If

			' Code FF in any Box 12 slot caps that slot's amount at Code12FfAmount, and an amount
			' equal to the cap passes. Only one error is added however many slots exceed it,
			' because the conditions are joined with OrElse.
			If (formVm.CodeA.ToUpper = "FF" AndAlso (Val(formVm.AmtA) > Code12FfAmount)) OrElse
				 (formVm.CodeB.ToUpper = "FF" AndAlso (Val(formVm.AmtB) > Code12FfAmount)) OrElse
				 (formVm.CodeC.ToUpper = "FF" AndAlso (Val(formVm.AmtC) > Code12FfAmount)) OrElse
				 (formVm.CodeD.ToUpper = "FF" AndAlso (Val(formVm.AmtD) > Code12FfAmount)) Then
				RetErrors.Add("Validation Code 12 Amount|f12a2",
											"The maximum amount that can be entered in boxes 12a, 12b, 12c, or 12d, when code FF is selected in either of these boxes is $10,450. ")
			End If

			If Not String.IsNullOrEmpty(formVm.OtherLine1) Then
				' Each Box 14 description line may hold at most 25 characters: 25 passes and 26
				' fails.
				If formVm.OtherLine1.Length > 25 Then
					RetErrors.Add("Validation 14 Other Line 1|f14a1", "Box 14 Other Line 1 must not longer than 25 characters.")
				End If
			End If

			If Not String.IsNullOrEmpty(formVm.OtherLine2) Then
				If formVm.OtherLine2.Length > 25 Then
					RetErrors.Add("Validation 14 Other Line 2|f14b1", "Box 14 Other Line 2 must not longer than 25 characters.")
				End If
			End If

			If Not String.IsNullOrEmpty(formVm.OtherLine3) Then
				If formVm.OtherLine3.Length > 25 Then
					RetErrors.Add("Validation 14 Other Line 3|f14c1", "Box 14 Other Line 3 must not longer than 25 characters.")
				End If
			End If

			If Not String.IsNullOrEmpty(formVm.LocalIncome1) Then
				' A blank or zero Box 19 is never reported. Box 19a equal to Box 18a, such as 500
				' and 500, is allowed.
				If Val(formVm.LocalIncome1) <> 0 AndAlso (Val(formVm.LocalIncome1) > Val(formVm.LocalWages1)) Then
					RetErrors.Add("Validation Box 18a and Box 19a|f18a", "Amount in Box 19a must be less than or equal to amount in Box 18a.")
				End If
			End If

			If Not String.IsNullOrEmpty(formVm.LocalIncome2) Then
				' Same rule as Box 19a against Box 18a, applied to the second local pair.
				If Val(formVm.LocalIncome2) <> 0 AndAlso (Val(formVm.LocalIncome2) > Val(formVm.LocalWages2)) Then
					RetErrors.Add("Validation Box 18b and Box 19b|f18b", "Amount in Box 19b must be less than or equal to amount in Box 18b.")
				End If
			End If

		End Sub

		''' <summary>
		''' Validate the W2 form; also, validate the associated combo data
		''' </summary>
		''' <returns>Returns a list of errors</returns>
		Public Function ValidImport(ByRef formVm As IrsFormW2Vm) As Dictionary(Of String, String)
			' Imported forms skip ValidPayer, and ValidRecipient gets "w2" instead of Nothing; the
			' form checks and the returned collection are the same as in Valid.
			ValidRecipient(formVm.CurrRecipientVm, "w2")
			ValidForm(formVm)
			Return RetErrors
		End Function
	End Class
End Namespace
