' Validates a W-2C correction form model and records each problem as an entry in RetErrors, keyed
' by a label and, after a bar, the identifier of the form field the message belongs to. Valid runs
' payer, recipient and form checks in that order, while ValidImport skips the payer step and
' passes "w2c" to the recipient check. ValidForm first rewrites every box through helper methods
' and then applies cross-field rules. Those rules cover SSN and name pairing, payer TIN and kind
' fields, state codes looked up in the SQLite database, and territory exclusions. They also cover
' wage and tax ceilings, reported-versus-corrected pairing, and Box 12 codes. This class only adds
' entries to RetErrors and never clears it.
Imports LanraNix.Utilities
Imports System.Text.RegularExpressions
Imports System.Data.SQLite
Imports System.Configuration
Imports LanraNix.TaxSoftware.Enums

Namespace Validation
''' <summary>
''' W-2C rules built on members not declared in this class: RetErrors, the Check* field helpers,
''' ValidPayer, ValidRecipient, BaseVm, HouseHoldWageMinimum and the SocialWages/SocialTax limits.
''' </summary>
Public Class W2CValidator : Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsFormW2CVm) As Dictionary(Of String, String)
        ' The payer is reached through the current recipient's ParentFilerVm, so CurrRecipientVm
        ' and its ParentFilerVm must both be set before calling; ValidForm dereferences the same
        ' chain many times.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
        ValidRecipient(formVm.CurrRecipientVm)
        ' Runs last, so form-level entries are added after any payer and recipient entries in the
        ' same dictionary.
        ValidForm(formVm)
        ' An empty dictionary on return means no rule fired for payer, recipient or form.
        Return RetErrors
    End Function
    ''' <summary>
    ''' Works in two phases. First each box is passed through a helper and the returned value is
    ''' written back to the model, so the model is changed even when errors are found and every
    ''' later rule reads the returned values rather than the raw input. Then the cross-field rules
    ''' run in a fixed order, each adding its own entry to RetErrors.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW2CVm)
        ' Amount boxes go in reported/corrected pairs, PRE_ for the previously reported value and
        ' CORR_ for the corrected one. The True and "W2" arguments are the same for every amount
        ' box.
        formVm.WagesReported = CheckAmtField(formVm.WagesReported, "PRE_BOX1", True, "W2")
        formVm.WagesCorrect = CheckAmtField(formVm.WagesCorrect, "CORR_BOX1", True, "W2")
        formVm.FederalTaxReported = CheckAmtField(formVm.FederalTaxReported, "PRE_BOX2", True, "W2")
        formVm.FederalTaxCorrect = CheckAmtField(formVm.FederalTaxCorrect, "CORR_BOX2", True, "W2")
        formVm.SSwagesReported = CheckAmtField(formVm.SSwagesReported, "PRE_BOX3", True, "W2")
        formVm.SSwagesCorrect = CheckAmtField(formVm.SSwagesCorrect, "CORR_BOX3", True, "W2")
        formVm.SStaxReported = CheckAmtField(formVm.SStaxReported, "PRE_BOX4", True, "W2")
        formVm.SStaxCorrect = CheckAmtField(formVm.SStaxCorrect, "CORR_BOX4", True, "W2")
        formVm.MedicareWagesReported = CheckAmtField(formVm.MedicareWagesReported, "PRE_BOX5", True, "W2")
        formVm.MedicareWagesCorrect = CheckAmtField(formVm.MedicareWagesCorrect, "CORR_BOX5", True, "W2")
        formVm.MedicareTaxReported = CheckAmtField(formVm.MedicareTaxReported, "PRE_BOX6", True, "W2")
        formVm.MedicareTaxCorrect = CheckAmtField(formVm.MedicareTaxCorrect, "CORR_BOX6", True, "W2")
        formVm.SStipsReported = CheckAmtField(formVm.SStipsReported, "PRE_BOX7", True, "W2")
        formVm.SStipsCorrect = CheckAmtField(formVm.SStipsCorrect, "CORR_BOX7", True, "W2")
        formVm.AllocatedTipsReported = CheckAmtField(formVm.AllocatedTipsReported, "PRE_BOX8", True, "W2")
        formVm.AllocatedTipsCorrect = CheckAmtField(formVm.AllocatedTipsCorrect, "CORR_BOX8", True, "W2")
        formVm.DependentCareReported = CheckAmtField(formVm.DependentCareReported, "PRE_BOX10", True, "W2")
        formVm.DependentCareCorrect = CheckAmtField(formVm.DependentCareCorrect, "CORR_BOX10", True, "W2")
        formVm.NonqualifiedPlansReported = CheckAmtField(formVm.NonqualifiedPlansReported, "PRE_BOX11", True, "W2")
        formVm.NonqualifiedPlansCorrect = CheckAmtField(formVm.NonqualifiedPlansCorrect, "CORR_BOX11", True, "W2")
        ' Box 12 amounts pass through the amount helper here, but the Box 12 codes never go
        ' through a helper; they are checked only against the enum list at the end of this method.
        formVm.ReportedAmtA = CheckAmtField(formVm.ReportedAmtA, "PRE_AMT12A", True, "W2")
        formVm.CorrectAmtA = CheckAmtField(formVm.CorrectAmtA, "CORR_AMT12A", True, "W2")
        formVm.ReportedAmtB = CheckAmtField(formVm.ReportedAmtB, "PRE_AMT12B", True, "W2")
        formVm.CorrectAmtB = CheckAmtField(formVm.CorrectAmtB, "CORR_AMT12B", True, "W2")
        formVm.ReportedAmtC = CheckAmtField(formVm.ReportedAmtC, "PRE_AMT12C", True, "W2")
        formVm.CorrectAmtC = CheckAmtField(formVm.CorrectAmtC, "CORR_AMT12C", True, "W2")
        formVm.ReportedAmtD = CheckAmtField(formVm.ReportedAmtD, "PRE_AMT12D", True, "W2")
        formVm.CorrectAmtD = CheckAmtField(formVm.CorrectAmtD, "CORR_AMT12D", True, "W2")
        ' The Box 14 amounts are listed all reported then all corrected, unlike the pairwise order
        ' above; each call is independent, so the order has no effect.
        formVm.OtherAmt1Reported = CheckAmtField(formVm.OtherAmt1Reported, "PRE_BOX14_1_Amt", True, "W2")
        formVm.OtherAmt2Reported = CheckAmtField(formVm.OtherAmt2Reported, "PRE_BOX14_2_Amt", True, "W2")
        formVm.OtherAmt3Reported = CheckAmtField(formVm.OtherAmt3Reported, "PRE_BOX14_3_Amt", True, "W2")
        formVm.OtherAmt1Correct = CheckAmtField(formVm.OtherAmt1Correct, "CORR_BOX14_1_Amt", True, "W2")
        formVm.OtherAmt2Correct = CheckAmtField(formVm.OtherAmt2Correct, "CORR_BOX14_2_Amt", True, "W2")
        formVm.OtherAmt3Correct = CheckAmtField(formVm.OtherAmt3Correct, "CORR_BOX14_3_Amt", True, "W2")
        formVm.AmtStateWages1Reported = CheckAmtField(formVm.AmtStateWages1Reported, "PRE_ST_WAGE1", True, "W2")
        formVm.AmtStateWages1Correct = CheckAmtField(formVm.AmtStateWages1Correct, "CORR_ST_WAGE1", True, "W2")
        formVm.AmtStateTax1Reported = CheckAmtField(formVm.AmtStateTax1Reported, "PRE_ST_TAX1", True, "W2")
        formVm.AmtStateTax1Correct = CheckAmtField(formVm.AmtStateTax1Correct, "CORR_ST_TAX1", True, "W2")
        formVm.AmtLocalWages1Reported = CheckAmtField(formVm.AmtLocalWages1Reported, "PRE_LC_WAGE1", True, "W2")
        formVm.AmtLocalWages1Correct = CheckAmtField(formVm.AmtLocalWages1Correct, "CORR_LC_WAGE1", True, "W2")
        formVm.AmtLocalTax1Reported = CheckAmtField(formVm.AmtLocalTax1Reported, "PRE_LC_TAX1", True, "W2")
        formVm.AmtLocalTax1Correct = CheckAmtField(formVm.AmtLocalTax1Correct, "CORR_LC_TAX1", True, "W2")
        formVm.AmtStateWages2Reported = CheckAmtField(formVm.AmtStateWages2Reported, "PRE_ST_WAGE2", True, "W2")
        formVm.AmtStateWages2Correct = CheckAmtField(formVm.AmtStateWages2Correct, "CORR_ST_WAGE2", True, "W2")
        formVm.AmtStateTax2Reported = CheckAmtField(formVm.AmtStateTax2Reported, "PRE_ST_TAX2", True, "W2")
        formVm.AmtStateTax2Correct = CheckAmtField(formVm.AmtStateTax2Correct, "CORR_ST_TAX2", True, "W2")
        formVm.AmtLocalWages2Reported = CheckAmtField(formVm.AmtLocalWages2Reported, "PRE_LC_WAGE2", True, "W2")
        formVm.AmtLocalWages2Correct = CheckAmtField(formVm.AmtLocalWages2Correct, "CORR_LC_WAGE2", True, "W2")
        formVm.AmtLocalTax2Reported = CheckAmtField(formVm.AmtLocalTax2Reported, "PRE_LC_TAX2", True, "W2")
        formVm.AmtLocalTax2Correct = CheckAmtField(formVm.AmtLocalTax2Correct, "CORR_LC_TAX2", True, "W2")

        ' State ID and locality name fields go through CheckStateField. The state code fields go
        ' through CheckIntField, and those are the values that are later upper-cased and looked up
        ' in the database.
        formVm.StateId1Reported = CheckStateField(formVm.StateId1Reported, "PRE_STATE1")
        formVm.StateId1Correct = CheckStateField(formVm.StateId1Correct, "CORR_STATE1")
        formVm.StateId2Reported = CheckStateField(formVm.StateId2Reported, "PRE_STATE2")
        formVm.StateId2Correct = CheckStateField(formVm.StateId2Correct, "CORR_STATE2")

        formVm.StateCode1Reported = CheckIntField(formVm.StateCode1Reported, "PRE_ST_ID1")
        formVm.StateCode1Correct = CheckIntField(formVm.StateCode1Correct, "CORR_ST_ID1")
        formVm.StateCode2Reported = CheckIntField(formVm.StateCode2Reported, "PRE_ST_ID2")
        formVm.StateCode2Correct = CheckIntField(formVm.StateCode2Correct, "CORR_ST_ID2")

        formVm.LocalityName1Reported = CheckStateField(formVm.LocalityName1Reported, "PRE_LC_NAME1")
        formVm.LocalityName1Correct = CheckStateField(formVm.LocalityName1Correct, "CORR_LC_NAME1")
        formVm.LocalityName2Reported = CheckStateField(formVm.LocalityName2Reported, "PRE_LC_NAME2")
        formVm.LocalityName2Correct = CheckStateField(formVm.LocalityName2Correct, "CORR_LC_NAME2")

        ' Box 14 description lines have their own helper; their amounts were already handled with
        ' the other amount boxes.
        formVm.OtherLine1Reported = CheckW2OtherField(formVm.OtherLine1Reported, "PRE_BOX14_1")
        formVm.OtherLine2Reported = CheckW2OtherField(formVm.OtherLine2Reported, "PRE_BOX14_2")
        formVm.OtherLine3Reported = CheckW2OtherField(formVm.OtherLine3Reported, "PRE_BOX14_3")
        formVm.OtherLine1Correct = CheckW2OtherField(formVm.OtherLine1Correct, "CORR_BOX14_1")
        formVm.OtherLine2Correct = CheckW2OtherField(formVm.OtherLine2Correct, "CORR_BOX14_2")
        formVm.OtherLine3Correct = CheckW2OtherField(formVm.OtherLine3Correct, "CORR_BOX14_3")

        ' Receives the parsed Box c year; TryParse leaves it at 0 when the text cannot be parsed.
        Dim year As Integer

        ' A blank or non-numeric box c fails TryParse, so it is reported. The upper bound is
        ' BaseVm.SoftwareTaxYear, so a year equal to it passes.
        If Not Integer.TryParse(formVm.YearCorrected, year) OrElse year < 1990 OrElse year > BaseVm.SoftwareTaxYear Then
            ' The lower bound is inclusive as well: 1990 passes and 1989 is reported.
            RetErrors.Add("Validation YearCorrecter|Year", "Box c must be after the year of 1900 and cannot be greater than current year.")
        End If

        ' Together with the next check, an empty corrected SSN (the recipient's TaxId) always
        ' yields exactly one error: the "required" message when the reported SSN is also empty,
        ' otherwise the message saying the corrected SSN must accompany the reported one.
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) AndAlso String.IsNullOrEmpty(formVm.ReportedSsn) Then
            RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Employee's SSN is required.")
        End If
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) AndAlso Not String.IsNullOrEmpty(formVm.ReportedSsn) Then
            RetErrors.Add("Validation EmployerSSN|INCORR_SSN", "If the Employee’s Originally Reported Social Security Number (SSN) is entered then the Employee’s Correct Social Security Number (SSN) must also be entered.")
        End If

        ' Format and prefix rules run only when a corrected SSN was entered. The pattern is
        ' anchored and requires dashes, so "123456789" or "123-45-67890" is reported as invalid.
        ' Because the two Regex tests are opposites, the CORR_SSN key is added at most once in
        ' this block.
        If Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
            If Not Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") Then
                RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Employee's SSN is invalid.")
            End If
            If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") Then
                ' Three prefix rules share one message. The first is a number starting with 9 that
                ' ValidationTaxId.IsValidEmployeeTaxId classifies as "ITIN". The others are any
                ' number starting with 666, and any starting with 000 except the all-zero
                ' "000-00-0000", which passes. A 9-prefixed number the helper does not classify as
                ' "ITIN" falls through every branch and passes.
                If formVm.CurrRecipientVm.TaxId.StartsWith("9") AndAlso ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "ITIN" Then
                    RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")
                ElseIf formVm.CurrRecipientVm.TaxId.StartsWith("666") Then
                    RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")
                ElseIf formVm.CurrRecipientVm.TaxId.StartsWith("000") AndAlso formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then
                    RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")
                End If
            End If
        End If

        ' Uses the indexer instead of Add, so an existing entry under this key is overwritten
        ' rather than raising an exception.
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
            RetErrors("Validation Blank EmployeeLastName|LastName,LAST NAME") = "Employee's Last Name is required."
        End If
        ' Each payer name line may contain only letters, digits, spaces, apostrophes, hyphens and
        ' periods. The pattern also matches zero characters, so an empty line passes. Or does not
        ' short-circuit, so both lines are always tested, but a failure of either adds one shared
        ' entry.
        If Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName1, "(^[a-zA-Z0-9' '\'\-\.]*$)") Or Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName2, "(^[a-zA-Z0-9' '\'\-\.]*$)") Then
            RetErrors.Add("Validation EmployerName Contain", "Invalid Payer Name. Payer's Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
        End If

        ' Each state code is looked up with QueryBuilder.GetState through a @StateCode parameter,
        ' using the TaxSoftwareConnection connection string; an empty result table marks the code
        ' as unknown. The code is upper-cased first, so "ca" and "CA" give the same result. Every
        ' ValidForm call runs four queries, second-row codes before first-row codes.
        Dim arParms(1) As Data.SQLite.SQLiteParameter
        arParms(0) = New Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode2Reported.ToUpper)
        Dim dsState As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, QueryBuilder.GetState, arParms)
        Dim Parms(1) As Data.SQLite.SQLiteParameter
        Parms(0) = New Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode2Correct.ToUpper)
        Dim dsState2 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, QueryBuilder.GetState, Parms)
        ' Row counts are inspected unless both first tables are Nothing. An empty result is
        ' reported only when the code itself is non-empty, so a blank code that returns no rows
        ' adds nothing.
        If Not (dsState.Tables(0) Is Nothing And dsState2.Tables(0) Is Nothing) Then
            If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Reported) Then
                RetErrors.Add("Valid PRE_STATE2|PRE_STATE2", "State '" + formVm.StateCode2Reported + "' is invalid.")
            End If
            If dsState2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Correct) Then
                RetErrors.Add("Valid CORR_STATE2|CORR_STATE2", "State '" + formVm.StateCode2Correct + "' is invalid.")
            End If
        End If
        ' The same parameter arrays are reused for the first row by replacing slot 0. The
        ' second-row datasets are already filled, so replacing the parameters does not affect
        ' them.
        arParms(0) = New Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode1Reported.ToUpper)
        Dim dsState3 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, QueryBuilder.GetState, arParms)
        Parms(0) = New Data.SQLite.SQLiteParameter("@StateCode", formVm.StateCode1Correct.ToUpper)
        Dim dsState4 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, QueryBuilder.GetState, Parms)
        If Not (dsState3.Tables(0) Is Nothing And dsState4.Tables(0) Is Nothing) Then
            If dsState3.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Reported) Then
                RetErrors.Add("Valid PRE_STATE1|PRE_STATE1", "State '" + formVm.StateCode1Reported + "' is invalid.")
            End If
            If dsState4.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Correct) Then
                RetErrors.Add("Valid CORR_STATE1|CORR_STATE1", "State '" + formVm.StateCode1Correct + "' is invalid.")
            End If
        End If


        ' Kind of Payer and Kind of Employer are required only when the payer's TIN is not flagged
        ' as an SSN. When both are blank, one combined entry is added instead of two.
        ' Whitespace-only values count as blank.
        If Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn Then
            If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) AndAlso
                String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
                RetErrors.Add("Validation BothKind|TIN", "Kind of Payer and Kind of Employer are required.")
            Else
                If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
                    RetErrors.Add("Validation EmployerKind|TIN", "'Kind of Payer' is required.")
                End If
                If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) Then
                    RetErrors.Add("Validation EmployeeKind|TIN", "'Kind of Employer' is required.")
                End If
            End If
        End If
        ' The pattern is not anchored, so a payer TIN containing the 123-45-6789 shape anywhere is
        ' rejected. A TIN written as 12-3456789 has only one dash and does not match.
        If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            RetErrors.Add("Validation EmployerSSN same as TIN|TIN", "Invalid Payer TIN entered. An SSN cannot be used as the Payer TIN when filing a W-2C form.")
        End If
        ' tmpeState is the payer's state and tmpState the recipient's; the country code used by
        ' both tests below is the recipient's.
        Dim tmpeState As String = formVm.CurrRecipientVm.ParentFilerVm.EntityAddress.StateOrProvince
        Dim eTmpCountry As String = formVm.CurrRecipientVm.EntityAddress.CountryCode
        Dim tmpState As String = formVm.CurrRecipientVm.EntityAddress.StateOrProvince
        ' Equals is case-sensitive, so only an upper-case "VI" recipient country is rejected here,
        ' whereas the US test below lower-cases the code first.
        If eTmpCountry.Equals("VI") Then
            RetErrors.Add("Validation EmployeeCountry VG and VI|ZIP", "Form W-2C cannot be filed with this country: Virgin Islands British (VI).")
        End If
        ' Territory states are checked only when the recipient's country is US, but the chain
        ' tests the payer's state too. The ElseIf chain adds at most one entry. The payer's state
        ' is tested first, so when it is a territory the recipient's state is not examined.
        ' Comparisons are exact and case-sensitive, so "gu" does not match.
        If formVm.CurrRecipientVm.EntityAddress.CountryCode.ToLower = "us" Then

            If tmpeState.Equals("GU") Then
                RetErrors.Add("Validation EmployerState GU|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpeState.Equals("PR") Then
                RetErrors.Add("Validation EmployerState PR|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpeState.Equals("MP") Then
                RetErrors.Add("Validation EmployerState MP|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpeState.Equals("VI") Then
                RetErrors.Add("Validation EmployerState VI|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpeState.Equals("AS") Then
                RetErrors.Add("Validation EmployerState AS|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")

            ElseIf tmpState.Equals("GU") Then
                RetErrors.Add("Validation EmployeeState GU|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpState.Equals("PR") Then
                RetErrors.Add("Validation EmployeeState PR|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpState.Equals("MP") Then
                RetErrors.Add("Validation EmployeeState MP|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpState.Equals("VI") Then
                RetErrors.Add("Validation EmployeeState VI|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            ElseIf tmpState.Equals("AS") Then
                RetErrors.Add("Validation EmployeeState AS|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa[AS].")
            End If
        End If
        ' With Box E checked, all five values must be present: reported SSN, corrected SSN,
        ' reported name, and corrected first and last names. Any blank one produces the single
        ' entry.
        If formVm.IsCorrectedNameOrSsn Then
            If String.IsNullOrEmpty(formVm.ReportedSsn) OrElse
                    String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) OrElse
                    String.IsNullOrEmpty(formVm.ReportedName) OrElse
                    String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) OrElse
                    String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
                RetErrors.Add("Validation Correct NAME|INCORR_SSN", "Box E is checked; Boxes D, F, G and H (First and Last Name) must have a value.")
            End If
        End If
        ' With Box E unchecked, giving both SSNs, or giving the reported name together with both
        ' corrected name parts, counts as a name or SSN correction and requires Box E. Example:
        ' reported name and first name filled, last name blank and no reported SSN adds nothing.
        If Not formVm.IsCorrectedNameOrSsn Then
            If (Not String.IsNullOrEmpty(formVm.ReportedSsn) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId)) OrElse
                (Not String.IsNullOrEmpty(formVm.ReportedName) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast)) Then
                RetErrors.Add("Validation Correct SSN|INCORR_SSN", "Box E is required when Previously reported SSN (Box F) and/or Name (Box G) are filled.")
            End If
        End If
        ' Applies only when Box E is unchecked and both Box 3 amounts are non-empty. AndAlso binds
        ' tighter than OrElse, so the test is (reported strictly between 0 and the minimum) or
        ' (corrected strictly between 0 and the minimum). An amount of 0 passes, an amount equal
        ' to HouseHoldWageMinimum passes, and any positive amount below it fails.
        If Not formVm.IsCorrectedNameOrSsn AndAlso formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer" Then
            If Not String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesCorrect) Then
                If Val(formVm.SSwagesReported) > 0 AndAlso Val(formVm.SSwagesReported) < HouseHoldWageMinimum OrElse
                    Val(formVm.SSwagesCorrect) > 0 AndAlso Val(formVm.SSwagesCorrect) < HouseHoldWageMinimum Then
                    RetErrors.Add("Validation HouseHold|CORR_BOX3", "You have selected 'Household Employer' in the Payer Tabs; however, the amounts in Social Security Wages (Box 3) in either the Previously Reported or Corrected information section or both sections is less than the Household Minimum of $1,000. Please enter $0 or at least $1,000 in Box 3.")
                End If
            End If
        End If

        ' Boxes 3 and 7 are summed per section and compared with SocialWagesAmount; reaching the
        ' limit exactly is allowed and only exceeding it fails. Val reads a blank or non-numeric
        ' box as 0. The message shows SocialWages, while the comparison uses SocialWagesAmount.
        If Val(formVm.SSwagesReported) + Val(formVm.SStipsReported) > SocialWagesAmount Then
            RetErrors.Add("Validation Box 3 and 7 Reported|PRE_BOX3", "Social Security Wage (Box 3 Previously Reported) + Social Security Tips (Box 7 Previously Reported) must not be more than " & SocialWages & ".")
        End If
        If Val(formVm.SSwagesCorrect) + Val(formVm.SStipsCorrect) > SocialWagesAmount Then
            RetErrors.Add("Validation Box 3 and 7 Correct|CORR_BOX3", "Social Security Wage (Corrected Box 3) + Social Security Tips (Corrected Box 7) must not be more than " & SocialWages & ".")
        End If
        ' Box 4 is compared with SocialTaxAmount, once per section; equality passes.
        If Val(formVm.SStaxReported) > SocialTaxAmount Then
            RetErrors.Add("Validation Box 4PRE|PRE_BOX4", "Social Security Tax withheld (Box 4 Previously Reported) cannot exceed " & SocialTax & ".")
        End If
        If Val(formVm.SStaxCorrect) > SocialTaxAmount Then
            RetErrors.Add("Validation Box 4CORR|CORR_BOX4", "Social Security Tax withheld (Box 4 Corrected) cannot exceed " & SocialTax & ".")
        End If

        ' Runs only when Box 3, Box 7 and Box 5 of the section are all non-empty, which is exactly
        ' when the parenthesized Or is False. Example: Box 3 = 100, Box 7 = 20 and Box 5 = 110
        ' fails because 110 < 120. Box 5 = 120 passes, since equality is not rejected.
        If Val(formVm.MedicareWagesReported) < Val(formVm.SSwagesReported) + Val(formVm.SStipsReported) AndAlso (String.IsNullOrEmpty(formVm.SSwagesReported) Or String.IsNullOrEmpty(formVm.SStipsReported) Or String.IsNullOrEmpty(formVm.MedicareWagesReported)) = False Then
            RetErrors.Add("Validation Box 5, 3 and 7PRE|PRE_BOX5", "Medicare wages and tips (Previously Reported Box 5) must be greater than Social Security Wage (Previously Reported Box 3) and Social Security Tips (Previously Reported Box 7).")
        End If
        If Val(formVm.MedicareWagesCorrect) < Val(formVm.SSwagesCorrect) + Val(formVm.SStipsCorrect) AndAlso (String.IsNullOrEmpty(formVm.SSwagesCorrect) Or String.IsNullOrEmpty(formVm.SStipsCorrect) Or String.IsNullOrEmpty(formVm.MedicareWagesCorrect)) = False Then
            RetErrors.Add("Validation Box 5, 3 and 7CORR|CORR_BOX5", "Medicare wages and tips (Corrected Box 5) must be greater than Social Security Wage (Corrected Box 3) and Social Security Tips (Corrected Box 7).")
        End If

        ' Each pair check flags a correction that repeats the reported value, compared numerically
        ' through Val, so "100" and "100.00" count as equal. Only the reported side must be
        ' non-empty; a blank corrected side reads as 0. Reported "0" with a blank correction
        ' therefore adds this entry and the blank-correction entry further down. Reported "5" with
        ' a blank correction adds only the latter.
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
        ' Box 12 equality compares amounts only; the codes play no part here.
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
        If Val(formVm.OtherAmt1Reported) = Val(formVm.OtherAmt1Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt1Reported) Then
            RetErrors.Add("Validation Box 14_1 equal|PRE_BOX14_1_Amt", "Previously Reported Box 14 cannot be equal Corrected Box 14 Line 1.")
        End If
        If Val(formVm.OtherAmt2Reported) = Val(formVm.OtherAmt2Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt2Reported) Then
            RetErrors.Add("Validation Box 14_2 equal|PRE_BOX14_2_Amt", "Previously Reported Box 14 cannot be equal Corrected Box 14 Line 2.")
        End If
        If Val(formVm.OtherAmt3Reported) = Val(formVm.OtherAmt3Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt3Reported) Then
            RetErrors.Add("Validation Box 14_3 equal|PRE_BOX14_3_Amt", "Previously Reported Box 14 cannot be equal Corrected Box 14 Line 3.")
        End If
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
        ' Sums the corrected Box 14 amounts that IsNumeric accepts; blank or non-numeric lines add
        ' nothing. The total raises the ceiling for corrected Box 2 below.
        Dim OtherTotal As Double = 0
        If IsNumeric(formVm.OtherAmt1Correct) Then
            OtherTotal += Double.Parse(formVm.OtherAmt1Correct)
        End If
        If IsNumeric(formVm.OtherAmt2Correct) Then
            OtherTotal += Double.Parse(formVm.OtherAmt2Correct)
        End If
        If IsNumeric(formVm.OtherAmt3Correct) Then
            OtherTotal += Double.Parse(formVm.OtherAmt3Correct)
        End If
        ' Corrected federal tax may not exceed corrected wages plus the Box 14 total. Example: Box
        ' 1 = 1000 and Box 14 lines of 150 and 50 give 1200, so Box 2 = 1300 fails and Box 2 =
        ' 1200 passes. Unlike the Val-based rules, Double.Parse throws on text it cannot read
        ' instead of treating it as 0.
        If Not String.IsNullOrEmpty(formVm.WagesCorrect) And Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
            If Double.Parse(formVm.WagesCorrect) + OtherTotal < Double.Parse(formVm.FederalTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.WagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
                RetErrors.Add("Validation Box 1 and 2 blank|CORR_BOX14_1_Amt", "Amounts in Box 2 Corrected Information cannot be larger than amounts in Box 1 + Box 14 Correct Information.")
            End If
        End If
        ' A corrected tax may equal but not exceed its wage base, and both sides must be
        ' non-empty. The Medicare pair and both local rows below follow the same rule.
        If Val(formVm.SSwagesCorrect) < Val(formVm.SStaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStaxCorrect) Then
            RetErrors.Add("Validation Box 3 and 4 blank|CORR_BOX4", "Amounts in Box 4 Corrected Information cannot be larger than amounts in Box 3 Correct Information.")
        End If
        If Val(formVm.MedicareWagesCorrect) < Val(formVm.MedicareTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
            RetErrors.Add("Validation Box 5 and 6 blank|CORR_BOX6", "Amounts in Box 6 Corrected Information cannot be larger than amounts in Box 5 Correct Information.")
        End If
        ' The state rows differ: the check runs only when the tax is non-empty and the wages read
        ' as non-zero. Wages blank or 0 with tax 50 adds nothing, while wages 40 with tax 50 adds
        ' an entry.
        If Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) AndAlso Val(formVm.AmtStateWages1Correct) <> 0 AndAlso Val(formVm.AmtStateTax1Correct) > Val(formVm.AmtStateWages1Correct) Then
            RetErrors.Add("Validation Box 16a and Box 17a|CORR_ST_WAGE1", "Amounts in Box 17_1 Corrected Information cannot be larger than amounts in Box 16_1 Correct Information.")
        End If
        If Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) AndAlso Val(formVm.AmtStateWages2Correct) <> 0 AndAlso Val(formVm.AmtStateTax2Correct) > Val(formVm.AmtStateWages2Correct) Then
            RetErrors.Add("Validation Box 16b and Box 17b|CORR_ST_WAGE2", "Amounts in Box 17_2 Corrected Information cannot be larger than amounts in Box 16_2 Correct Information.")
        End If
        If Val(formVm.AmtLocalWages1Correct) < Val(formVm.AmtLocalTax1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) Then
            RetErrors.Add("Validation Box 18 and 19 blank|CORR_LC_TAX1", "Amounts in Box 19_1 Corrected Information cannot be larger than amounts in Box 18_1 Correct Information.")
        End If
        If Val(formVm.AmtLocalWages2Correct) < Val(formVm.AmtLocalTax2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) Then
            RetErrors.Add("Validation Box 18 and 19 blank2|CORR_LC_TAX2", "Amounts in Box 19_2 Corrected Information cannot be larger than amounts in Box 18_2 Correct Information.")
        End If


        ' The reported-without-corrected rule covers only boxes 1 to 7 and the three Box 14
        ' amounts; boxes 8, 10, 11, 12 and the state and locality rows have no such rule.
        If Not String.IsNullOrEmpty(formVm.WagesReported) AndAlso String.IsNullOrEmpty(formVm.WagesCorrect) Then
            RetErrors.Add("Validation Box 1 blank|CORR_BOX1", "Box 1: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
            RetErrors.Add("Validation Box 2 blank|CORR_BOX2", "Box 2: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso String.IsNullOrEmpty(formVm.SSwagesCorrect) Then
            RetErrors.Add("Validation Box 3 blank|CORR_BOX3", "Box 3: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.SStaxReported) AndAlso String.IsNullOrEmpty(formVm.SStaxCorrect) Then
            RetErrors.Add("Validation Box 4 blank|CORR_BOX4", "Box 4: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso String.IsNullOrEmpty(formVm.MedicareWagesCorrect) Then
            RetErrors.Add("Validation Box 5 blank|CORR_BOX5", "Box 5: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
            RetErrors.Add("Validation Box 6 blank|CORR_BOX6", "Box 6: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.SStipsReported) AndAlso String.IsNullOrEmpty(formVm.SStipsCorrect) Then
            RetErrors.Add("Validation Box 7 blank|CORR_BOX7", "Box 7: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherAmt1Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt1Correct) Then
            RetErrors.Add("Validation Box 14_1 Corrblank|Corr_BOX14_1", "Box 14_1: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherAmt2Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt2Correct) Then
            RetErrors.Add("Validation Box 14_2 Corrblank|Corr_BOX14_2", "Box 14_2: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherAmt3Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt3Correct) Then
            RetErrors.Add("Validation Box 14_3 Corrblank|Corr_BOX14_3", "Box 14_3: When Previously Reported have a value, its associated Corrected cannot be blank.")
        End If

        ' The reverse rule, corrected without reported, covers more boxes: 1 to 8, 10, 11, 12a to
        ' 12d, the Box 14 amounts and both state and locality rows.
        If String.IsNullOrEmpty(formVm.WagesReported) AndAlso Not String.IsNullOrEmpty(formVm.WagesCorrect) Then
            RetErrors.Add("Validation Box 1 PREblank|PRE_BOX1", "Box 1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) Then
            RetErrors.Add("Validation Box 2 PREblank|PRE_BOX2", "Box 2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesCorrect) Then
            RetErrors.Add("Validation Box 3 PREblank|PRE_BOX3", "Box 3: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.SStaxReported) AndAlso Not String.IsNullOrEmpty(formVm.SStaxCorrect) Then
            RetErrors.Add("Validation Box 4 PREblank|PRE_BOX4", "Box 4: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) Then
            RetErrors.Add("Validation Box 5 PREblank|PRE_BOX5", "Box 5: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) Then
            RetErrors.Add("Validation Box 6 PREblank|PRE_BOX6", "Box 6: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.SStipsReported) AndAlso Not String.IsNullOrEmpty(formVm.SStipsCorrect) Then
            RetErrors.Add("Validation Box 7 PREblank|PRE_BOX7", "Box 7: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AllocatedTipsReported) AndAlso Not String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) Then
            RetErrors.Add("Validation Box 8 PREblank|PRE_BOX8", "Box 8: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.DependentCareReported) AndAlso Not String.IsNullOrEmpty(formVm.DependentCareCorrect) Then
            RetErrors.Add("Validation Box 10 PREblank|PRE_BOX10", "Box 10: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) AndAlso Not String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) Then
            RetErrors.Add("Validation Box 11 PREblank|PRE_BOX11", "Box 11: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        ' AndAlso binds tighter than OrElse, so a Box 12 row fails when either the corrected
        ' amount or the corrected code is given without its reported counterpart. Example:
        ' reported code and amount blank, and a corrected code with a blank amount, fails on the
        ' code half.
        If String.IsNullOrEmpty(formVm.ReportedAmtA) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtA) OrElse
            String.IsNullOrEmpty(formVm.ReportedCodeA) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeA) Then
            RetErrors.Add("Validation Box 12a PREblank|CORR_AMT12A", "Box 12a: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.ReportedAmtB) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtB) OrElse
            String.IsNullOrEmpty(formVm.ReportedCodeB) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeB) Then
            RetErrors.Add("Validation Box 12b PREblank|CORR_AMT12B", "Box 12b: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.ReportedAmtC) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtC) OrElse
            String.IsNullOrEmpty(formVm.ReportedCodeC) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeC) Then
            RetErrors.Add("Validation Box 12c PREblank|CORR_AMT12C", "Box 12c: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.ReportedAmtD) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtD) OrElse
            String.IsNullOrEmpty(formVm.ReportedCodeD) AndAlso Not String.IsNullOrEmpty(formVm.CorrectCodeD) Then
            RetErrors.Add("Validation Box 12d PREblank|CORR_AMT12D", "Box 12d: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.OtherAmt1Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt1Correct) Then
            RetErrors.Add("Validation Box 14_1 PREblank|PRE_BOX14_1", "Box 14_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.OtherAmt2Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt2Correct) Then
            RetErrors.Add("Validation Box 14_2 PREblank|PRE_BOX14_2", "Box 14_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.OtherAmt3Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt3Correct) Then
            RetErrors.Add("Validation Box 14_3 PREblank|PRE_BOX14_3", "Box 14_3: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId1Correct) Then
            RetErrors.Add("Validation Box 15_1id PREblank|PRE_STATE1", "Box 15_1 ID: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        ' The state code pair is compared as text, so any non-empty corrected code with a blank
        ' reported code is reported, whether or not the database lookup above accepted it.
        If String.IsNullOrEmpty(formVm.StateCode1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode1Correct) Then
            RetErrors.Add("Validation Box 15_1 PREblank|PRE_ST_ID1", "Box 15a_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        ' Tests the same StateId1 fields as the Box 15_1 ID rule but under a different key, so
        ' when it fires both entries are added; the second row below repeats this.
        If String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId1Correct) Then
            RetErrors.Add("Validation Box 15_a1 PREblank|PRE_STATE1", "Box 15b_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtStateWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct) Then
            RetErrors.Add("Validation Box 16_1 PREblank|PRE_ST_WAGE1", "Box 16_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtStateTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) Then
            RetErrors.Add("Validation Box 17_1 PREblank|PRE_ST_TAX1", "Box 17_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) Then
            RetErrors.Add("Validation Box 18_1 PREblank|PRE_LC_WAGE1", "Box 18_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) Then
            RetErrors.Add("Validation Box 19_1 PREblank|PRE_LC_TAX1", "Box 19_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.LocalityName1Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName1Correct) Then
            RetErrors.Add("Validation Box 20_1 PREblank|PRE_LC_NAME1", "Box 20_1: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId2Correct) Then
            RetErrors.Add("Validation Box 15_2id PREblank|PRE_STATE2", "Box 15_2 ID: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.StateCode2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode2Correct) Then
            RetErrors.Add("Validation Box 15_2 PREblank|PRE_ST_ID2", "Box 15a_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId2Correct) Then
            RetErrors.Add("Validation Box 15_a2 PREblank|PRE_STATE2", "Box 15b_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtStateWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct) Then
            RetErrors.Add("Validation Box 16_2 PREblank|PRE_ST_WAGE2", "Box 16_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtStateTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) Then
            RetErrors.Add("Validation Box 17_2 PREblank|PRE_ST_TAX2", "Box 17_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) Then
            RetErrors.Add("Validation Box 18_2 PREblank|PRE_LC_WAGE2", "Box 18_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) Then
            RetErrors.Add("Validation Box 19_2 PREblank|PRE_LC_TAX2", "Box 19_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If
        If String.IsNullOrEmpty(formVm.LocalityName2Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName2Correct) Then
            RetErrors.Add("Validation Box 20_2 PREblank|PRE_LC_NAME2", "Box 20_2: You must provide the Originally Reported Value if you are providing a corrected value.")
        End If

        ' Fires when the corrected amounts for boxes 1 to 7 sum to 0 and the corrected amounts for
        ' boxes 8 to 20 sum to more than 0. It shows a modal information box instead of adding an
        ' entry, so it never makes validation fail. It appears on every run that meets the
        ' condition, imports included.
        If Val(formVm.WagesCorrect) + Val(formVm.FederalTaxCorrect) + Val(formVm.SSwagesCorrect) + Val(formVm.SStaxCorrect) + Val(formVm.MedicareWagesCorrect) + Val(formVm.MedicareTaxCorrect) + Val(formVm.SStipsCorrect) = 0 AndAlso
           Val(formVm.AllocatedTipsCorrect) + Val(formVm.DependentCareCorrect) + Val(formVm.NonqualifiedPlansCorrect) + Val(formVm.CorrectAmtA) + Val(formVm.CorrectAmtB) + Val(formVm.CorrectAmtC) + Val(formVm.CorrectAmtD) + Val(formVm.AmtStateWages1Correct) + Val(formVm.AmtStateTax1Correct) + Val(formVm.AmtLocalWages1Correct) + Val(formVm.AmtLocalTax1Correct) + Val(formVm.AmtStateWages2Correct) + Val(formVm.AmtStateTax2Correct) + Val(formVm.AmtLocalWages2Correct) + Val(formVm.AmtLocalTax2Correct) > 0 Then
            MsgBox("The Social Security Administration accepts corrections only for boxes 1-7. If you are trying to correct boxes 8 - 20 only, no correction needs to be sent to SSA but you will need to furnish a copy to the employee.", MsgBoxStyle.Information, "W-2C")
        End If
        '*************** Validate Box 12 Items *****
        Dim myEnumValues As Array = System.Enum.GetValues(GetType(W2Box12CodesEnum))
        ' The valid Box 12 codes are the names of the W2Box12CodesEnum members, with None mapped
        ' to the empty string so that a blank code is accepted.
        Dim W2Box12CodeList As New List(Of String)
        For Each w2Box12 As TaxSoftware.Enums.W2Box12CodesEnum In myEnumValues
            If w2Box12 = TaxSoftware.Enums.W2Box12CodesEnum.None Then
                W2Box12CodeList.Add("")
            Else
                W2Box12CodeList.Add(w2Box12.ToString())
            End If
        Next w2Box12

        Utilities.MyMsg.FlushMemory()
        ' Each code is upper-cased before the lookup and List.Contains compares exactly, so a code
        ' is accepted only when its upper-cased text equals an enum member name. All eight code
        ' fields, reported and corrected, are checked independently.
        If Not W2Box12CodeList.Contains(formVm.ReportedCodeA.ToUpper) Then
            RetErrors.Add("Validation CodeA|PRE_CODE12A", "Previously Reported Box 12a Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.ReportedCodeB.ToUpper) Then
            RetErrors.Add("Validation CodeB|PRE_CODE12B", "Previously Reported Box 12b Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.ReportedCodeC.ToUpper) Then
            RetErrors.Add("Validation CodeC|PRE_CODE12C", "Previously Reported Box 12c Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.ReportedCodeD.ToUpper) Then
            RetErrors.Add("Validation CodeD|PRE_CODE12D", "Previously Reported Box 12d Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.CorrectCodeA.ToUpper) Then
            RetErrors.Add("Validation CodeACORR|CORR_CODE12A", "Correct Box 12a Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.CorrectCodeB.ToUpper) Then
            RetErrors.Add("Validation CodeBCORR|CORR_CODE12B", "Correct Box 12b Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.CorrectCodeC.ToUpper) Then
            RetErrors.Add("Validation CodeCCORR|CORR_CODE12C", "Correct Box 12c Code is invalid.")
        End If
        If Not W2Box12CodeList.Contains(formVm.CorrectCodeD.ToUpper) Then
            RetErrors.Add("Validation CodeDCORR|CORR_CODE12D", "Correct Box 12d Code is invalid.")
        End If

    End Sub


    ''' <summary>
    ''' The import path skips ValidPayer and passes "w2c" to ValidRecipient. ValidForm still applies
    ''' its own payer rules: name characters, TIN shape, kind fields and the payer's territory
    ''' state.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2CVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "w2c")
        ValidForm(formVm)
        Return RetErrors
    End Function


End Class
End Namespace
