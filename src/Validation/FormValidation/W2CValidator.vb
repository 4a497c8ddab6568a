' Validates a W-2c correction form view model and collects every problem as a key and message pair
' in RetErrors. Valid runs the payer, recipient and form stages in that order, and ValidImport
' runs only the recipient and form stages. ValidForm first passes each box through a Check helper
' and writes the result back to the view model. It then applies its rules to those values: year
' range, recipient SSN shape, state lookups in the database, territory limits, social security
' limits, pairing of previously reported and corrected boxes, and Box 12 code membership. No rule
' stops the run, so one call can report many problems, and each key joins a rule label and a field
' tag with a pipe.
Imports LanraNix.TaxSoftware.ViewModel.Interfaces.FederalBaseForm
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model.Form
Imports LanraNix.TaxSoftware.ViewModel.FormVM
Imports LanraNix.Utilities

Namespace Validation.FormValidation
	''' <summary>
	''' Holds the W-2c rules on top of ValidatorBase; all three public members write into the same
	''' RetErrors collection that Valid and ValidImport hand back.
	''' </summary>
	Public Class W2CValidator : Inherits ValidatorBase

		''' <summary>
		''' Full check for one W-2c: the payer of the current recipient, then the recipient, then
		''' the form boxes. The returned dictionary holds entries from all three stages, because
		''' each stage adds to RetErrors rather than replacing it.
		''' </summary>
		Public Function Valid(ByRef formVm As IrsFormW2CVM) As Dictionary(Of String, String)
			ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
			ValidRecipient(formVm.CurrRecipientVm, Nothing)
			ValidForm(formVm)
			Return RetErrors
		End Function

		''' <summary>
		''' Returns nothing. Its outcome is the entries added to RetErrors plus the rewritten
		''' amount, state, code and Box 14 properties on formVm. Every rule runs even after an
		''' earlier one has failed.
		''' </summary>
		Public Sub ValidForm(ByRef formVm As IrsFormW2CVM)

			'Convert all amount placed in
			formVm.WagesReported = CheckAmtField(formVm.WagesReported, "PRE_BOX1", True)
			' Each box is normalized under a PRE_ tag for the previously reported column or a
			' CORR_ tag for the corrected column. The result is assigned back to the same
			' property, so every later check in this method reads the value returned here, not the
			' raw entry.
			formVm.WagesCorrect = CheckAmtField(formVm.WagesCorrect, "CORR_BOX1", True)
			formVm.FederalTaxReported = CheckAmtField(formVm.FederalTaxReported, "PRE_BOX2", True)
			formVm.FederalTaxCorrect = CheckAmtField(formVm.FederalTaxCorrect, "CORR_BOX2", True)
			formVm.SSwagesReported = CheckAmtField(formVm.SSwagesReported, "PRE_BOX3", True)
			formVm.SSwagesCorrect = CheckAmtField(formVm.SSwagesCorrect, "CORR_BOX3", True)
			formVm.SStaxReported = CheckAmtField(formVm.SStaxReported, "PRE_BOX4", True)
			formVm.SStaxCorrect = CheckAmtField(formVm.SStaxCorrect, "CORR_BOX4", True)
			formVm.MedicareWagesReported = CheckAmtField(formVm.MedicareWagesReported, "PRE_BOX5", True)
			formVm.MedicareWagesCorrect = CheckAmtField(formVm.MedicareWagesCorrect, "CORR_BOX5", True)
			formVm.MedicareTaxReported = CheckAmtField(formVm.MedicareTaxReported, "PRE_BOX6", True)
			formVm.MedicareTaxCorrect = CheckAmtField(formVm.MedicareTaxCorrect, "CORR_BOX6", True)
			formVm.SStipsReported = CheckAmtField(formVm.SStipsReported, "PRE_BOX7", True)
			formVm.SStipsCorrect = CheckAmtField(formVm.SStipsCorrect, "CORR_BOX7", True)
			formVm.AllocatedTipsReported = CheckAmtField(formVm.AllocatedTipsReported, "PRE_BOX8", True)
			formVm.AllocatedTipsCorrect = CheckAmtField(formVm.AllocatedTipsCorrect, "CORR_BOX8", True)
			formVm.DependentCareReported = CheckAmtField(formVm.DependentCareReported, "PRE_BOX10", True)
			formVm.DependentCareCorrect = CheckAmtField(formVm.DependentCareCorrect, "CORR_BOX10", True)
			formVm.NonqualifiedPlansReported = CheckAmtField(formVm.NonqualifiedPlansReported, "PRE_BOX11", True)
			formVm.NonqualifiedPlansCorrect = CheckAmtField(formVm.NonqualifiedPlansCorrect, "CORR_BOX11", True)
			formVm.ReportedAmtA = CheckAmtField(formVm.ReportedAmtA, "PRE_AMT12A", True)
			formVm.CorrectAmtA = CheckAmtField(formVm.CorrectAmtA, "CORR_AMT12A", True)
			formVm.ReportedAmtB = CheckAmtField(formVm.ReportedAmtB, "PRE_AMT12B", True)
			formVm.CorrectAmtB = CheckAmtField(formVm.CorrectAmtB, "CORR_AMT12B", True)
			formVm.ReportedAmtC = CheckAmtField(formVm.ReportedAmtC, "PRE_AMT12C", True)
			formVm.CorrectAmtC = CheckAmtField(formVm.CorrectAmtC, "CORR_AMT12C", True)
			formVm.ReportedAmtD = CheckAmtField(formVm.ReportedAmtD, "PRE_AMT12D", True)
			formVm.CorrectAmtD = CheckAmtField(formVm.CorrectAmtD, "CORR_AMT12D", True)
			' State and local amounts come in two sets, suffix 1 and suffix 2. The same numbering
			' is used in the paired checks and the database state lookups further down.
			formVm.AmtStateWages1Reported = CheckAmtField(formVm.AmtStateWages1Reported, "PRE_ST_WAGE1", True)
			formVm.AmtStateWages1Correct = CheckAmtField(formVm.AmtStateWages1Correct, "CORR_ST_WAGE1", True)
			formVm.AmtStateTax1Reported = CheckAmtField(formVm.AmtStateTax1Reported, "PRE_ST_TAX1", True)
			formVm.AmtStateTax1Correct = CheckAmtField(formVm.AmtStateTax1Correct, "CORR_ST_TAX1", True)
			formVm.AmtLocalWages1Reported = CheckAmtField(formVm.AmtLocalWages1Reported, "PRE_LC_WAGE1", True)
			formVm.AmtLocalWages1Correct = CheckAmtField(formVm.AmtLocalWages1Correct, "CORR_LC_WAGE1", True)
			formVm.AmtLocalTax1Reported = CheckAmtField(formVm.AmtLocalTax1Reported, "PRE_LC_TAX1", True)
			formVm.AmtLocalTax1Correct = CheckAmtField(formVm.AmtLocalTax1Correct, "CORR_LC_TAX1", True)
			formVm.AmtStateWages2Reported = CheckAmtField(formVm.AmtStateWages2Reported, "PRE_ST_WAGE2", True)
			formVm.AmtStateWages2Correct = CheckAmtField(formVm.AmtStateWages2Correct, "CORR_ST_WAGE2", True)
			formVm.AmtStateTax2Reported = CheckAmtField(formVm.AmtStateTax2Reported, "PRE_ST_TAX2", True)
			formVm.AmtStateTax2Correct = CheckAmtField(formVm.AmtStateTax2Correct, "CORR_ST_TAX2", True)
			formVm.AmtLocalWages2Reported = CheckAmtField(formVm.AmtLocalWages2Reported, "PRE_LC_WAGE2", True)
			formVm.AmtLocalWages2Correct = CheckAmtField(formVm.AmtLocalWages2Correct, "CORR_LC_WAGE2", True)
			formVm.AmtLocalTax2Reported = CheckAmtField(formVm.AmtLocalTax2Reported, "PRE_LC_TAX2", True)
			formVm.AmtLocalTax2Correct = CheckAmtField(formVm.AmtLocalTax2Correct, "CORR_LC_TAX2", True)
			' State IDs and locality names go through CheckStateField and the state code lines
			' through CheckINTField, each with its own PRE_ or CORR_ tag.
			formVm.StateId1Reported = CheckStateField(formVm.StateId1Reported, "PRE_STATE1")
			formVm.StateId1Correct = CheckStateField(formVm.StateId1Correct, "CORR_STATE1")
			formVm.StateId2Reported = CheckStateField(formVm.StateId2Reported, "PRE_STATE2")
			formVm.StateId2Correct = CheckStateField(formVm.StateId2Correct, "CORR_STATE2")
			formVm.StateCode1Reported = CheckINTField(formVm.StateCode1Reported, "PRE_ST_ID1")
			formVm.StateCode1Correct = CheckINTField(formVm.StateCode1Correct, "CORR_ST_ID1")
			formVm.StateCode2Reported = CheckINTField(formVm.StateCode2Reported, "PRE_ST_ID2")
			formVm.StateCode2Correct = CheckINTField(formVm.StateCode2Correct, "CORR_ST_ID2")
			formVm.LocalityName1Reported = CheckStateField(formVm.LocalityName1Reported, "PRE_LC_NAME1")
			formVm.LocalityName1Correct = CheckStateField(formVm.LocalityName1Correct, "CORR_LC_NAME1")
			formVm.LocalityName2Reported = CheckStateField(formVm.LocalityName2Reported, "PRE_LC_NAME2")
			formVm.LocalityName2Correct = CheckStateField(formVm.LocalityName2Correct, "CORR_LC_NAME2")
			' The six Box 14 lines are normalized here. Later sums count only the corrected lines
			' that pass IsNumeric.
			formVm.OtherLine1Reported = CheckW2OtherField(formVm.OtherLine1Reported, "PRE_BOX14_1")
			formVm.OtherLine2Reported = CheckW2OtherField(formVm.OtherLine2Reported, "PRE_BOX14_2")
			formVm.OtherLine3Reported = CheckW2OtherField(formVm.OtherLine3Reported, "PRE_BOX14_3")
			formVm.OtherLine1Correct = CheckW2OtherField(formVm.OtherLine1Correct, "CORR_BOX14_1")
			formVm.OtherLine2Correct = CheckW2OtherField(formVm.OtherLine2Correct, "CORR_BOX14_2")
			formVm.OtherLine3Correct = CheckW2OtherField(formVm.OtherLine3Correct, "CORR_BOX14_3")


			Dim year As Integer
			' A blank or non-numeric Box c fails TryParse and is flagged, as is a year before 1990
			' or after the tax year.
			If Not Integer.TryParse(formVm.YearCorrected, year) OrElse year < 1990 OrElse year > BaseVm.SoftwareTaxYear Then
				RetErrors.Add("Validation YearCorrecter|Year", "Box c must be after 1900 and cannot be greater than current year.")
			End If
			' The three prefix checks below reuse this exact key. They only fire on a value
			' matching the dashed pattern, which an empty value cannot, and their prefixes exclude
			' each other, so at most one entry lands under this key.
			If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
				RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Recipient's SSN can't be empty.")
			End If
			' The pattern is not anchored, so any TaxId containing three digits, dash, two digits,
			' dash, four digits passes the first test. For example, 912-34-5678 matches and starts
			' with 9, so it is reported as invalid.
			If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9") AndAlso formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then

				RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Recipient's SSN is invalid.")

			End If
			' Same shape test, rejecting numbers that begin with 666. For example, 666-12-3456 is
			' flagged.
			If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("666") AndAlso formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then

				RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Recipient's SSN is invalid.")

			End If

			' A number beginning with 000 is flagged, such as 000-12-3456. The exact value
			' 000-00-0000 is the one case this test lets through.
			If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("000") AndAlso formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then

				RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Recipient's SSN is invalid.")

			End If

			' Only the last name is required here. Null and empty are treated alike.
			If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then

				RetErrors.Add("Validation EmployeeLastName|LASTNAME", "Recipient's Last Name is required.")

			End If

			' Looks up the second state line by calling the GetState stored procedure on the
			' TaxSoftwareConnection connection string, with the code upper-cased. A table with no
			' rows means the code is unknown. The lookup runs even when the code is blank.
			Dim params1 As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@StateCode", formVm.StateCode2Reported.ToUpper)}

			Dim dsStateDetails1 = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", params1)

			Dim params2 As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@StateCode", formVm.StateCode2Correct.ToUpper)}

			Dim dsStateDetails2 = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", params2)

			' The block is skipped only when both result tables are Nothing. Inside it, a blank
			' code is never flagged. For example, Reported "ZZ" with zero rows adds "State 'ZZ' is
			' invalid.", quoting the code as typed rather than upper-cased, while a blank Correct
			' adds nothing.
			If Not (dsStateDetails1.Tables(0) Is Nothing And dsStateDetails2.Tables(0) Is Nothing) Then

				If dsStateDetails1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Reported) Then
					RetErrors.Add("Valid PRE_STATE2|PRE_STATE2", "State '" & formVm.StateCode2Reported & "' is invalid.")
				End If

				If dsStateDetails2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Correct) Then
					RetErrors.Add("Valid CORR_STATE2|CORR_STATE2", "State '" & formVm.StateCode2Correct & "' is invalid.")
				End If
			End If

			' Same two lookups and rules for the first state line, giving four GetState calls per
			' ValidForm run.
			Dim params11 As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@StateCode", formVm.StateCode1Reported.ToUpper)}

			Dim dsStateDetails3 = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", params11)

			Dim params22 As SqlClient.SqlParameter() = {New SqlClient.SqlParameter("@StateCode", formVm.StateCode1Correct.ToUpper)}

			Dim dsStateDetails4 = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", params22)

			If Not (dsStateDetails3.Tables(0) Is Nothing And dsStateDetails4.Tables(0) Is Nothing) Then

				If dsStateDetails3.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Reported) Then
					RetErrors.Add("Valid PRE_STATE1|PRE_STATE1", "State '" & formVm.StateCode1Reported & "' is invalid.")
				End If

				If dsStateDetails4.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Correct) Then
					RetErrors.Add("Valid CORR_STATE1|CORR_STATE1", "State '" & formVm.StateCode1Correct & "' is invalid.")
				End If
			End If

			' Error 21
			If Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn Then
				' Applies only when the payer's TIN is not marked as an SSN. If both kinds are
				' blank, a single combined entry is added instead of two separate ones. In the
				' Else branch at least one kind is filled, so at most one of the two entries below
				' fires.
				If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) AndAlso String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
					RetErrors.Add("Validation BothKind|TIN", "Kind of Payer and Kind of Employer are required.")
				Else
					' Error 29
					If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
						RetErrors.Add("Validation EmployerKind|TIN", "'Kind of Payer' is required.")
					End If
					' Error 30
					If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) Then
						RetErrors.Add("Validation EmployeeKind|TIN", "'Kind of Employer' is required.")
					End If
				End If
			End If 'Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn 
			' Runs whatever IsTaxIdSsn says. Any payer TaxId containing the dashed SSN layout is
			' rejected, for example 123-45-6789, while a value in another layout passes this test.
			If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
				RetErrors.Add("Validation EmployerSSN same as TIN|TIN", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a W-2 form.")
			End If

			' The employer's state, the recipient's country and the recipient's state are read
			' once. The territory rules below compare them as stored.
			Dim EmployerstateCode As String = formVm.CurrRecipientVm.ParentFilerVm.EntityAddress.StateOrProvince

			Dim countryCode As String = formVm.CurrRecipientVm.EntityAddress.CountryCode
			Dim RecipientStateCode As String = formVm.CurrRecipientVm.EntityAddress.StateOrProvince

			' Equals is case-sensitive here, so only upper-case VG or VI trips this rule. The US
			' test below lowers the case first.
			If (countryCode.Equals("VG") Or countryCode.Equals("VI")) Then
				' 134 - CountryCodePublicationCodeMustBeUS - Form W-2 cannot be filed with these countries
				RetErrors.Add("Validation EmployeeCountry VG and VI|ZIP", "Form W-2 cannot be filed with these countries: Virgin Islands British.")
			End If

			' The employer's state is checked only when the recipient's country is US, in any
			' letter case. The employer state codes themselves must match exactly in upper case:
			' GU, PR, MP, VI or AS each add their own keyed entry.
			If formVm.CurrRecipientVm.EntityAddress.CountryCode.ToLower = "us" Then

				If EmployerstateCode.Equals("GU") Then
					' 301 - StateCodeCantBeGU - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
					RetErrors.Add("Validation EmployerState GU|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf EmployerstateCode.Equals("PR") Then
					' 305 - StateCodeCantBePR - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
					RetErrors.Add("Validation EmployerState PR|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf EmployerstateCode.Equals("MP") Then
					' 306 - StateCodeCantBeMP  - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
					RetErrors.Add("Validation EmployerState MP|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf EmployerstateCode.Equals("VI") Then
					' 307 - StateCodeCantBeVI - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
					RetErrors.Add("Validation EmployerState VI|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				ElseIf EmployerstateCode.Equals("AS") Then
					' 308 - StateCode can NOT be AS
					RetErrors.Add("Validation EmployerState AS|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
				End If
			End If

			' Unlike the employer block, the recipient's state is tested whatever the recipient's
			' country is. Each territory code gets a distinct key, so at most one of these entries
			' is added.
			If RecipientStateCode.Equals("GU") Then
				' 301 - StateCodeCantBeGU - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
				RetErrors.Add("Validation EmployeeState GU|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
			ElseIf RecipientStateCode.Equals("PR") Then
				' 305 - StateCodeCantBePR - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
				RetErrors.Add("Validation EmployeeState PR|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
			ElseIf RecipientStateCode.Equals("MP") Then
				' 306 - StateCodeCantBeMP  - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
				RetErrors.Add("Validation EmployeeState MP|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
			ElseIf RecipientStateCode.Equals("VI") Then
				' 307 - StateCodeCantBeVI - Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.
				RetErrors.Add("Validation EmployeeState VI|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
			ElseIf RecipientStateCode.Equals("AS") Then
				' 308 - StateCode can NOT be AS
				RetErrors.Add("Validation EmployeeState AS|ZIP", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
			End If

			' Blank boxes count as 0 because Val returns 0 for an empty string. For example, box 3
			' of 120000 plus box 7 of 8000 gives 128000, which is above 127200.0 and is flagged on
			' PRE_BOX3.
			If Val(formVm.SSwagesReported) + Val(formVm.SStipsReported) > 127200.0 Then
				RetErrors.Add("Validation Box 3 and 7 Reported|PRE_BOX3", "Social Security Wage (Previously Reported Box 3) + Social Security Tips (Previously Reported Box 7) must not be more than $127,200.00.")
			End If


			' Same cap on the corrected column, keyed to CORR_BOX3, so both columns can be flagged
			' in one run.
			If Val(formVm.SSwagesCorrect) + Val(formVm.SStipsCorrect) > 127200.0 Then
				RetErrors.Add("Validation Box 3 and 7 Correct|CORR_BOX3", "Social Security Wage (Corrected Box 3) + Social Security Tips (Corrected Box 7) must not be more than $127,200.00.")
			End If

			' Box 4 is capped per column on its own, with no link to the wage boxes. A value of
			' exactly 7886.40 passes.
			If Val(formVm.SStaxReported) > 7886.40 Then
				RetErrors.Add("Validation Box 4PRE|PRE_BOX4", "Social Security Tax withheld (Reported Box 4) cannot exceed $7,886.40.")
			End If

			If Val(formVm.SStaxCorrect) > 7886.40 Then
				RetErrors.Add("Validation Box 4CORR|CORR_BOX4", "Social Security Tax withheld (Correct Box 4) cannot exceed $7,886.40.")
			End If

			' Fires only when boxes 3, 5 and 7 are all filled. For example, box 5 of 50000 against
			' 45000 plus 6000 = 51000 is flagged. If any of the three is blank, the comparison is
			' ignored.
			If Val(formVm.MedicareWagesReported) < (Val(formVm.SSwagesReported) + Val(formVm.SStipsReported)) AndAlso Not (String.IsNullOrEmpty(formVm.SSwagesReported) Or String.IsNullOrEmpty(formVm.SStipsReported) Or String.IsNullOrEmpty(formVm.MedicareWagesReported)) Then
				RetErrors.Add("Validation Box 5, 3 and 7PRE|PRE_BOX5", "Medicare wages and tips (Previously Reported Box 5) must be greater than Social Security Wage (Previously Reported Box 3) and Social Security Tips (Previously Reported Box 7).")
			End If

			' The corrected column follows the same rule. Equal sums pass, because the test is
			' strictly less than.
			If Val(formVm.MedicareWagesCorrect) < (Val(formVm.SSwagesCorrect) + Val(formVm.SStipsCorrect)) AndAlso Not (String.IsNullOrEmpty(formVm.SSwagesCorrect) Or String.IsNullOrEmpty(formVm.SStipsCorrect) Or String.IsNullOrEmpty(formVm.MedicareWagesCorrect)) Then
				RetErrors.Add("Validation Box 5, 3 and 7CORR|CORR_BOX5", "Medicare wages and tips (Corrected Box 5) must be greater than Social Security Wage (Corrected Box 3) and Social Security Tips (Corrected Box 7).")
			End If

			'Error 44
			If formVm.IsCorrectedNameOrSSN = False AndAlso ((Val(formVm.WagesReported) + Val(formVm.FederalTaxReported) + Val(formVm.SSwagesReported) + Val(formVm.SStaxReported) + Val(formVm.MedicareWagesReported) + Val(formVm.MedicareTaxReported)) = 0) Then
				RetErrors.Add("Validation Box 1-6|PRE_BOX11", "At least one of Previously Reported Boxes(Box 1, Box 2, Box 3, Box 4, Box5 and Box 6) should have a value greater than $0.")
			End If

			' The values are compared with Val, so "500" and "500.00" count as equal and are
			' flagged. The guard stops a blank reported box from matching a blank corrected box,
			' since both read as 0. A reported "0" with a blank corrected box is still flagged.
			If Val(formVm.WagesReported) = Val(formVm.WagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.WagesReported) Then
				RetErrors.Add("Validation Box 1 equal|PRE_BOX1", "Previously Reported Box 1 cannot be equal Corrected Box 1.")
			End If

			If Val(formVm.FederalTaxReported) = Val(formVm.FederalTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxReported) Then
				RetErrors.Add("Validation Box 2 equal|PRE_BOX2", "Previously Reported Box 2 cannot be equal Corrected Box 2.")
			End If

			If Val(formVm.SSwagesReported) = Val(formVm.SSwagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesReported) Then
				RetErrors.Add("Validation Box 3 equal|PRE_BOX3", "Previously Reported Box 3 cannot be equal Corrected Box 3.")
			End If

			If Val(formVm.SStaxReported) = Val(formVm.SStaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStaxReported) Then
				RetErrors.Add("Validation Box 4 equal|PRE_BOX4", "Previously Reported Box 4 cannot be equal Corrected Box 4.")
			End If

			If Val(formVm.MedicareWagesReported) = Val(formVm.MedicareWagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesReported) Then
				RetErrors.Add("Validation Box 5 equal|PRE_BOX5", "Previously Reported Box 5 cannot be equal Corrected Box 5.")
			End If

			If Val(formVm.MedicareTaxReported) = Val(formVm.MedicareTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxReported) Then
				RetErrors.Add("Validation Box 6 equal|PRE_BOX6", "Previously Reported Box 6 cannot be equal Corrected Box 6.")
			End If

			If Val(formVm.SStipsReported) = Val(formVm.SStipsCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStipsReported) Then
				RetErrors.Add("Validation Box 7 equal|PRE_BOX7", "Previously Reported Box 7 cannot be equal Corrected Box 7.")
			End If

			If Val(formVm.AllocatedTipsReported) = Val(formVm.AllocatedTipsCorrect) AndAlso Not String.IsNullOrEmpty(formVm.AllocatedTipsReported) Then
				RetErrors.Add("Validation Box 8 equal|PRE_BOX8", "Previously Reported Box 8 cannot be equal Corrected Box 8.")
			End If

			If Val(formVm.DependentCareReported) = Val(formVm.DependentCareCorrect) AndAlso Not String.IsNullOrEmpty(formVm.DependentCareReported) Then
				RetErrors.Add("Validation Box 10 equal|PRE_BOX10", "Previously Reported Box 10 cannot be equal Corrected Box 10.")
			End If

			If Val(formVm.NonqualifiedPlansReported) = Val(formVm.NonqualifiedPlansCorrect) AndAlso Not String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) Then
				RetErrors.Add("Validation Box 11 equal|PRE_BOX11", "Previously Reported Box 11 cannot be equal Corrected Box 11.")
			End If

			' The Box 12 amounts follow the same equality rule. Their keys carry the tags shown
			' here.
			If Val(formVm.ReportedAmtA) = Val(formVm.CorrectAmtA) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtA) Then
				RetErrors.Add("Validation Box 12a equal|PRE_BOX12A", "Previously Reported Box 12a cannot be equal Corrected Box 12a.")
			End If

			If Val(formVm.ReportedAmtB) = Val(formVm.CorrectAmtB) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtB) Then
				RetErrors.Add("Validation Box 12b equal|PRE_BOX12B", "Previously Reported Box 12b cannot be equal Corrected Box 12b.")
			End If

			If Val(formVm.ReportedAmtC) = Val(formVm.CorrectAmtC) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtC) Then
				RetErrors.Add("Validation Box 12c equal|PRE_BOX12C", "Previously Reported Box 12c cannot be equal Corrected Box 12c.")
			End If

			If Val(formVm.ReportedAmtD) = Val(formVm.CorrectAmtD) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtD) Then
				RetErrors.Add("Validation Box 12d equal|PRE_BOX12D", "Previously Reported Box 12d cannot be equal Corrected Box 12d.")
			End If

			' The state and local amounts, two sets each, repeat the equality rule with their own
			' PRE_ tags.
			If Val(formVm.AmtStateWages1Reported) = Val(formVm.AmtStateWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported) Then
				RetErrors.Add("Validation Box 16_1 equal|PRE_ST_WAGE1", "Previously Reported Box 16_1 cannot be equal Corrected Box 16_1.")
			End If

			If Val(formVm.AmtStateWages2Reported) = Val(formVm.AmtStateWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages2Reported) Then
				RetErrors.Add("Validation Box 16_2 equal|PRE_ST_WAGE2", "Previously Reported Box 16_2 cannot be equal Corrected Box 16_2.")
			End If

			If Val(formVm.AmtStateTax1Reported) = Val(formVm.AmtStateTax1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax1Reported) Then
				RetErrors.Add("Validation Box 17_1 equal|PRE_ST_TAX1", "Previously Reported Box 17_1 cannot be equal Corrected Box 17_1.")
			End If

			If Val(formVm.AmtStateTax2Reported) = Val(formVm.AmtStateTax2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax2Reported) Then
				RetErrors.Add("Validation Box 17_2 equal|PRE_ST_TAX2", "Previously Reported Box 17_2 cannot be equal Corrected Box 17_2.")
			End If

			If Val(formVm.AmtLocalWages1Reported) = Val(formVm.AmtLocalWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) Then
				RetErrors.Add("Validation Box 18_1 equal|PRE_LC_WAGE1", "Previously Reported Box 18_1 cannot be equal Corrected Box 18_1.")
			End If

			If Val(formVm.AmtLocalWages2Reported) = Val(formVm.AmtLocalWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) Then
				RetErrors.Add("Validation Box 18_2 equal|PRE_LC_WAGE2", "Previously Reported Box 18_2 cannot be equal Corrected Box 18_2.")
			End If

			If Val(formVm.AmtLocalTax1Reported) = Val(formVm.AmtLocalTax1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) Then
				RetErrors.Add("Validation Box 19_1 equal|PRE_LC_TAX1", "Previously Reported Box 19_1 cannot be equal Corrected Box 19_1.")
			End If

			If Val(formVm.AmtLocalTax2Reported) = Val(formVm.AmtLocalTax2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) Then
				RetErrors.Add("Validation Box 19_2 equal|PRE_LC_TAX2", "Previously Reported Box 19_2 cannot be equal Corrected Box 19_2.")
			End If

			' Adds up the corrected Box 14 lines. A line that is blank or fails IsNumeric adds
			' nothing, so Double.Parse only sees values IsNumeric accepted.
			Dim otherCorrrect As Double = 0
			If (IsNumeric(formVm.OtherLine1Correct)) Then otherCorrrect += Double.Parse(formVm.OtherLine1Correct)
			If (IsNumeric(formVm.OtherLine2Correct)) Then otherCorrrect += Double.Parse(formVm.OtherLine2Correct)
			If (IsNumeric(formVm.OtherLine3Correct)) Then otherCorrrect += Double.Parse(formVm.OtherLine3Correct)

			' Both Box 1 and Box 2 corrected must be filled before the comparison. For example,
			' wages 1000 plus Box 14 of 200 gives 1200, and a Box 2 of 1300 exceeds it and is
			' flagged on CORR_BOX2.
			If (Not String.IsNullOrEmpty(formVm.WagesCorrect) And Not String.IsNullOrEmpty(formVm.FederalTaxCorrect)) Then
				If Double.Parse(formVm.WagesCorrect) + otherCorrrect < Double.Parse(formVm.FederalTaxCorrect) Then
					If Not String.IsNullOrEmpty(formVm.WagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
						RetErrors.Add("Validation Box 1 and 2 blank|CORR_BOX2", "Amounts in Box 2 Correct Information cannot be larger than amounts in Box 1 Correct + Box 14 Correct Information.")
					End If
				End If
			End If

			' The Val comparison comes first. A blank wage box reads as 0 and would be lower than
			' any tax, so the inner test only reports when both boxes are filled.
			If Val(formVm.SSwagesCorrect) < Val(formVm.SStaxCorrect) Then
				If Not String.IsNullOrEmpty(formVm.SSwagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStaxCorrect) Then
					RetErrors.Add("Validation Box 3 and 4 blank|CORR_BOX4", "Amounts in Box 4 Correct Information cannot be larger than amounts in Box 3 Correct Information.")
				End If
			End If

			' Same pattern for Medicare. For example, box 5 of 100 with box 6 of 150 is flagged on
			' CORR_BOX6, while box 5 left blank is not.
			If Val(formVm.MedicareWagesCorrect) < Val(formVm.MedicareTaxCorrect) Then
				If Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
					RetErrors.Add("Validation Box 5 and 6 blank|CORR_BOX6", "Amounts in Box 6 Correct Information cannot be larger than amounts in Box 5 Correct Information.")
				End If
			End If
			' The same Box 14 corrected total is recomputed for the state tax limits below. Only
			' numeric lines count.
			Dim box14Total As Double = 0
			If IsNumeric(formVm.OtherLine1Correct) Then box14Total += Double.Parse(formVm.OtherLine1Correct)
			If IsNumeric(formVm.OtherLine2Correct) Then box14Total += Double.Parse(formVm.OtherLine2Correct)
			If IsNumeric(formVm.OtherLine3Correct) Then box14Total += Double.Parse(formVm.OtherLine3Correct)

			' The check needs a filled state tax and state wages that are not 0. For example,
			' wages 5000, Box 14 total 0 and tax 5200 is flagged. Wages left blank read as 0, so
			' the check is skipped entirely.
			If Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) AndAlso Val(formVm.AmtStateWages1Correct) <> 0 AndAlso Val(formVm.AmtStateTax1Correct) > Val(formVm.AmtStateWages1Correct) + box14Total Then
				RetErrors.Add("Validation Box 16a and Box 17a|CORR_ST_TAX1", "Amounts in Box 17_1 Correct Information cannot be larger than amounts in Box 16_1 + Box14 Correct Information.")
			End If

			' The second state line gets the same rule, adding the same Box 14 total.
			If Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) AndAlso Val(formVm.AmtStateWages2Correct) <> 0 AndAlso Val(formVm.AmtStateTax2Correct) > Val(formVm.AmtStateWages2Correct) + box14Total Then
				RetErrors.Add("Validation Box 16b and Box 17b|CORR_ST_TAX2", "Amounts in Box 17_2 Correct Information cannot be larger than amounts in Box 16_2 + Box14 Correct Information.")
			End If


			' The local limits do not add Box 14. Tax above wages is flagged only when both
			' corrected boxes are filled, for example wages 300 with tax 400.
			If Val(formVm.AmtLocalWages1Correct) < Val(formVm.AmtLocalTax1Correct) Then
				If Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) Then
					RetErrors.Add("Validation Box 18 and 19 blank|CORR_LC_TAX1", "Amounts in Box 19_1 Correct Information cannot be larger than amounts in Box 18_1 Correct Information.")
				End If
			End If

			If Val(formVm.AmtLocalWages2Correct) < Val(formVm.AmtLocalTax2Correct) Then
				If Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) Then
					RetErrors.Add("Validation Box 18 and 19 blank2|CORR_LC_TAX2", "Amounts in Box 19_2 Correct Information cannot be larger than amounts in Box 18_2 Correct Information.")
				End If
			End If


			' In this direction, a filled previously reported box needs a filled corrected box,
			' and the entry goes on the CORR_ tag. Only boxes 1 through 7 get this direction.
			If Not String.IsNullOrEmpty(formVm.WagesReported) AndAlso String.IsNullOrEmpty(formVm.WagesCorrect) Then
				RetErrors.Add("Validation Box 1 blank|CORR_BOX1", "When Previously Reported Box 1 have a value, its associated Corrected Box 1 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
				RetErrors.Add("Validation Box 2 blank|CORR_BOX2", "When Previously Reported Box 2 have a value, its associated Corrected Box 2 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso String.IsNullOrEmpty(formVm.SSwagesCorrect) Then
				RetErrors.Add("Validation Box 3 blank|CORR_BOX3", "When Previously Reported Box 3 have a value, its associated Corrected Box 3 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.SStaxReported) AndAlso String.IsNullOrEmpty(formVm.SStaxCorrect) Then
				RetErrors.Add("Validation Box 4 blank|CORR_BOX4", "When Previously Reported Box 4 have a value, its associated Corrected Box 4 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso String.IsNullOrEmpty(formVm.MedicareWagesCorrect) Then
				RetErrors.Add("Validation Box 5 blank|CORR_BOX5", "When Previously Reported Box 5 have a value, its associated Corrected Box 5 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
				RetErrors.Add("Validation Box 6 blank|CORR_BOX6", "When Previously Reported Box 6 have a value, its associated Corrected Box 6 cannot be blank.")

			End If

			If Not String.IsNullOrEmpty(formVm.SStipsReported) AndAlso String.IsNullOrEmpty(formVm.SStipsCorrect) Then
				RetErrors.Add("Validation Box 7 blank|CORR_BOX7", "When Previously Reported Box 7 have a value, its associated Corrected Box 7 cannot be blank.")

			End If

			'xml validations

			If String.IsNullOrEmpty(formVm.WagesReported) AndAlso Not String.IsNullOrEmpty(formVm.WagesCorrect) Then
				' This is the reverse direction: a corrected value with a blank previously
				' reported value is flagged on the PRE_ tag. Together with the checks above, boxes
				' 1 through 7 must be filled in both columns or in neither. From box 8 on, only
				' this reverse direction applies.
				RetErrors.Add("Validation Box 1 PREblank|PRE_BOX1", "When Corrected Box 1 have a value, its associated Previously Reported Box 1 is blank, Corrected Box 1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
				RetErrors.Add("Validation Box 2 PREblank|PRE_BOX2", "When Corrected Box 2 have a value, its associated Previously Reported Box 2 is blank, Corrected Box 2 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesCorrect) Then
				RetErrors.Add("Validation Box 3 PREblank|PRE_BOX3", "When Corrected Box 3 have a value, its associated Previously Reported Box 3 is blank, Corrected Box 3 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.SStaxReported) AndAlso Not String.IsNullOrEmpty(formVm.SStaxCorrect) Then
				RetErrors.Add("Validation Box 4 PREblank|PRE_BOX4", "When Corrected Box 4 have a value, its associated Previously Reported Box 4 is blank, Corrected Box 4 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) Then
				RetErrors.Add("Validation Box 5 PREblank|PRE_BOX5", "When Corrected Box 5 have a value, its associated Previously Reported Box 5 is blank, Corrected Box 5 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
				RetErrors.Add("Validation Box 6 PREblank|PRE_BOX6", "When Corrected Box 6 have a value, its associated Previously Reported Box 6 is blank, Corrected Box 6 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.SStipsReported) AndAlso Not String.IsNullOrEmpty(formVm.SStipsCorrect) Then
				RetErrors.Add("Validation Box 7 PREblank|PRE_BOX7", "When Corrected Box 7 have a value, its associated Previously Reported Box 7 is blank, Corrected Box 7 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.AllocatedTipsReported) AndAlso Not String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) Then
				RetErrors.Add("Validation Box 8 PREblank|PRE_BOX8", "When Corrected Box 8 have a value, its associated Previously Reported Box 8 is blank, Corrected Box 8 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.DependentCareReported) AndAlso Not String.IsNullOrEmpty(formVm.DependentCareCorrect) Then
				RetErrors.Add("Validation Box 10 PREblank|PRE_BOX10", "When Corrected Box 10 have a value, its associated Previously Reported Box 10 is blank, Corrected Box 10 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) AndAlso Not String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) Then
				RetErrors.Add("Validation Box 11 PREblank|PRE_BOX11", "When Corrected Box 11 have a value, its associated Previously Reported Box 11 is blank, Corrected Box 11 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.ReportedAmtA) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtA) Then
				RetErrors.Add("Validation Box 12a PREblank|PRE_AMT12A", "When Corrected Box 12a have a value, its associated Previously Reported Box 12a is blank, Corrected Box 12a must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.ReportedAmtB) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtB) Then
				RetErrors.Add("Validation Box 12b PREblank|PRE_AMT12B", "When Corrected Box 12b have a value, its associated Previously Reported Box 12b is blank, Corrected Box 12b must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.ReportedAmtC) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtC) Then
				RetErrors.Add("Validation Box 12c PREblank|PRE_AMT12C", "When Corrected Box 12c have a value, its associated Previously Reported Box 12c is blank, Corrected Box 12c must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.ReportedAmtD) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtD) Then
				RetErrors.Add("Validation Box 12d PREblank|PRE_AMT12D", "When Corrected Box 12d have a value, its associated Previously Reported Box 12d is blank, Corrected Box 12d must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.AmtStateWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct) Then
				RetErrors.Add("Validation Box 16_1 PREblank|PRE_ST_WAGE1", "When Corrected Box 16_1 have a value, its associated Previously Reported Box 16_1 is blank, Corrected Box 16_1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.AmtStateTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) Then
				RetErrors.Add("Validation Box 17_1 PREblank|PRE_ST_TAX1", "When Corrected Box 17_1 have a value, its associated Previously Reported Box 17_1 is blank, Corrected Box 17_1 must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) Then
				RetErrors.Add("Validation Box 18_1 PREblank|PRE_LC_WAGE1", "When Corrected Box 18_1 have a value, its associated Previously Reported Box 18_1 is blank, Corrected Box 18_1 must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) Then
				RetErrors.Add("Validation Box 18_2 PREblank|PRE_LC_WAGE2", "When Corrected Box 18_2 have a value, its associated Previously Reported Box 18_2 is blank, Corrected Box 18_2 must be blank.")

			End If
			If String.IsNullOrEmpty(formVm.AmtStateTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) Then
				RetErrors.Add("Validation Box 17_2 PREblank|PRE_ST_TAX2", "When Corrected Box 17_2 have a value, its associated Previously Reported Box 17_2 is blank, Corrected Box 17_2 must be blank.")

			End If
			If String.IsNullOrEmpty(formVm.AmtStateWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct) Then
				RetErrors.Add("Validation Box 16_2 PREblank|PRE_ST_WAGE2", "When Corrected Box 16_2 have a value, its associated Previously Reported Box 16_2 is blank, Corrected Box 16_2 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) Then
				RetErrors.Add("Validation Box 19_1 PREblank|PRE_LC_TAX1", "When Corrected Box 19_1 have a value, its associated Previously Reported Box 19_1 is blank, Corrected Box 19_1 must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) Then
				RetErrors.Add("Validation Box 19_2 PREblank|PRE_LC_TAX2", "When Corrected Box 19_2 have a value, its associated Previously Reported Box 19_2 is blank, Corrected Box 19_2 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.OtherLine1Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine1Correct) Then
				RetErrors.Add("Validation Box 14_1 PREblank|PRE_BOX14_1", "When Corrected Box 14_1 have a value, its associated Previously Reported Box 14_1 is blank, Corrected Box 14_1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.OtherLine2Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine2Correct) Then
				RetErrors.Add("Validation Box 14_2 PREblank|PRE_BOX14_2", "When Corrected Box 14_2 have a value, its associated Previously Reported Box 14_2 is blank, Corrected Box 14_2 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.OtherLine3Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine3Correct) Then
				RetErrors.Add("Validation Box 14_3 PREblank|PRE_BOX14_3", "When Corrected Box 14_3 have a value, its associated Previously Reported Box 14_3 is blank, Corrected Box 14_3 must be blank.")

			End If

			' The state code lines use the PRE_ST_ID tags, matching the CheckINTField calls at the
			' top.
			If String.IsNullOrEmpty(formVm.StateCode1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode1Correct) Then
				RetErrors.Add("Validation Box 15_1 PREblank|PRE_ST_ID1", "When Corrected Box 15a_1 have a value, its associated Previously Reported Box 15a_1 is blank, Corrected Box 15a_1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.StateCode2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode2Correct) Then
				RetErrors.Add("Validation Box 15_2 PREblank|PRE_ST_ID2", "When Corrected Box 15a_2 have a value, its associated Previously Reported Box 15a_2 is blank, Corrected Box 15a_2 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.LocalityName1Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName1Correct) Then
				RetErrors.Add("Validation Box 20_1 PREblank|PRE_LC_NAME1", "When Corrected Box 20_1 have a value, its associated Previously Reported Box 20_1 is blank, Corrected Box 20_1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.LocalityName2Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName2Correct) Then
				RetErrors.Add("Validation Box 20_2 PREblank|PRE_LC_NAME2", "When Corrected Box 20_2 have a value, its associated Previously Reported Box 20_2 is blank, Corrected Box 20_2 must be blank.")

			End If

			' State IDs use the PRE_STATE tags. The Box 15 block below tests the same condition
			' under different keys, so a corrected ID with a blank reported ID adds two entries.
			If String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId1Correct) Then
				RetErrors.Add("Validation Box 15_a1 PREblank|PRE_STATE1", "When Corrected Box 15b_1 have a value, its associated Previously Reported Box 15b_1 is blank, Corrected Box 15b_1 must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId2Correct) Then
				RetErrors.Add("Validation Box 15_a2 PREblank|PRE_STATE2", "When Corrected Box 15b_2 have a value, its associated Previously Reported Box 15b_2 is blank, Corrected Box 15b_2 must be blank.")

			End If

			'Box 12 fields
			If String.IsNullOrEmpty(formVm.ReportedCodeA) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeA) Then
				' Box 12 codes follow the same reverse rule. Whether the code is allowed is
				' checked separately at the end.
				RetErrors.Add("Validation Box 12acode PREblank|PRE_CODE12A", "When Corrected Box 12a Code have a value, its associated Previously Reported Box 12a Code is blank, Corrected Box 12a code must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.ReportedCodeB) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeB) Then
				RetErrors.Add("Validation Box 12bcode PREblank|PRE_CODE12B", "When Corrected Box 12b Code have a value, its associated Previously Reported Box 12b Code is blank, Corrected Box 12b code must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.ReportedCodeC) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeC) Then
				RetErrors.Add("Validation Box 12ccode PREblank|PRE_CODE12C", "When Corrected Box 12c Code have a value, its associated Previously Reported Box 12c Code is blank, Corrected Box 12c code must be blank.")
			End If

			If String.IsNullOrEmpty(formVm.ReportedCodeD) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeD) Then
				RetErrors.Add("Validation Box 12dcode PREblank|PRE_CODE12D", "When Corrected Box 12d Code have a value, its associated Previously Reported Box 12d Code is blank, Corrected Box 12d code must be blank.")
			End If

			'Box 15 fields
			If String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId1Correct) Then
				RetErrors.Add("Validation Box 15_1id PREblank|PRE_STATE1", "When Corrected Box 15_1 ID have a value, its associated Previously Reported Box 15_1 ID is blank, Corrected Box 15_1 ID must be blank.")

			End If

			If String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId2Correct) Then
				RetErrors.Add("Validation Box 15_2id PREblank|PRE_STATE2", "When Corrected Box 15_2 ID have a value, its associated Previously Reported Box 15_2 ID is blank, Corrected Box 15_2 ID must be blank.")

			End If

			' Adds an entry only when the corrected boxes 1 through 7 sum to 0 by Val and the
			' corrected boxes 8 onward sum to more than 0. For example, with boxes 1 to 7 all
			' blank and a corrected Box 12a of 300, the form is flagged on CORR_BOX11.
			If (Val(formVm.WagesCorrect) _
										+ Val(formVm.FederalTaxCorrect) _
										+ Val(formVm.SSwagesCorrect) _
										+ Val(formVm.SStaxCorrect) _
										+ Val(formVm.MedicareWagesCorrect) _
										+ Val(formVm.MedicareTaxCorrect) _
										+ Val(formVm.SStipsCorrect) = 0) AndAlso (
										Val(formVm.AllocatedTipsCorrect) _
										+ Val(formVm.DependentCareCorrect) _
										+ Val(formVm.NonqualifiedPlansCorrect) _
										+ Val(formVm.CorrectAmtA) _
										+ Val(formVm.CorrectAmtB) _
										+ Val(formVm.CorrectAmtC) _
										+ Val(formVm.CorrectAmtD) _
										+ Val(formVm.AmtStateWages1Correct) _
										+ Val(formVm.AmtStateTax1Correct) _
										+ Val(formVm.AmtLocalWages1Correct) _
										+ Val(formVm.AmtLocalTax1Correct) _
										+ Val(formVm.AmtStateWages2Correct) _
										+ Val(formVm.AmtStateTax2Correct) _
										+ Val(formVm.AmtLocalWages2Correct) _
										+ Val(formVm.AmtLocalTax2Correct)) > 0 Then
				RetErrors.Add("Validation Box 8-20|CORR_BOX11", "No correction needs to be sent when only corrrecting boxes 8 -20.")

			End If


			' Builds the list of allowed Box 12 codes from the member names of W2Box12CodesEnum.
			Dim w2Codes As Array = [Enum].GetValues(GetType(W2Box12CodesEnum))
			Dim W2Box12CodesEnumList As New List(Of String)()
			For Each box12 As W2Box12CodesEnum In w2Codes
				' The enum member with value 0 is listed as an empty string, so a blank code is
				' accepted. Every other member is listed under its name.
				If box12 = 0 Then
					W2Box12CodesEnumList.Add("")
				Else
					W2Box12CodesEnumList.Add(box12.ToString())
				End If
			Next
			' The code is upper-cased before lookup, so a lower-case entry matches an upper-case
			' member name. All eight code fields, four reported and four corrected, are tested
			' against the same list.
			If Not W2Box12CodesEnumList.Contains(formVm.ReportedCodeA.ToUpper()) Then ' Box 12 A Error
				RetErrors.Add("Validation CodeA|PRE_CODE12A", "Previously Reported Box 12a Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.ReportedCodeB.ToUpper()) Then ' Box 12 B Error
				RetErrors.Add("Validation CodeB|PRE_CODE12B", "Previously Reported Box 12b Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.ReportedCodeC.ToUpper()) Then ' Box 12 C Error
				RetErrors.Add("Validation CodeC|PRE_CODE12C", "Previously Reported Box 12c Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.ReportedCodeD.ToUpper()) Then ' Box 12 D Error
				RetErrors.Add("Validation CodeD|PRE_CODE12D", "Previously Reported Box 12d Code is invalid.")
			End If
			' The corrected codes use the CORR_CODE tags, so a bad code in each column gets its
			' own entry.
			If Not W2Box12CodesEnumList.Contains(formVm.CorrectCodeA.ToUpper()) Then
				RetErrors.Add("Validation CodeACORR|CORR_CODE12A", "Correct Box 12a Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.CorrectCodeB.ToUpper()) Then
				RetErrors.Add("Validation CodeBCORR|CORR_CODE12B", "Correct Box 12b Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.CorrectCodeC.ToUpper()) Then
				RetErrors.Add("Validation CodeCCORR|CORR_CODE12C", "Correct Box 12c Code is invalid.")
			End If
			If Not W2Box12CodesEnumList.Contains(formVm.CorrectCodeD.ToUpper()) Then
				RetErrors.Add("Validation CodeDCORR|CORR_CODE12D", "Correct Box 12d Code is invalid.")
			End If

		End Sub

		''' <summary>
		''' Skips the payer stage and runs only the recipient and form checks. ValidForm still reads
		''' CurrRecipientVm.ParentFilerVm for the kind fields, the TIN and the address, so that
		''' object must be set before this call.
		''' </summary>
		Public Function ValidImport(ByRef formVm As IrsFormW2CVM) As Dictionary(Of String, String)
			ValidRecipient(formVm.CurrRecipientVm, Nothing)
			ValidForm(formVm)
			Return RetErrors
		End Function

	End Class


End Namespace
