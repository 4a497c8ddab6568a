Imports System.Data.SQLite
Imports System.Text.RegularExpressions
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' This validates a W-2c view model. Errors are collected in RetErrors under keys of the form
''' "rule|field", where the part after "|" matches the field names passed to the Check calls. Rules
''' that use Add must not produce a key that is already present, since Dictionary.Add throws on
''' duplicates; rules that may repeat use the indexer, which overwrites.
''' </summary>
Public Class W2CValidator : Inherits ValidatorBase

    ''' <summary>
    ''' The steps run in order payer, recipient, form, then SSA submission, and all of them add to
    ''' the shared RetErrors. ValidForm writes normalized values back into formVm through the Check
    ''' calls, so calling this changes the view model.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW2CVm) As Dictionary(Of String, String)
        ' ValidPayer receives the filer view model reached through CurrRecipientVm.ParentFilerVm,
        ' so CurrRecipientVm and its ParentFilerVm must both be set before Valid is called.
        ' ValidForm reads the same filer object again for its employer name, Kind and EIN checks.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "W2C")
        ' ValidRecipient runs before ValidForm. Any entry it puts in RetErrors is therefore
        ' already present when the Add calls in ValidForm run. The recipient view model checked
        ' here is the same one whose TaxId ValidForm tests for the CORR_SSN rules.
        ValidRecipient(formVm.CurrRecipientVm, "w2c")
        ' ValidForm both normalizes and validates. The Check calls replace view-model properties
        ' with their returned values, and every later rule in ValidForm and GeneralValidations
        ' reads those replaced values rather than the raw input.
        ValidForm(formVm)
        ' ValidSsaSubmission runs last and adds nothing to RetErrors. It reads the Correct amounts
        ' after ValidForm has rewritten them, so its emptiness tests see the normalized values.
        ValidSsaSubmission(formVm)
        ' The caller receives RetErrors after all four steps. If it was empty on entry, an empty
        ' result means that no step added an entry.
        Return RetErrors
    End Function

    ''' <summary>
    ''' ValidForm works in a fixed sequence. It normalizes fields through the Check calls, then
    ''' tests the Box c year, the employee SSN, the database state lookups, the employer name, the
    ''' Kind fields and the EIN shape, and then the countries and territory states. Finally it
    ''' branches on Box E into either the filled-boxes rule or the Box E consistency check plus
    ''' GeneralValidations. Every step after normalization relies on the values the Check calls
    ''' returned.
    ''' </summary>
    Sub ValidForm(ByRef formVm As IrsFormW2CVm)

        ' Amounts are passed through CheckAmtField only when Box E is unchecked, and each return
        ' value is written back into the view model. With Box E checked the amounts stay exactly
        ' as entered, and the Box E block further down rejects any of them that are filled.
        If formVm.IsCorrectedNameOrSsn = False Then
            ' Each call hands CheckAmtField the current text and a field key such as PRE_BOX1. The
            ' key matches the field part of RetErrors keys, and the returned string replaces the
            ' property, so the later comparisons work on the returned value.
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
            ' The Box 12a-12d amounts are normalized like Boxes 1-11, but the Box 12 codes are not
            ' passed through any Check call. The codes are compared against the code list built at
            ' the end of GeneralValidations.
            formVm.ReportedAmtA = CheckAmtField(formVm.ReportedAmtA, "PRE_AMT12A", True, "W2")
            formVm.CorrectAmtA = CheckAmtField(formVm.CorrectAmtA, "CORR_AMT12A", True, "W2")
            formVm.ReportedAmtB = CheckAmtField(formVm.ReportedAmtB, "PRE_AMT12B", True, "W2")
            formVm.CorrectAmtB = CheckAmtField(formVm.CorrectAmtB, "CORR_AMT12B", True, "W2")
            formVm.ReportedAmtC = CheckAmtField(formVm.ReportedAmtC, "PRE_AMT12C", True, "W2")
            formVm.CorrectAmtC = CheckAmtField(formVm.CorrectAmtC, "CORR_AMT12C", True, "W2")
            formVm.ReportedAmtD = CheckAmtField(formVm.ReportedAmtD, "PRE_AMT12D", True, "W2")
            formVm.CorrectAmtD = CheckAmtField(formVm.CorrectAmtD, "CORR_AMT12D", True, "W2")
            ' Only the Box 14a amounts are normalized in this block. The matching description
            ' lines, such as OtherLine1Reported, go through CheckW2OtherField further down, even
            ' when Box E is checked.
            formVm.OtherAmt1Reported = CheckAmtField(formVm.OtherAmt1Reported, "PRE_BOX14a_1_Amt", True, "W2")
            formVm.OtherAmt2Reported = CheckAmtField(formVm.OtherAmt2Reported, "PRE_BOX14a_2_Amt", True, "W2")
            formVm.OtherAmt3Reported = CheckAmtField(formVm.OtherAmt3Reported, "PRE_BOX14a_3_Amt", True, "W2")
            formVm.OtherAmt1Correct = CheckAmtField(formVm.OtherAmt1Correct, "CORR_BOX14a_1_Amt", True, "W2")
            formVm.OtherAmt2Correct = CheckAmtField(formVm.OtherAmt2Correct, "CORR_BOX14a_2_Amt", True, "W2")
            formVm.OtherAmt3Correct = CheckAmtField(formVm.OtherAmt3Correct, "CORR_BOX14a_3_Amt", True, "W2")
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
        End If

        ' TTOC, state, state ID, locality and Box 14a description fields are normalized whether or
        ' not Box E is checked. This differs from the amount fields above.
        formVm.TTOC1Reported = CheckTTOC(formVm.TTOC1Reported, "PRE_BOX14b_1")
        ' The TTOC values pass through CheckTTOC. Its returned text is what the later IsNumeric
        ' and equality tests on TTOC1Reported through TTOC2Correct examine.
        formVm.TTOC1Correct = CheckTTOC(formVm.TTOC1Correct, "CORR_BOX14b_1")
        formVm.TTOC2Reported = CheckTTOC(formVm.TTOC2Reported, "PRE_BOX14b_2")
        formVm.TTOC2Correct = CheckTTOC(formVm.TTOC2Correct, "CORR_BOX14b_2")
        ' State IDs and locality names share CheckStateField, while state codes use CheckIntField.
        ' The state codes returned by CheckIntField are the values later upper-cased and looked up
        ' in the database.
        formVm.StateId1Reported = CheckStateField(formVm.StateId1Reported, "PRE_ST_ID1")
        formVm.StateId1Correct = CheckStateField(formVm.StateId1Correct, "CORR_ST_ID1")
        formVm.StateId2Reported = CheckStateField(formVm.StateId2Reported, "PRE_ST_ID2")
        formVm.StateId2Correct = CheckStateField(formVm.StateId2Correct, "CORR_ST_ID2")
        ' The database lookup below calls ToUpper directly on StateCode1Reported and the other
        ' state codes. The values returned here must therefore be non-Nothing, because calling
        ' ToUpper on Nothing throws.
        formVm.StateCode1Reported = CheckIntField(formVm.StateCode1Reported, "PRE_STATE1")
        formVm.StateCode1Correct = CheckIntField(formVm.StateCode1Correct, "CORR_STATE1")
        formVm.StateCode2Reported = CheckIntField(formVm.StateCode2Reported, "PRE_STATE2")
        formVm.StateCode2Correct = CheckIntField(formVm.StateCode2Correct, "CORR_STATE2")
        formVm.LocalityName1Reported = CheckStateField(formVm.LocalityName1Reported, "PRE_LC_NAME1")
        formVm.LocalityName1Correct = CheckStateField(formVm.LocalityName1Correct, "CORR_LC_NAME1")
        formVm.LocalityName2Reported = CheckStateField(formVm.LocalityName2Reported, "PRE_LC_NAME2")
        formVm.LocalityName2Correct = CheckStateField(formVm.LocalityName2Correct, "CORR_LC_NAME2")
        ' CheckW2OtherField normalizes the Box 14a description text. These values feed the Box 14a
        ' equality test, where a matching description and amount count as unchanged, and the Box
        ' 14a blank-side rules.
        formVm.OtherLine1Reported = CheckW2OtherField(formVm.OtherLine1Reported, "PRE_BOX14a_1")
        formVm.OtherLine2Reported = CheckW2OtherField(formVm.OtherLine2Reported, "PRE_BOX14a_2")
        formVm.OtherLine3Reported = CheckW2OtherField(formVm.OtherLine3Reported, "PRE_BOX14a_3")
        formVm.OtherLine1Correct = CheckW2OtherField(formVm.OtherLine1Correct, "CORR_BOX14a_1")
        formVm.OtherLine2Correct = CheckW2OtherField(formVm.OtherLine2Correct, "CORR_BOX14a_2")
        formVm.OtherLine3Correct = CheckW2OtherField(formVm.OtherLine3Correct, "CORR_BOX14a_3")

        ' box c year can only be from 1990 to current tax year
        Dim year As Integer

        ' An empty year passes the first test, but year keeps its default of 0, so the range check
        ' below fails. An empty Box c therefore gets the same message as an out-of-range one.
        ' Because "Or" does not short-circuit, TryParse also runs on an empty string.
        If String.IsNullOrEmpty(formVm.YearCorrected) Or (Integer.TryParse(formVm.YearCorrected, year)) Then

            ' The accepted range is 1990 through BaseVm.SoftwareTaxYear, both inclusive. For
            ' example, 1989 fails and the current software tax year passes.
            If year < 1990 Or year > BaseVm.SoftwareTaxYear Then
                ' This branch and the Else branch below add the same key, but only one of them can
                ' run, so Add never sees that key twice here.
                RetErrors.Add("Validation YearCorrecter|Year", "Box c must be after the year of 1900 and cannot be greater than current tax year.")
            End If

        Else
            ' This branch is reached only when YearCorrected is non-empty and Integer.TryParse
            ' fails, for example "20x3" or "2019.5". Together with the range test above, at most
            ' one of the two Add calls for the year key can run in a single pass.
            RetErrors.Add("Validation YearCorrecter|Year", "Box c must be after the year of 1900 and cannot be greater than current tax year.")
        End If

        ' The required and format checks below are split on empty versus non-empty TaxId, so only
        ' one of them can add the shared CORR_SSN key.
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then

            ' A Nothing or empty recipient TaxId gets only the "required" message. None of the
            ' format or prefix tests below run for it.
            RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Employee's SSN is required.")

        End If

        ' This condition is the exact negation of the one above, so every TaxId falls into exactly
        ' one of the two blocks.
        If Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then

            ' The pattern requires the dashed 3-2-4 form, so an undashed nine-digit number is
            ' reported as invalid.
            If Not Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") Then

                ' For example, "123456789" or "123-456-789" fails the pattern and gets this
                ' message. The prefix branches below then add nothing, because each of them
                ' repeats the same pattern match.
                RetErrors.Add("Validation EmployerSSN|CORR_SSN", "Employee's SSN is invalid.")

            End If

            ' The branches are tried in order and only the first match adds a message. Together
            ' with the check above, this means the CORR_SSN key is added at most once per run;
            ' this matters because Add cannot take a duplicate key.
            If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9") AndAlso ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "ITIN" Then
                ' ValidationTaxId.IsValidEmployeeTaxId is called only for dashed values starting
                ' with "9", because AndAlso stops at the first false operand. A "9" number for
                ' which that call returns anything other than "ITIN" gets no message, since the
                ' later branches test other prefixes.
                RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")

            ElseIf Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("666") Then
                ' Any dashed value starting with "666", such as "666-12-3456", gets the same
                ' message text as the ITIN branch, under the same key.
                RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")

            ElseIf Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "^\d{3}-\d{2}-\d{4}$") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("000") Then

                ' Among numbers starting with "000", only the exact literal "000-00-0000" is left
                ' without a message here.
                If formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then

                    ' For example, "000-12-3456" gets this message, while "000-00-0000" passes
                    ' this method's SSN checks without any entry.
                    RetErrors.Add("Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.")

                End If

            End If

        End If

        Dim qParamaters(1) As SQLiteParameter

        ' State codes are upper-cased before the lookup, so the parameter is always in upper case
        ' whatever the user typed.
        qParamaters(0) = New SQLiteParameter("@StateCode", formVm.StateCode2Reported.ToUpper)
        Dim stateDatas As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, qParamaters)

        ' A separate parameter array is used for the Correct code, so the Reported and Correct
        ' lookups for a line each have their own parameter object.
        Dim qParams(1) As SQLiteParameter

        qParams(0) = New SQLiteParameter("@StateCode", formVm.StateCode2Correct.ToUpper)
        Dim stateCorrectDatas As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, qParams)
        ' The row checks run unless both result tables are Nothing.
        If Not (stateDatas.Tables(0) Is Nothing And stateCorrectDatas.Tables(0) Is Nothing) Then
            'This is For only the US States
            If stateDatas.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Reported) Then
                ' This key differs from the "Validation Box 15_2 PRE" key that GeneralValidations
                ' may add for the same PRE_STATE2 field. One field can therefore carry both an
                ' unknown-state message and a missing-state message.
                RetErrors.Add("Valid PRE_STATE2|PRE_STATE2", "State '" + formVm.StateCode2Reported + "' is invalid.")
            End If

            ' And does not short-circuit, so Rows.Count is read even when StateCode2Correct is
            ' empty. Only no row combined with a non-empty code adds the message; for example, if
            ' the lookup for "ZZ" returns no row, "State 'ZZ' is invalid." is added.
            If stateCorrectDatas.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2Correct) Then

                ' The message quotes StateCode2Correct itself, not the upper-cased copy that was
                ' passed to the query.
                RetErrors.Add("Valid CORR_STATE2|CORR_STATE2", "State '" + formVm.StateCode2Correct + "' is invalid.")

            End If
        End If


        qParamaters(0) = New SQLiteParameter("@StateCode", formVm.StateCode1Reported.ToUpper)
        Dim stateDatasC As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, qParamaters)

        qParams(0) = New SQLiteParameter("@StateCode", formVm.StateCode1Correct.ToUpper)
        Dim stateCorrectDatasC As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, qParams)
        If Not (stateDatasC.Tables(0) Is Nothing And stateCorrectDatasC.Tables(0) Is Nothing) Then
            'This is For only the US States

            If stateDatasC.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Reported) Then
                RetErrors.Add("Valid PRE_STATE1|PRE_STATE1", "State '" + formVm.StateCode1Reported + "' is invalid.")
            End If
            If stateCorrectDatasC.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1Correct) Then
                RetErrors.Add("Valid CORR_STATE1|CORR_STATE1", "State '" + formVm.StateCode1Correct + "' is invalid.")
            End If
        End If

        ' An empty name matches, because the character class may repeat zero times. The class
        ' allows letters, digits, spaces, apostrophes, hyphens and periods. Both EntityName1 and
        ' EntityName2 are tested, and either one failing adds a single message.
        If (Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName1, "(^[a-zA-Z0-9' '\'\-\.]*$)") Or Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName2, "(^[a-zA-Z0-9' '\'\-\.]*$)")) Then
            ' Unlike the other keys in this method, this one has no "|field" part. Or evaluates
            ' both IsMatch calls, so EntityName1 and EntityName2 must both be non-Nothing, since
            ' Regex.IsMatch throws ArgumentNullException on a Nothing input. For example, "Smith &
            ' Sons" fails on "&" and adds this one message.
            RetErrors.Add("Validation EmployerName", "Invalid Employer Name. Employer's name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
        End If

        ' The Kind checks apply only when the filer's tax id is not marked as an SSN. When both
        ' values are missing, a single combined message replaces the two separate ones.
        If Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn Then
            ' IsNullOrWhiteSpace treats a value made only of spaces as missing, so "   " in both
            ' Kind fields gives the combined BothKind message.
            If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) AndAlso String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
                ' The combined case sits in the If branch, so the two separate messages below can
                ' never be added alongside it in one run.
                RetErrors.Add("Validation BothKind|TIN", "Kind of Payer and Kind of Employer are required.")

            Else
                ' This branch is reached when at least one Kind field is filled. For example, a
                ' filled KindOfEmployer with an empty KindOfPayer adds only this message.
                If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
                    RetErrors.Add("Validation EmployerKind|TIN", "'Kind of Payer' is required.")
                End If
                ' Within this Else branch at most one of the two Kind messages can be added,
                ' because the If above already took the case where both are blank.
                If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) Then
                    RetErrors.Add("Validation EmployeeKind|TIN", "'Kind of Employer' is required.")
                End If
            End If
        End If

        ' This checks the shape of the filer TaxId on its own, independent of IsTaxIdSsn. A dashed
        ' 3-2-4 value is rejected even when the flag above allowed the Kind checks to be skipped.
        If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            ' The pattern has no anchors, so it matches anywhere inside the value. Both
            ' "123-45-6789" and "x123-45-67890" match, while an EIN shaped "12-3456789" does not.
            RetErrors.Add("Validation EmployerSSN same as TIN|TIN", "Invalid Employer EIN entered. An SSN cannot be used as the Employer EIN when filing a W-2C form.")
        End If

        ' The three values are read once into locals. employerState comes from the filer, while
        ' the country and state of the employee come from the recipient.
        Dim employerState As String = formVm.CurrRecipientVm.ParentFilerVm.StateOrProvince
        Dim employeeCountry As String = formVm.CurrRecipientVm.CountryCode
        Dim employeeState As String = formVm.CurrRecipientVm.StateOrProvince

        ' This country test is case-sensitive and applies whatever the state fields hold. The
        ' territory state checks below run only when the country code is "us" in any case.
        If (employeeCountry.Equals("VI")) Then
            ' Only an exact "VI" matches, so " VI" with a leading space does not. Because Equals
            ' is called on employeeCountry itself, the recipient's CountryCode must not be Nothing
            ' when this runs.
            RetErrors.Add("Validation EmployeeCountry VG and VI|ZIP", "Form W-2C cannot be filed with this country: Virgin Islands British (VI).")
        End If
        ' The ElseIf chain stops at the first hit, with employer codes tested before employee
        ' codes. At most one territory message is therefore added, even when both states are
        ' territories. The state comparisons are case-sensitive.
        If formVm.CurrRecipientVm.CountryCode.ToLower = "us" Then
            ' The territory chain is gated on the employee's country code, so the employer's state
            ' is tested only when the employee's CountryCode is "us". employerState is read first
            ' and must be non-Nothing at that point.
            If (employerState.Equals("GU")) Then
                ' Each branch uses a key that names both the party and the state, such as
                ' "EmployerState GU", although all ten branches share one message text.
                RetErrors.Add("Validation EmployerState GU|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employerState.Equals("PR")) Then
                RetErrors.Add("Validation EmployerState PR|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employerState.Equals("MP")) Then
                RetErrors.Add("Validation EmployerState MP|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employerState.Equals("VI")) Then
                RetErrors.Add("Validation EmployerState VI|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employerState.Equals("AS")) Then
                ' AS is the last employer test. employeeState is read only when employerState
                ' matches none of the five codes.
                RetErrors.Add("Validation EmployerState AS|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employeeState.Equals("GU")) Then
                ' For example, an employer in "TX" with an employee in "GU" reaches this branch.
                ' An employer in "PR" with an employee in "GU" stops at the employer PR branch and
                ' adds only that message.
                RetErrors.Add("Validation EmployeeState GU|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employeeState.Equals("PR")) Then
                RetErrors.Add("Validation EmployeeState PR|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employeeState.Equals("MP")) Then
                RetErrors.Add("Validation EmployeeState MP|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employeeState.Equals("VI")) Then
                RetErrors.Add("Validation EmployeeState VI|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            ElseIf (employeeState.Equals("AS")) Then
                ' If neither state is one of the five codes, the chain adds nothing.
                RetErrors.Add("Validation EmployeeState AS|ZIP", "You have entered an invalid state. Form W-2C cannot be filed with Guam [GU], Virgin Islands [VI], Puerto Rico [PR], Mariana Islands [MP], or American Samoa [AS].")
            End If
        End If

        ' With Box E checked, at least one of Box F or Box G must be filled. Every amount, code,
        ' checkbox, state and locality field in Boxes 1-20 must then be empty; any one filled
        ' value adds a single message keyed to PRE_BOX1.
        If formVm.IsCorrectedNameOrSsn Then
            ' Only emptiness is tested, so a Box F value of "0" counts as filled and satisfies the
            ' rule. This matches the message's note that Box F can be zero.
            If String.IsNullOrEmpty(formVm.ReportedSsn) AndAlso String.IsNullOrEmpty(formVm.ReportedName) Then
                ' This key and the key of the filled-boxes rule below differ in their field part,
                ' so both messages can be added in the same Box E run.
                RetErrors.Add("Validation Correct SSN_NAME|CORR_CHECK", "Boxes F and/or G must have a value when Box E is checked.  Box F can be zero.")
            End If

            'Wages
            If Not String.IsNullOrEmpty(formVm.WagesReported) OrElse
            Not String.IsNullOrEmpty(formVm.WagesCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.FederalTaxReported) OrElse
            Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.SSwagesReported) OrElse
            Not String.IsNullOrEmpty(formVm.SSwagesCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.SStaxReported) OrElse
            Not String.IsNullOrEmpty(formVm.SStaxCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.MedicareWagesReported) OrElse
            Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.MedicareTaxReported) OrElse
            Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.SStipsReported) OrElse
            Not String.IsNullOrEmpty(formVm.SStipsCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.AllocatedTipsReported) OrElse
            Not String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.DependentCareReported) OrElse
            Not String.IsNullOrEmpty(formVm.DependentCareCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) OrElse
            Not String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedCodeA) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectCodeA) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedCodeB) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectCodeB) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedCodeC) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectCodeC) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedCodeD) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectCodeD) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedAmtA) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectAmtA) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedAmtB) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectAmtB) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedAmtC) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectAmtC) OrElse
            Not String.IsNullOrEmpty(formVm.ReportedAmtD) OrElse
            Not String.IsNullOrEmpty(formVm.CorrectAmtD) OrElse
            formVm.IsStatutoryEmployeeReported OrElse
            formVm.IsStatutoryEmployeeCorrect OrElse
            formVm.IsRetirementPlanReported OrElse
            formVm.IsRetirementPlanCorrect OrElse
            formVm.IsThirdPartySickPayReported OrElse
            formVm.IsThirdPartySickPayCorrect OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine3Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt3Reported) OrElse
            Not String.IsNullOrEmpty(formVm.OtherLine3Correct) OrElse
            Not String.IsNullOrEmpty(formVm.OtherAmt3Correct) OrElse
            Not String.IsNullOrEmpty(formVm.TTOC1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.TTOC1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.TTOC2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.TTOC2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.StateCode1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.StateCode1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.StateId1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.StateId1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateTax1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.LocalityName1Reported) OrElse
            Not String.IsNullOrEmpty(formVm.LocalityName1Correct) OrElse
            Not String.IsNullOrEmpty(formVm.StateCode2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.StateCode2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.StateId2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.StateId2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateWages2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateTax2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) OrElse
            Not String.IsNullOrEmpty(formVm.LocalityName2Reported) OrElse
            Not String.IsNullOrEmpty(formVm.LocalityName2Correct) Then

                ' OrElse stops at the first filled value, so the result is one message whether one
                ' box or many are filled. The statutory employee, retirement plan and third-party
                ' sick pay values are Boolean flags, so a ticked flag counts as filled just like
                ' text.
                RetErrors.Add("Validation Correct SSN_NAME|PRE_BOX1", "When Box E is checked, you cannot fill out any of Boxes 1-20.")

            End If
        End If

        ' This test and the Box E block above cover the two values of IsCorrectedNameOrSsn, so
        ' exactly one of them runs for any form.
        If formVm.IsCorrectedNameOrSsn = False Then

            ' With Box E unchecked, a Reported SSN paired with a current TaxId, or a Reported name
            ' paired with both current first and last names, means Box E should have been checked.
            If (Not String.IsNullOrEmpty(formVm.ReportedSsn) AndAlso Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId)) OrElse
                    (Not String.IsNullOrEmpty(formVm.ReportedName) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast)) Then

                ' For example, a Box F of "123-45-6789" with a current TaxId and Box E unchecked
                ' adds this message. A Box G name adds it only when both the current first name
                ' and last name are filled.
                RetErrors.Add("Validation Correct SSN|CORR_CHECK", "Box E is required when Previously reported SSN (Box F) and/or Name (Box G) are filled.")

            End If

            ' The Medicare Govt. Emp. requirements run in addition to the general rules, not
            ' instead of them. GeneralValidations only skips its blank-form check and the Box 3-7
            ' equality checks for this payer kind.
            If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp.") Then
                ' The comparison is an exact string match, so only a KindOfPayer of exactly
                ' "Medicare Govt. Emp." triggers the extra Box 3-7 requirement.
                ValidateMedicareGovt(formVm)
            End If

            ' GeneralValidations runs only when Box E is unchecked. Every amount relationship, Box
            ' 15-20 pairing and Box 12 code check inside it is therefore skipped for name or SSN
            ' corrections.
            GeneralValidations(formVm)

        End If

    End Sub

    ''' <summary>
    ''' This holds the cross-box rules for an amount correction: the blank-form rule, the household
    ''' minimum, the limits and orderings between boxes, the "Correct equals Reported" rules, the
    ''' pairing of Reported and Correct values in both directions, and the Box 12 code list. All
    ''' messages are added to RetErrors; nothing here stops early.
    ''' </summary>
    Private Sub GeneralValidations(ByRef formVm As IrsFormW2CVm)

        ' The Medicare payer kind is excused from this blank-form rule because
        ' ValidateMedicareGovt already requires Boxes 3-7 on both sides.
        If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Medicare Govt. Emp.") Then

            'Wages
            If String.IsNullOrEmpty(formVm.WagesReported) _
        AndAlso String.IsNullOrEmpty(formVm.WagesCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.FederalTaxReported) _
        AndAlso String.IsNullOrEmpty(formVm.FederalTaxCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.SSwagesReported) _
        AndAlso String.IsNullOrEmpty(formVm.SSwagesCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.SStaxReported) _
        AndAlso String.IsNullOrEmpty(formVm.SStaxCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.MedicareWagesReported) _
        AndAlso String.IsNullOrEmpty(formVm.MedicareWagesCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.MedicareTaxReported) _
        AndAlso String.IsNullOrEmpty(formVm.MedicareTaxCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.SStipsReported) _
        AndAlso String.IsNullOrEmpty(formVm.SStipsCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.AllocatedTipsReported) _
        AndAlso String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.DependentCareReported) _
        AndAlso String.IsNullOrEmpty(formVm.DependentCareCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) _
        AndAlso String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) _
        AndAlso String.IsNullOrEmpty(formVm.ReportedAmtA) _
        AndAlso String.IsNullOrEmpty(formVm.CorrectAmtA) _
        AndAlso String.IsNullOrEmpty(formVm.ReportedAmtB) _
        AndAlso String.IsNullOrEmpty(formVm.CorrectAmtB) _
        AndAlso String.IsNullOrEmpty(formVm.ReportedAmtC) _
        AndAlso String.IsNullOrEmpty(formVm.CorrectAmtC) _
        AndAlso String.IsNullOrEmpty(formVm.ReportedAmtD) _
        AndAlso String.IsNullOrEmpty(formVm.CorrectAmtD) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt2Correct) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt3Reported) _
        AndAlso String.IsNullOrEmpty(formVm.OtherAmt3Correct) _
        AndAlso String.IsNullOrEmpty(formVm.TTOC1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.TTOC1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.TTOC2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.TTOC2Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateWages1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateWages1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateTax1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateTax1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateWages2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateWages2Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateTax2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtStateTax2Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) _
        AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) Then

                ' The list covers amounts and TTOC values only. State codes, state IDs, locality
                ' names, Box 14a descriptions, Box 12 codes and the checkbox flags are not in it.
                ' A form whose only entry is LocalityName1Correct therefore still gets this
                ' message.
                RetErrors.Add("Validation Blank Box 1-20|PRE_BOX1", "You are required to fill out at least one Previously Reported box and Correct box or check Box E.")

            End If

        End If

        ' The payer-kind test is an exact match on "Household Employer". AndAlso stops before
        ' IsValidSsaAmount whenever either Box 3 side is empty.
        If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer" AndAlso
            Not String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso
            IsValidSsaAmount(formVm.SSwagesReported) AndAlso
            Not String.IsNullOrEmpty(formVm.SSwagesCorrect) AndAlso
            IsValidSsaAmount(formVm.SSwagesCorrect) Then

            ' Zero is allowed on both sides. Any positive amount under HouseHoldWageMinimum on
            ' either the Reported or the Correct side raises the error. The rule runs only when
            ' both sides are filled and valid.
            If (Convert.ToDecimal(Val(formVm.SSwagesReported)) > 0 AndAlso Convert.ToDouble(Convert.ToDecimal(Val(formVm.SSwagesReported))) < HouseHoldWageMinimum) OrElse
                (Convert.ToDecimal(Val(formVm.SSwagesCorrect)) > 0 AndAlso Convert.ToDouble(Convert.ToDecimal(Val(formVm.SSwagesCorrect))) < HouseHoldWageMinimum) Then
                ' The indexer assignment overwrites any message already stored under this key,
                ' while the Add calls elsewhere require keys that are not yet present.
                RetErrors("Validation HouseHold|CORR_BOX3") = "You have selected 'Household Employer' in the Payer Tabs; however, the amounts in Box 3 in Previously Reported and/or Correct information, is less than the Household Minimum of $1,000. Please enter $0 or at least $1,000 in Box 3."
            End If

        End If

        ' otherCorrect is a Double starting at 0. It stays 0 when no Box 14a Correct amount passes
        ' IsValidSsaAmount.
        Dim otherCorrect As Double = 0
        If IsValidSsaAmount(formVm.OtherAmt1Correct) Then
            otherCorrect = otherCorrect + Convert.ToDouble(Convert.ToDecimal(Val(formVm.OtherAmt1Correct)))
        End If
        If IsValidSsaAmount(formVm.OtherAmt2Correct) Then
            otherCorrect = otherCorrect + Convert.ToDouble(Convert.ToDecimal(Val(formVm.OtherAmt2Correct)))
        End If
        ' The three lines are tested independently, so a failing line contributes nothing and the
        ' other lines are still added.
        If IsValidSsaAmount(formVm.OtherAmt3Correct) Then
            otherCorrect = otherCorrect + Convert.ToDouble(Convert.ToDecimal(Val(formVm.OtherAmt3Correct)))
        End If
        ' otherCorrect holds the sum of the valid Box 14a Correct amounts. For example, lines of
        ' 100 and 50 plus an invalid third line give 150. The Box 2 rule runs when Box 1 Correct
        ' is a valid amount or that sum is positive.
        If (Not String.IsNullOrEmpty(formVm.WagesCorrect) AndAlso IsValidSsaAmount(formVm.WagesCorrect)) OrElse otherCorrect > 0 Then
            'box 2 should not be greater than the box 1 + box 14a
            If Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) AndAlso
                IsValidSsaAmount(formVm.FederalTaxCorrect) AndAlso
                (Convert.ToDouble(Convert.ToDecimal(Val(formVm.WagesCorrect))) + otherCorrect < Convert.ToDouble(Convert.ToDecimal(Val(formVm.FederalTaxCorrect)))) Then

                ' Box 1 also goes through Val, so when only the Box 14a total opened this block,
                ' an empty Box 1 counts as 0. For example, a valid Box 14a Correct of 100, an
                ' empty Box 1 Correct and a valid Box 2 Correct of 150 give 0 + 100 < 150 and add
                ' the message. A Box 2 of exactly 100 passes.
                RetErrors("Validation Box 1 and 14a|CORR_BOX14_1_Amt") = "Amount in Box 2 Correct Information cannot be greater than amounts in Box 1 + Box 14a Correct Information."

            End If
        End If


        ' box 3 + box 7 cannot exceed the social security wage limit (can be less)
        If IsValidSsaAmount(formVm.SSwagesReported) AndAlso IsValidSsaAmount(formVm.SStipsReported) AndAlso
            Convert.ToDecimal(Val(formVm.SSwagesReported)) + Convert.ToDecimal(Val(formVm.SStipsReported)) > Convert.ToDecimal(SocialWagesAmount) Then
            ' The limit is compared strictly, so a Box 3 plus Box 7 total exactly equal to
            ' SocialWagesAmount passes. SocialWagesAmount is the number compared, while
            ' SocialWages supplies the text shown in the message.
            RetErrors("Validation Max Box 3 and 7 Reported|PRE_BOX3") = "Box 3 Previously Reported plus Box 7 Previously Reported cannot exceed " & SocialWages & "."
        End If

        If IsValidSsaAmount(formVm.SSwagesCorrect) AndAlso IsValidSsaAmount(formVm.SStipsCorrect) AndAlso
            Convert.ToDecimal(Val(formVm.SSwagesCorrect)) + Convert.ToDecimal(Val(formVm.SStipsCorrect)) > Convert.ToDecimal(SocialWagesAmount) Then
            ' The Correct side is tested on its own. The Reported and Correct totals can each
            ' exceed the limit and add separate messages under different keys.
            RetErrors("Validation Max Box 3 and 7 Correct|CORR_BOX3") = "Box 3 Correct Information plus Box 7 Correct Information cannot exceed " & SocialWages & "."
        End If

        ' Box 4 Reported is compared alone with SocialTaxAmount, and a value equal to it passes.
        ' SocialTax supplies the text in the message.
        If IsValidSsaAmount(formVm.SStaxReported) AndAlso Convert.ToDecimal(Val(formVm.SStaxReported)) > Convert.ToDecimal(SocialTaxAmount) Then
            RetErrors("Validation Max Box 4PRE|PRE_BOX4") = "Box 4 Previously Reported cannot exceed " & SocialTax & "."
        End If

        If IsValidSsaAmount(formVm.SStaxCorrect) AndAlso Convert.ToDecimal(Val(formVm.SStaxCorrect)) > Convert.ToDecimal(SocialTaxAmount) Then
            ' The Correct side uses the same limit with its own key, so both Box 4 messages can
            ' appear together.
            RetErrors("Validation Max Box 4CORR|CORR_BOX4") = "Box 4 Correct Information cannot exceed " & SocialTax & "."
        End If

        ' The rule that Box 4 must be below Box 3 is applied only to the Correct side. This method
        ' has no matching rule for the Previously Reported values.
        If Not String.IsNullOrEmpty(formVm.SSwagesCorrect) _
            AndAlso IsValidSsaAmount(formVm.SSwagesCorrect) _
            AndAlso IsValidSsaAmount(formVm.SStaxCorrect) Then

            ' Box 4 Correct must be strictly below Box 3 Correct, so equal values fail. For
            ' example, 1000 in both boxes fails, while 1000 and 62 passes.
            If (Convert.ToDecimal(Val(formVm.SSwagesCorrect)) <= Convert.ToDecimal(Val(formVm.SStaxCorrect))) Then
                RetErrors("Validation Box 3 and 4 amt|CORR_BOX3") = "Box 4 Correct Information must be less than Box 3 Correct Information."
            End If

        End If

        ' box 5 should be >= boxes 3 and 7
        If Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso IsValidSsaAmount(formVm.MedicareWagesCorrect) AndAlso
            IsValidSsaAmount(formVm.SSwagesCorrect) AndAlso
            IsValidSsaAmount(formVm.SStipsCorrect) AndAlso
            (Val(formVm.MedicareWagesCorrect) < (Val(formVm.SSwagesCorrect) + Val(formVm.SStipsCorrect))) Then
            ' Val returns Doubles, so the comparison is done in Double. For example, valid Correct
            ' amounts of Box 3 800, Box 7 200 and Box 5 900 give 900 < 1000 and add the message,
            ' which is keyed to CORR_BOX7 rather than Box 5. A Box 5 of exactly 1000 passes.
            RetErrors("Validation Total Box 5, 3 and 7CORR|CORR_BOX7") = "Box 5 Correct Information must be equal to or greater than the total of Boxes 3 and 7 Correct Information."
        End If

        If Not String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso IsValidSsaAmount(formVm.MedicareWagesReported) AndAlso
            IsValidSsaAmount(formVm.SSwagesReported) AndAlso
            IsValidSsaAmount(formVm.SStipsReported) AndAlso
            (Val(formVm.MedicareWagesReported) < (Val(formVm.SSwagesReported) + Val(formVm.SStipsReported))) Then
            ' The Reported side applies the same rule under its own key on PRE_BOX7. For example,
            ' Box 5 of 1000 against Box 3 of 1000 and Box 7 of 0 passes.
            RetErrors("Validation Total Box 5, 3 and 7PRE|PRE_BOX7") = "Box 5 Previously Reported must be equal to or greater than the total of Boxes 3 and 7 Previously Reported."
        End If

        ' box 6 should be <= box 5
        If Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso IsValidSsaAmount(formVm.MedicareWagesCorrect) AndAlso
            IsValidSsaAmount(formVm.MedicareTaxCorrect) AndAlso
            (Val(formVm.MedicareWagesCorrect) < Val(formVm.MedicareTaxCorrect)) Then
            ' Only a Box 6 larger than Box 5 fails, and equal amounts pass. For example, a Box 5
            ' Correct of 500 with a Box 6 Correct of 501 adds the message. There is no
            ' Reported-side version of this rule here.
            RetErrors("Validation Box 5 and 6 amt|CORR_BOX6") = "Box 6 Correct Information cannot be greater than Box 5 Correct Information."
        End If


        If Not String.IsNullOrEmpty(formVm.AmtStateTax1Reported) OrElse Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported) Then
            If String.IsNullOrEmpty(formVm.StateCode1Reported) OrElse String.IsNullOrEmpty(formVm.StateId1Reported) Then
                RetErrors("Validation Box 15_1 PRE|PRE_STATE1") = "Box 15: State and State ID - Previously Reported - are required."
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) OrElse Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct) Then
            If String.IsNullOrEmpty(formVm.StateCode1Correct) OrElse String.IsNullOrEmpty(formVm.StateId1Correct) Then
                RetErrors("Validation Box 15_1 Correct|CORR_STATE1") = "Box 15: State and State ID - Correct Information - are required."
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateTax2Reported) OrElse Not String.IsNullOrEmpty(formVm.AmtStateWages2Reported) Then
            If String.IsNullOrEmpty(formVm.StateCode2Reported) OrElse String.IsNullOrEmpty(formVm.StateId2Reported) Then
                RetErrors("Validation Box 15_2 PRE|PRE_STATE2") = "Box 15: State and State ID - Previously Reported - are required."
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) OrElse Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct) Then
            If String.IsNullOrEmpty(formVm.StateCode2Correct) OrElse String.IsNullOrEmpty(formVm.StateId2Correct) Then
                ' This completes the four state-line requirements, one for each side and line.
                RetErrors("Validation Box 15_2 Correct|CORR_STATE2") = "Box 15: State and State ID - Correct Information - are required."
            End If
        End If


        ' box 19 should be <= box 18
        If Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) AndAlso IsValidSsaAmount(formVm.AmtLocalWages1Correct) AndAlso IsValidSsaAmount(formVm.AmtLocalTax1Correct) AndAlso (Val(formVm.AmtLocalWages1Correct) < Val(formVm.AmtLocalTax1Correct)) Then
            RetErrors("Validation Box 18a and 19a amt|CORR_LC_TAX1") = "Amount in Box 19 Correct Information cannot be greater than the amount in Box 18 Correct Information."
        End If

        If Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) AndAlso IsValidSsaAmount(formVm.AmtLocalWages2Correct) AndAlso IsValidSsaAmount(formVm.AmtLocalTax2Correct) AndAlso (Val(formVm.AmtLocalWages2Correct) < Val(formVm.AmtLocalTax2Correct)) Then
            RetErrors.Add("Validation Box 18b and 19b amt|CORR_LC_TAX2", "Amount in Box 19 Correct Information cannot be greater than the amount in Box 18 Correct Information.")
        End If

        ' Val reads both sides as numbers, so "100" and "100.00" count as equal and raise the
        ' error. Both values must also be numeric and pass IsValidSsaAmount. An empty Previously
        ' Reported value never triggers this rule.
        If (IsNumeric(formVm.WagesReported)) AndAlso (IsNumeric(formVm.WagesCorrect)) AndAlso IsValidSsaAmount(formVm.WagesReported) AndAlso IsValidSsaAmount(formVm.WagesCorrect) AndAlso (Val(formVm.WagesReported) = Val(formVm.WagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.WagesReported)) Then
            RetErrors.Add("Validation Box 1 equal|PRE_BOX1", "Box 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.FederalTaxReported)) AndAlso (IsNumeric(formVm.FederalTaxCorrect)) AndAlso IsValidSsaAmount(formVm.FederalTaxReported) AndAlso IsValidSsaAmount(formVm.FederalTaxCorrect) AndAlso (Val(formVm.FederalTaxReported) = Val(formVm.FederalTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxReported)) Then
            ' Box 2 follows the Box 1 pattern. For example, a valid Reported "250" and Correct
            ' "250.00" count as equal. An empty Reported value is left to the Reported-blank rules
            ' further down.
            RetErrors.Add("Validation Box 2 equal|PRE_BOX2", "Box 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        ' For Medicare Govt. Emp., Boxes 3-7 may hold the same value on both sides, since
        ' ValidateMedicareGovt requires them to be filled.
        If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Medicare Govt. Emp." Then

            ' Each of Boxes 3-7 has its own key, so several unchanged boxes produce several
            ' messages in one run.
            If (IsNumeric(formVm.SSwagesReported)) AndAlso (IsNumeric(formVm.SSwagesCorrect)) AndAlso IsValidSsaAmount(formVm.SSwagesReported) AndAlso IsValidSsaAmount(formVm.SSwagesCorrect) AndAlso (Val(formVm.SSwagesReported) = Val(formVm.SSwagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesReported)) Then
                RetErrors.Add("Validation Box 3 equal|PRE_BOX3", "Box 3: The Correct Information value cannot be equal to the Previously Reported value.")
            End If

            If (IsNumeric(formVm.SStaxReported)) AndAlso (IsNumeric(formVm.SStaxCorrect)) AndAlso IsValidSsaAmount(formVm.SStaxReported) AndAlso IsValidSsaAmount(formVm.SStaxCorrect) AndAlso (Val(formVm.SStaxReported) = Val(formVm.SStaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStaxReported)) Then
                RetErrors.Add("Validation Box 4 equal|PRE_BOX4", "Box 4: The Correct Information value cannot be equal to the Previously Reported value.")
            End If

            ' Like the other boxes in this block, the Box 5 test is skipped entirely when the
            ' payer kind is "Medicare Govt. Emp.".
            If (IsNumeric(formVm.MedicareWagesReported)) AndAlso (IsNumeric(formVm.MedicareWagesCorrect)) AndAlso IsValidSsaAmount(formVm.MedicareWagesReported) AndAlso IsValidSsaAmount(formVm.MedicareWagesCorrect) AndAlso (Val(formVm.MedicareWagesReported) = Val(formVm.MedicareWagesCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesReported)) Then
                RetErrors.Add("Validation Box 5 equal|PRE_BOX5", "Box 5: The Correct Information value cannot be equal to the Previously Reported value.")
            End If

            If (IsNumeric(formVm.MedicareTaxReported)) AndAlso (IsNumeric(formVm.MedicareTaxCorrect)) AndAlso IsValidSsaAmount(formVm.MedicareTaxReported) AndAlso IsValidSsaAmount(formVm.MedicareTaxCorrect) AndAlso (Val(formVm.MedicareTaxReported) = Val(formVm.MedicareTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxReported)) Then
                RetErrors.Add("Validation Box 6 equal|PRE_BOX6", "Box 6: The Correct Information value cannot be equal to the Previously Reported value.")
            End If

            If (IsNumeric(formVm.SStipsReported)) AndAlso (IsNumeric(formVm.SStipsCorrect)) AndAlso IsValidSsaAmount(formVm.SStipsReported) AndAlso IsValidSsaAmount(formVm.SStipsCorrect) AndAlso (Val(formVm.SStipsReported) = Val(formVm.SStipsCorrect) AndAlso Not String.IsNullOrEmpty(formVm.SStipsReported)) Then
                RetErrors.Add("Validation Box 7 equal|PRE_BOX7", "Box 7: The Correct Information value cannot be equal to the Previously Reported value.")
            End If

        End If

        ' Boxes 8, 10 and 11 sit outside the payer-kind test, so their equal-value rule applies to
        ' every payer kind, including "Medicare Govt. Emp.".
        If (IsNumeric(formVm.AllocatedTipsReported)) AndAlso (IsNumeric(formVm.AllocatedTipsCorrect)) AndAlso IsValidSsaAmount(formVm.AllocatedTipsReported) AndAlso IsValidSsaAmount(formVm.AllocatedTipsCorrect) AndAlso (Val(formVm.AllocatedTipsReported) = Val(formVm.AllocatedTipsCorrect) AndAlso Not String.IsNullOrEmpty(formVm.AllocatedTipsReported)) Then
            RetErrors.Add("Validation Box 8 equal|PRE_BOX8", "Box 8: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.DependentCareReported)) AndAlso (IsNumeric(formVm.DependentCareCorrect)) AndAlso IsValidSsaAmount(formVm.DependentCareReported) AndAlso IsValidSsaAmount(formVm.DependentCareCorrect) AndAlso (Val(formVm.DependentCareReported) = Val(formVm.DependentCareCorrect) AndAlso Not String.IsNullOrEmpty(formVm.DependentCareReported)) Then
            RetErrors.Add("Validation Box 10 equal|PRE_BOX10", "Box 10: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.NonqualifiedPlansReported)) AndAlso (IsNumeric(formVm.NonqualifiedPlansCorrect)) AndAlso IsValidSsaAmount(formVm.NonqualifiedPlansReported) AndAlso IsValidSsaAmount(formVm.NonqualifiedPlansCorrect) AndAlso (Val(formVm.NonqualifiedPlansReported) = Val(formVm.NonqualifiedPlansCorrect) AndAlso Not String.IsNullOrEmpty(formVm.NonqualifiedPlansReported)) Then
            RetErrors.Add("Validation Box 11 equal|PRE_BOX11", "Box 11: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        ' For Box 12 the amounts and the codes must both match before this counts as unchanged.
        ' The same amount under a different code is accepted as a correction.
        If (IsNumeric(formVm.ReportedAmtA)) AndAlso (IsNumeric(formVm.CorrectAmtA)) AndAlso IsValidSsaAmount(formVm.ReportedAmtA) AndAlso IsValidSsaAmount(formVm.CorrectAmtA) AndAlso (Val(formVm.ReportedAmtA) = Val(formVm.CorrectAmtA) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtA) AndAlso formVm.ReportedCodeA = formVm.CorrectCodeA) Then
            ' For example, Reported 12a code "D" with a valid 500 and Correct 12a code "D" with
            ' 500 add this message. Changing only the Correct code to "E" makes it pass.
            RetErrors.Add("Validation Box 12a equal|PRE_CODE12A", "Box 12a: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.ReportedAmtB)) AndAlso (IsNumeric(formVm.CorrectAmtB)) AndAlso IsValidSsaAmount(formVm.ReportedAmtB) AndAlso IsValidSsaAmount(formVm.CorrectAmtB) AndAlso (Val(formVm.ReportedAmtB) = Val(formVm.CorrectAmtB) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtB) AndAlso formVm.ReportedCodeB = formVm.CorrectCodeB) Then
            ' Boxes 12b-12d repeat the 12a rule line by line. Codes and amounts are compared only
            ' within the same line, so 12a is never compared with 12b.
            RetErrors.Add("Validation Box 12b equal|PRE_CODE12B", "Box 12b: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.ReportedAmtC)) AndAlso (IsNumeric(formVm.CorrectAmtC)) AndAlso IsValidSsaAmount(formVm.ReportedAmtC) AndAlso IsValidSsaAmount(formVm.CorrectAmtC) AndAlso (Val(formVm.ReportedAmtC) = Val(formVm.CorrectAmtC) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtC) AndAlso formVm.ReportedCodeC = formVm.CorrectCodeC) Then
            RetErrors.Add("Validation Box 12c equal|PRE_CODE12C", "Box 12c: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.ReportedAmtD)) AndAlso (IsNumeric(formVm.CorrectAmtD)) AndAlso IsValidSsaAmount(formVm.ReportedAmtD) AndAlso IsValidSsaAmount(formVm.CorrectAmtD) AndAlso (Val(formVm.ReportedAmtD) = Val(formVm.CorrectAmtD) AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtD) AndAlso formVm.ReportedCodeD = formVm.CorrectCodeD) Then
            RetErrors.Add("Validation Box 12d equal|PRE_CODE12D", "Box 12d: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        ' For Box 14a the description text must also match. A changed description with the same
        ' amount is accepted.
        If (IsNumeric(formVm.OtherAmt1Reported)) AndAlso (IsNumeric(formVm.OtherAmt1Correct)) AndAlso IsValidSsaAmount(formVm.OtherAmt1Reported) AndAlso IsValidSsaAmount(formVm.OtherAmt1Correct) AndAlso (Val(formVm.OtherAmt1Reported) = Val(formVm.OtherAmt1Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt1Reported) AndAlso formVm.OtherLine1Reported = formVm.OtherLine1Correct) Then
            RetErrors.Add("Validation Box 14a_1 equal|PRE_BOX14a_1_Amt", "Box 14a Line 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.OtherAmt2Reported)) AndAlso (IsNumeric(formVm.OtherAmt2Correct)) AndAlso IsValidSsaAmount(formVm.OtherAmt2Reported) AndAlso IsValidSsaAmount(formVm.OtherAmt2Correct) AndAlso (Val(formVm.OtherAmt2Reported) = Val(formVm.OtherAmt2Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt2Reported) AndAlso formVm.OtherLine2Reported = formVm.OtherLine2Correct) Then
            RetErrors.Add("Validation Box 14a_2 equal|PRE_BOX14a_2_Amt", "Box 14a Line 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.OtherAmt3Reported)) AndAlso (IsNumeric(formVm.OtherAmt3Correct)) AndAlso IsValidSsaAmount(formVm.OtherAmt3Reported) AndAlso IsValidSsaAmount(formVm.OtherAmt3Correct) AndAlso (Val(formVm.OtherAmt3Reported) = Val(formVm.OtherAmt3Correct) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt3Reported) AndAlso formVm.OtherLine3Reported = formVm.OtherLine3Correct) Then
            RetErrors.Add("Validation Box 14a_3 equal|PRE_BOX14a_3_Amt", "Box 14a Line 3: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        ' Equality is tested only in the first branch whose two TTOC values are both numeric. For
        ' example, TTOC1Reported "1" with TTOC1Correct "2" takes the first branch and passes, so
        ' an equal TTOC2 pair is not compared in that run.
        If (IsNumeric(formVm.TTOC1Reported)) AndAlso (IsNumeric(formVm.TTOC1Correct)) Then
            ' Equal text raises the error. Differing text passes even if the two values would be
            ' numerically equal.
            If (formVm.TTOC1Reported = formVm.TTOC1Correct) Then
                RetErrors.Add("Validation Box 14b_1 equal|PRE_BOX14b_1", "Box 14b TTOC: The Correct Information value cannot be equal to the Previously Reported value.")
            End If
        ElseIf (IsNumeric(formVm.TTOC2Reported)) AndAlso (IsNumeric(formVm.TTOC2Correct)) Then
            If (formVm.TTOC2Reported = formVm.TTOC2Correct) Then
                RetErrors.Add("Validation Box 14b_2 equal|PRE_BOX14b_2", "Box 14b TTOC: The Correct Information value cannot be equal to the Previously Reported value.")
            End If
        ElseIf (IsNumeric(formVm.TTOC1Reported)) AndAlso (IsNumeric(formVm.TTOC2Correct)) Then
            If (formVm.TTOC1Reported = formVm.TTOC2Correct) Then
                RetErrors.Add("Validation Box 14b mix 1 and 2 equal|CORR_BOX14b_2", "Box 14b TTOC: The Correct Information value cannot be equal to the Previously Reported value.")
            End If
        ElseIf (IsNumeric(formVm.TTOC2Reported)) AndAlso (IsNumeric(formVm.TTOC1Correct)) Then
            If (formVm.TTOC2Reported = formVm.TTOC1Correct) Then
                ' The last cross-line case is the mirror of the one above and is keyed to
                ' CORR_BOX14b_1.
                RetErrors.Add("Validation Box 14b mix 2 and 1 equal|CORR_BOX14b_1", "Box 14b TTOC: The Correct Information value cannot be equal to the Previously Reported value.")
            End If
        End If

        If (IsNumeric(formVm.AmtStateWages1Reported)) AndAlso (IsNumeric(formVm.AmtStateWages1Correct)) AndAlso IsValidSsaAmount(formVm.AmtStateWages1Reported) AndAlso IsValidSsaAmount(formVm.AmtStateWages1Correct) AndAlso (Val(formVm.AmtStateWages1Reported) = Val(formVm.AmtStateWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported)) Then
            RetErrors.Add("Validation Box 16_1 equal|PRE_ST_WAGE1", "Box 16 State wages Line 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If
        If (IsNumeric(formVm.AmtStateWages2Reported)) AndAlso (IsNumeric(formVm.AmtStateWages2Correct)) AndAlso IsValidSsaAmount(formVm.AmtStateWages2Reported) AndAlso IsValidSsaAmount(formVm.AmtStateWages2Correct) AndAlso (Val(formVm.AmtStateWages2Reported) = Val(formVm.AmtStateWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages2Reported)) Then
            RetErrors.Add("Validation Box 16_2 equal|PRE_ST_WAGE2", "Box 16 State wages Line 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.AmtStateTax1Reported)) AndAlso (IsNumeric(formVm.AmtStateTax1Correct)) AndAlso IsValidSsaAmount(formVm.AmtStateTax1Reported) AndAlso IsValidSsaAmount(formVm.AmtStateTax1Correct) AndAlso (Val(formVm.AmtStateTax1Reported) = Val(formVm.AmtStateTax1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax1Reported)) Then
            RetErrors.Add("Validation Box 17_1 equal|PRE_ST_TAX1", "Box 17 State income tax Line 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If
        If (IsNumeric(formVm.AmtStateTax2Reported)) AndAlso (IsNumeric(formVm.AmtStateTax2Correct)) AndAlso IsValidSsaAmount(formVm.AmtStateTax2Reported) AndAlso IsValidSsaAmount(formVm.AmtStateTax2Correct) AndAlso (Val(formVm.AmtStateTax2Reported) = Val(formVm.AmtStateTax2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax2Reported)) Then
            RetErrors.Add("Validation Box 17_2 equal|PRE_ST_TAX2", "Box 17 State income tax Line 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        ' The local boxes ignore the locality name. Equal Box 18 amounts add the message even when
        ' LocalityName1Reported and LocalityName1Correct differ.
        If (IsNumeric(formVm.AmtLocalWages1Reported)) AndAlso (IsNumeric(formVm.AmtLocalWages1Correct)) AndAlso IsValidSsaAmount(formVm.AmtLocalWages1Reported) AndAlso IsValidSsaAmount(formVm.AmtLocalWages1Correct) AndAlso (Val(formVm.AmtLocalWages1Reported) = Val(formVm.AmtLocalWages1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Reported)) Then
            RetErrors.Add("Validation Box 18_1 equal|PRE_LC_WAGE1", "Box 18 Local wages Line 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If
        If (IsNumeric(formVm.AmtLocalWages2Reported)) AndAlso (IsNumeric(formVm.AmtLocalWages2Correct)) AndAlso IsValidSsaAmount(formVm.AmtLocalWages2Reported) AndAlso IsValidSsaAmount(formVm.AmtLocalWages2Correct) AndAlso (Val(formVm.AmtLocalWages2Reported) = Val(formVm.AmtLocalWages2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Reported)) Then
            RetErrors.Add("Validation Box 18_2 equal|PRE_LC_WAGE2", "Box 18 Local wages Line 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        If (IsNumeric(formVm.AmtLocalTax1Reported)) AndAlso (IsNumeric(formVm.AmtLocalTax1Correct)) AndAlso IsValidSsaAmount(formVm.AmtLocalTax1Reported) AndAlso IsValidSsaAmount(formVm.AmtLocalTax1Correct) AndAlso (Val(formVm.AmtLocalTax1Reported) = Val(formVm.AmtLocalTax1Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Reported)) Then
            RetErrors.Add("Validation Box 19_1 equal|PRE_LC_TAX1", "Box 19 Local income tax Line 1: The Correct Information value cannot be equal to the Previously Reported value.")
        End If
        If (IsNumeric(formVm.AmtLocalTax2Reported)) AndAlso (IsNumeric(formVm.AmtLocalTax2Correct)) AndAlso IsValidSsaAmount(formVm.AmtLocalTax2Reported) AndAlso IsValidSsaAmount(formVm.AmtLocalTax2Correct) AndAlso (Val(formVm.AmtLocalTax2Reported) = Val(formVm.AmtLocalTax2Correct) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Reported)) Then
            RetErrors.Add("Validation Box 19_2 equal|PRE_LC_TAX2", "Box 19 Local income tax Line 2: The Correct Information value cannot be equal to the Previously Reported value.")
        End If

        'Correct Blank
        If Not String.IsNullOrEmpty(formVm.WagesReported) AndAlso String.IsNullOrEmpty(formVm.WagesCorrect) AndAlso (IsValidSsaAmount(formVm.WagesReported)) Then
            ' The message is keyed to the empty Correct field, CORR_BOX1. For example, a valid Box
            ' 1 Reported of "100" with Box 1 Correct empty adds it, while a Reported value that
            ' fails IsValidSsaAmount adds nothing here.
            RetErrors.Add("Validation Box 1 Corrblank|CORR_BOX1", "Box 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso String.IsNullOrEmpty(formVm.FederalTaxCorrect) AndAlso (IsValidSsaAmount(formVm.FederalTaxReported)) Then
            ' The rules from Box 2 through Box 12d all follow the same pattern: a filled Reported
            ' value, an empty Correct value, and a Reported value that passes IsValidSsaAmount.
            RetErrors.Add("Validation Box 2 Corrblank|CORR_BOX2", "Box 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso String.IsNullOrEmpty(formVm.SSwagesCorrect) AndAlso (IsValidSsaAmount(formVm.SSwagesReported)) Then
            RetErrors.Add("Validation Box 3 Corrblank|CORR_BOX3", "Box 3:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.SStaxReported) AndAlso String.IsNullOrEmpty(formVm.SStaxCorrect) AndAlso (IsValidSsaAmount(formVm.SStaxReported)) Then
            RetErrors.Add("Validation Box 4 Corrblank|CORR_BOX4", "Box 4:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso (IsValidSsaAmount(formVm.MedicareWagesReported)) Then
            RetErrors.Add("Validation Box 5 Corrblank|CORR_BOX5", "Box 5:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso String.IsNullOrEmpty(formVm.MedicareTaxCorrect) AndAlso (IsValidSsaAmount(formVm.MedicareTaxReported)) Then
            RetErrors.Add("Validation Box 6 Corrblank|CORR_BOX6", "Box 6:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.SStipsReported) AndAlso String.IsNullOrEmpty(formVm.SStipsCorrect) AndAlso (IsValidSsaAmount(formVm.SStipsReported)) Then
            RetErrors.Add("Validation Box 7 Corrblank|CORR_BOX7", "Box 7:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AllocatedTipsReported) AndAlso String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) AndAlso (IsValidSsaAmount(formVm.AllocatedTipsReported)) Then
            RetErrors.Add("Validation Box 8 Corrblank|CORR_BOX8", "Box 8:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.DependentCareReported) AndAlso String.IsNullOrEmpty(formVm.DependentCareCorrect) AndAlso (IsValidSsaAmount(formVm.DependentCareReported)) Then
            RetErrors.Add("Validation Box 10 Corrblank|CORR_BOX10", "Box 10:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) AndAlso String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) AndAlso (IsValidSsaAmount(formVm.NonqualifiedPlansReported)) Then
            RetErrors.Add("Validation Box 11 Corrblank|CORR_BOX11", "Box 11:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        ' Only the Box 12 amount is tested here, so a Reported code with no Correct code is not
        ' caught by this rule.
        If Not String.IsNullOrEmpty(formVm.ReportedAmtA) AndAlso String.IsNullOrEmpty(formVm.CorrectAmtA) AndAlso (IsValidSsaAmount(formVm.ReportedAmtA)) Then
            RetErrors.Add("Validation Box 12a Corrblank|CORR_AMT12A", "Box 12a:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.ReportedAmtB) AndAlso String.IsNullOrEmpty(formVm.CorrectAmtB) AndAlso (IsValidSsaAmount(formVm.ReportedAmtB)) Then
            RetErrors.Add("Validation Box 12b Corrblank|CORR_AMT12B", "Box 12b:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.ReportedAmtC) AndAlso String.IsNullOrEmpty(formVm.CorrectAmtC) AndAlso (IsValidSsaAmount(formVm.ReportedAmtC)) Then
            RetErrors.Add("Validation Box 12c Corrblank|CORR_AMT12C", "Box 12c:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.ReportedAmtD) AndAlso String.IsNullOrEmpty(formVm.CorrectAmtD) AndAlso (IsValidSsaAmount(formVm.ReportedAmtD)) Then
            RetErrors.Add("Validation Box 12d Corrblank|CORR_AMT12D", "Box 12d:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        ' A Box 14a line needs a Correct counterpart for its text or its amount. The rule is gated
        ' on the Reported amount passing IsValidSsaAmount.
        If ((Not String.IsNullOrEmpty(formVm.OtherLine1Reported) AndAlso String.IsNullOrEmpty(formVm.OtherLine1Correct)) OrElse (Not String.IsNullOrEmpty(formVm.OtherAmt1Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt1Correct))) AndAlso (IsValidSsaAmount(formVm.OtherAmt1Reported)) Then
            RetErrors.Add("Validation Box 14a_1 Corrblank|CORR_BOX14a_1", "Box 14a Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If ((Not String.IsNullOrEmpty(formVm.OtherLine2Reported) AndAlso String.IsNullOrEmpty(formVm.OtherLine2Correct)) OrElse (Not String.IsNullOrEmpty(formVm.OtherAmt2Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt2Correct))) AndAlso (IsValidSsaAmount(formVm.OtherAmt2Reported)) Then
            RetErrors.Add("Validation Box 14a_2 Corrblank|CORR_BOX14a_2", "Box 14a Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If ((Not String.IsNullOrEmpty(formVm.OtherLine3Reported) AndAlso String.IsNullOrEmpty(formVm.OtherLine3Correct)) OrElse (Not String.IsNullOrEmpty(formVm.OtherAmt3Reported) AndAlso String.IsNullOrEmpty(formVm.OtherAmt3Correct))) AndAlso (IsValidSsaAmount(formVm.OtherAmt3Reported)) Then
            RetErrors.Add("Validation Box 14a_3 Corrblank|CORR_BOX14a_3", "Box 14a Line 3:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        ' A Previously Reported TTOC on either line is satisfied by a Correct TTOC on either line.
        ' Only when both Correct TTOCs are empty is the error raised.
        If Not String.IsNullOrEmpty(formVm.TTOC1Reported) AndAlso String.IsNullOrEmpty(formVm.TTOC1Correct) AndAlso String.IsNullOrEmpty(formVm.TTOC2Correct) AndAlso IsNumeric(formVm.TTOC1Reported) Then
            RetErrors.Add("Validation Box 14b_1 Corrblank|PRE_BOX14b_1", "Box 14b TTOC:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.TTOC2Reported) AndAlso String.IsNullOrEmpty(formVm.TTOC1Correct) AndAlso String.IsNullOrEmpty(formVm.TTOC2Correct) AndAlso IsNumeric(formVm.TTOC2Reported) Then
            ' If both Reported TTOCs are numeric and both Correct TTOCs are empty, this rule and
            ' the one above add two messages under different keys.
            RetErrors.Add("Validation Box 14b_2 Corrblank|PRE_BOX14b_2", "Box 14b TTOC:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If ((Not String.IsNullOrEmpty(formVm.StateCode1Reported) AndAlso String.IsNullOrEmpty(formVm.StateCode1Correct)) OrElse (Not String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso String.IsNullOrEmpty(formVm.StateId1Correct))) Then
            If (Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported) AndAlso String.IsNullOrEmpty(formVm.AmtStateWages1Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateWages1Reported))) Then
                RetErrors.Add("Validation Box 15_1 Corrblank|CORR_STATE1", "Box 15 State Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateWages1Reported) AndAlso String.IsNullOrEmpty(formVm.AmtStateWages1Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateWages1Reported)) Then
            RetErrors.Add("Validation Box 16_1 Corrblank|CORR_ST_WAGE1", "Box 16 State wages Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateTax1Reported) AndAlso String.IsNullOrEmpty(formVm.AmtStateTax1Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateTax1Reported)) Then
            RetErrors.Add("Validation Box 17_1 Corrblank|CORR_ST_TAX1", "Box 17 State income tax Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalWages1Reported)) Then
            RetErrors.Add("Validation Box 18_1 Corrblank|CORR_LC_WAGE1", "Box 18 Local wages Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalTax1Reported)) Then
            RetErrors.Add("Validation Box 19_1 Corrblank|CORR_LC_TAX1", "Box 19 Local income tax Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        ' Locality names have no amount gate: any Reported name without a Correct name is an
        ' error, and the reverse rule below works the same way.
        If Not String.IsNullOrEmpty(formVm.LocalityName1Reported) AndAlso String.IsNullOrEmpty(formVm.LocalityName1Correct) Then
            ' For example, LocalityName1Reported "CITY" with LocalityName1Correct empty adds this
            ' message, whatever the Box 18 and Box 19 amounts hold.
            RetErrors.Add("Validation Box 20_1 Corrblank|CORR_LC_NAME1", "Box 20 Local name Line 1:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If ((Not String.IsNullOrEmpty(formVm.StateCode2Reported) AndAlso String.IsNullOrEmpty(formVm.StateCode2Correct)) OrElse (Not String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso String.IsNullOrEmpty(formVm.StateId2Correct))) Then
            RetErrors.Add("Validation Box 15_2 Corrblank|CORR_STATE2", "Box 15 State Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateWages2Reported) AndAlso String.IsNullOrEmpty(formVm.AmtStateWages2Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateWages2Reported)) Then
            RetErrors.Add("Validation Box 16_2 Corrblank|CORR_ST_WAGE2", "Box 16 State wages Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtStateTax2Reported) AndAlso String.IsNullOrEmpty(formVm.AmtStateTax2Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateTax2Reported)) Then
            RetErrors.Add("Validation Box 17_2 Corrblank|CORR_ST_TAX2", "Box 17 State income tax Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) AndAlso String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalWages2Reported)) Then
            RetErrors.Add("Validation Box 18_2 Corrblank|CORR_LC_WAGE2", "Box 18 Local wages Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) AndAlso String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalTax2Reported)) Then
            RetErrors.Add("Validation Box 19_2 Corrblank|CORR_LC_TAX2", "Box 19 Local income tax Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        If Not String.IsNullOrEmpty(formVm.LocalityName2Reported) AndAlso String.IsNullOrEmpty(formVm.LocalityName2Correct) Then
            ' This is the last Correct-blank rule. The rules after it check the opposite
            ' direction, with keys on the Reported fields.
            RetErrors.Add("Validation Box 20_2 Corrblank|CORR_LC_NAME2", "Box 20 Local name Line 2:  You must provide a Correct Information value if you are reporting a Previously Reported value.")
        End If

        'Reported Blank
        If String.IsNullOrEmpty(formVm.WagesReported) AndAlso Not String.IsNullOrEmpty(formVm.WagesCorrect) AndAlso
            IsNumeric(formVm.WagesCorrect) AndAlso
            IsValidSsaAmount(formVm.WagesCorrect) Then

            ' Box 1 is the only one that also requires IsNumeric on the Correct value. Boxes 2-12
            ' below rely on IsValidSsaAmount alone.
            RetErrors.Add("Validation Box 1 PREblank|PRE_BOX1", "Box 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")

        End If

        If String.IsNullOrEmpty(formVm.FederalTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.FederalTaxCorrect) AndAlso (IsValidSsaAmount(formVm.FederalTaxCorrect)) Then
            ' For example, an empty Box 2 Reported with a valid Box 2 Correct of 75 adds this
            ' message, keyed to PRE_BOX2, the empty side.
            RetErrors.Add("Validation Box 2 PREblank|PRE_BOX2", "Box 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.SSwagesReported) AndAlso Not String.IsNullOrEmpty(formVm.SSwagesCorrect) AndAlso (IsValidSsaAmount(formVm.SSwagesCorrect)) Then
            RetErrors.Add("Validation Box 3 PREblank|PRE_BOX3", "Box 3:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.SStaxReported) AndAlso Not String.IsNullOrEmpty(formVm.SStaxCorrect) AndAlso (IsValidSsaAmount(formVm.SStaxCorrect)) Then
            RetErrors.Add("Validation Box 4 PREblank|PRE_BOX4", "Box 4:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.MedicareWagesReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareWagesCorrect) AndAlso (IsValidSsaAmount(formVm.MedicareWagesCorrect)) Then
            RetErrors.Add("Validation Box 5 PREblank|PRE_BOX5", "Box 5:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.MedicareTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.MedicareTaxCorrect) AndAlso (IsValidSsaAmount(formVm.MedicareTaxCorrect)) Then
            RetErrors.Add("Validation Box 6 PREblank|PRE_BOX6", "Box 6:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.SStipsReported) AndAlso Not String.IsNullOrEmpty(formVm.SStipsCorrect) AndAlso (IsValidSsaAmount(formVm.SStipsCorrect)) Then
            RetErrors.Add("Validation Box 7 PREblank|PRE_BOX7", "Box 7:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AllocatedTipsReported) AndAlso Not String.IsNullOrEmpty(formVm.AllocatedTipsCorrect) AndAlso (IsValidSsaAmount(formVm.AllocatedTipsCorrect)) Then
            RetErrors.Add("Validation Box 8 PREblank|PRE_BOX8", "Box 8:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.DependentCareReported) AndAlso Not String.IsNullOrEmpty(formVm.DependentCareCorrect) AndAlso (IsValidSsaAmount(formVm.DependentCareCorrect)) Then
            RetErrors.Add("Validation Box 10 PREblank|PRE_BOX10", "Box 10:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.NonqualifiedPlansReported) AndAlso Not String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect) AndAlso (IsValidSsaAmount(formVm.NonqualifiedPlansCorrect)) Then
            RetErrors.Add("Validation Box 11 PREblank|PRE_BOX11", "Box 11:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.ReportedAmtA) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtA) AndAlso (IsValidSsaAmount(formVm.CorrectAmtA)) Then
            ' As with the Correct-blank rule for Box 12, only amounts are tested here, so a
            ' Correct code with no Reported code is not caught.
            RetErrors.Add("Validation Box 12a PREblank|PRE_AMT12A", "Box 12a:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.ReportedAmtB) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtB) AndAlso (IsValidSsaAmount(formVm.CorrectAmtB)) Then
            RetErrors.Add("Validation Box 12b PREblank|PRE_AMT12B", "Box 12b:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.ReportedAmtC) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtC) AndAlso (IsValidSsaAmount(formVm.CorrectAmtC)) Then
            RetErrors.Add("Validation Box 12c PREblank|PRE_AMT12C", "Box 12c:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.ReportedAmtD) AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtD) AndAlso (IsValidSsaAmount(formVm.CorrectAmtD)) Then
            RetErrors.Add("Validation Box 12d PREblank|PRE_AMT12D", "Box 12d:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        ' Either a description or an amount on the Correct side without its Reported counterpart
        ' qualifies. The error is added only when the Correct amount passes IsValidSsaAmount.
        If (String.IsNullOrEmpty(formVm.OtherLine1Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine1Correct)) OrElse (String.IsNullOrEmpty(formVm.OtherAmt1Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt1Correct)) Then
            ' The outer condition holds for either a description gap or an amount gap. Whether a
            ' message is added then depends only on what IsValidSsaAmount returns for
            ' OtherAmt1Correct.
            If (IsValidSsaAmount(formVm.OtherAmt1Correct)) Then
                RetErrors.Add("Validation Box 14a_1 PREblank|PRE_BOX14a_1", "Box 14a Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
            End If
        End If

        If (String.IsNullOrEmpty(formVm.OtherLine2Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine2Correct)) OrElse (String.IsNullOrEmpty(formVm.OtherAmt2Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt2Correct)) Then
            If (IsValidSsaAmount(formVm.OtherAmt2Correct)) Then
                RetErrors.Add("Validation Box 14a_2 PREblank|PRE_BOX14a_2", "Box 14a Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
            End If
        End If

        If (String.IsNullOrEmpty(formVm.OtherLine3Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherLine3Correct)) OrElse (String.IsNullOrEmpty(formVm.OtherAmt3Reported) AndAlso Not String.IsNullOrEmpty(formVm.OtherAmt3Correct)) Then
            If (IsValidSsaAmount(formVm.OtherAmt3Correct)) Then
                RetErrors.Add("Validation Box 14a_3 PREblank|PRE_BOX14a_3", "Box 14a Line 3:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
            End If
        End If

        ' This mirrors the Correct-blank rule: a Correct TTOC on either line is satisfied by a
        ' Reported TTOC on either line.
        If Not String.IsNullOrEmpty(formVm.TTOC1Correct) AndAlso String.IsNullOrEmpty(formVm.TTOC1Reported) AndAlso String.IsNullOrEmpty(formVm.TTOC2Reported) AndAlso IsNumeric(formVm.TTOC1Correct) Then
            RetErrors.Add("Validation Box 14b_1 PREblank|CORR_BOX14b_1", "Box 14b TTOC:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If Not String.IsNullOrEmpty(formVm.TTOC2Correct) AndAlso String.IsNullOrEmpty(formVm.TTOC1Reported) AndAlso String.IsNullOrEmpty(formVm.TTOC2Reported) AndAlso IsNumeric(formVm.TTOC2Correct) Then
            RetErrors.Add("Validation Box 14b_2 PREblank|CORR_BOX14b_2", "Box 14b TTOC:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If (String.IsNullOrEmpty(formVm.StateCode1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode1Correct)) OrElse (String.IsNullOrEmpty(formVm.StateId1Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId1Correct)) Then
            RetErrors.Add("Validation Box 15_1 PREblank|PRE_STATE1", "Box 15 State Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtStateWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateWages1Correct)) Then
            RetErrors.Add("Validation Box 16_1 PREblank|PRE_ST_WAGE1", "Box 16 State wages Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtStateTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateTax1Correct)) Then
            RetErrors.Add("Validation Box 17_1 PREblank|PRE_ST_TAX1", "Box 17 State income tax Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtLocalWages1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalWages1Correct)) Then
            RetErrors.Add("Validation Box 18_1 PREblank|PRE_LC_WAGE1", "Box 18 Local wages Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtLocalTax1Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalTax1Correct)) Then
            RetErrors.Add("Validation Box 19_1 PREblank|PRE_LC_TAX1", "Box 19 Local income tax Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.LocalityName1Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName1Correct) Then
            ' For example, LocalityName1Correct filled with LocalityName1Reported empty adds this
            ' message, keyed to PRE_LC_NAME1.
            RetErrors.Add("Validation Box 20_1 PREblank|PRE_LC_NAME1", "Box 20 Local name Line 1:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If (String.IsNullOrEmpty(formVm.StateCode2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateCode2Correct)) OrElse (String.IsNullOrEmpty(formVm.StateId2Reported) AndAlso Not String.IsNullOrEmpty(formVm.StateId2Correct)) Then
            ' For example, a filled StateId2Correct with an empty StateId2Reported adds this
            ' message even when both state codes are filled.
            RetErrors.Add("Validation Box 15_2 PREblank|PRE_STATE2", "Box 15 State Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtStateWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateWages2Correct)) Then
            RetErrors.Add("Validation Box 16_2 PREblank|PRE_ST_WAGE2", "Box 16 State wages Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtStateTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct) AndAlso (IsValidSsaAmount(formVm.AmtStateTax2Correct)) Then
            RetErrors.Add("Validation Box 17_2 PREblank|PRE_ST_TAX2", "Box 17 State income tax Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtLocalWages2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalWages2Correct)) Then
            RetErrors.Add("Validation Box 18_2 PREblank|PRE_LC_WAGE2", "Box 18 Local wages Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.AmtLocalTax2Reported) AndAlso Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct) AndAlso (IsValidSsaAmount(formVm.AmtLocalTax2Correct)) Then
            RetErrors.Add("Validation Box 19_2 PREblank|PRE_LC_TAX2", "Box 19 Local income tax Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        If String.IsNullOrEmpty(formVm.LocalityName2Reported) AndAlso Not String.IsNullOrEmpty(formVm.LocalityName2Correct) Then
            ' This is the last pairing rule. The Box 12 code checks that follow look at each side
            ' separately rather than comparing Reported with Correct.
            RetErrors.Add("Validation Box 20_2 PREblank|PRE_LC_NAME2", "Box 20 Local name Line 2:  You must provide a Previously Reported value if you are reporting a Correct Information value.")
        End If

        'Validating boxes 12 code and amount
        Dim w2Box12Codes As Array = [Enum].GetValues(GetType(W2Box12CodesEnum))
        ' The list is rebuilt from W2Box12CodesEnum on every call, so a member added to the enum
        ' becomes an accepted code without any change here.
        Dim w2Box12CodeList As New List(Of String)
        ' The message texts are fixed strings and are not built from the enum, so a change to
        ' W2Box12CodesEnum needs a matching edit to both messages.
        Dim errMsgPreCode12 As String = "Previously Reported Box 12 codes can only be: A, B, C, D, E, F, G, H, J, K, L, M, N, P, Q, R, S, T, V, W, Y, Z, AA, BB, DD, EE, FF, GG, HH, II, TA, TP, or TT."
        Dim errMsgCorrCode12 As String = "Correct Box 12 codes can only be: A, B, C, D, E, F, G, H, J, K, L, M, N, P, Q, R, S, T, V, W, Y, Z, AA, BB, DD, EE, FF, GG, HH, II, TA, TP, or TT."

        ' Each enum value is added to the list by its member name through ToString, so the member
        ' DD becomes "DD".
        For Each item As W2Box12CodesEnum In w2Box12Codes
            ' item = 0 compares the underlying enum value. That member is entered as the empty
            ' string, so a blank code passes the Contains test below.
            If item = 0 Then
                w2Box12CodeList.Add("")
            Else
                w2Box12CodeList.Add(item.ToString)
            End If
        Next

        MyMsg.FlushMemory()

        ' Codes are upper-cased before the lookup, so "dd" is accepted as "DD". The
        ' code-and-amount pairing check runs only when the code itself is in the list, so each
        ' field gets at most one code message.
        If Not w2Box12CodeList.Contains(formVm.ReportedCodeA.ToUpper) Then

            ' ToUpper is called on each code without a guard, so ReportedCodeA must be
            ' non-Nothing. An empty code matches the "" entry and moves on to the pairing test.
            RetErrors.Add("Validation CodeA|PRE_CODE12A", errMsgPreCode12)

        ElseIf (String.IsNullOrEmpty(formVm.ReportedCodeA) AndAlso IsValidIrsAmount(formVm.ReportedAmtA, "") AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtA)) OrElse (Not String.IsNullOrEmpty(formVm.ReportedCodeA) AndAlso IsValidIrsAmount(formVm.ReportedAmtA, "") AndAlso String.IsNullOrEmpty(formVm.ReportedAmtA)) Then

            ' The pairing test fires for a blank code with a filled amount that passes
            ' IsValidIrsAmount, or for a filled code whose empty amount passes IsValidIrsAmount.
            ' For example, a blank code with a valid amount of 250 adds this message, while code
            ' "DD" with 250 adds none. These code checks use IsValidIrsAmount, whereas the rules
            ' above use IsValidSsaAmount.
            RetErrors.Add("Validation Box 12a report info|PRE_CODE12A", "For Previously Reported Box 12a both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.ReportedCodeB.ToUpper) Then

            ' Lines B-D on the Reported side repeat the line A pattern with keys ending in 12B,
            ' 12C and 12D, so each line gets its own message.
            RetErrors.Add("Validation CodeB|PRE_CODE12B", errMsgPreCode12)

        ElseIf (String.IsNullOrEmpty(formVm.ReportedCodeB) AndAlso IsValidIrsAmount(formVm.ReportedAmtB, "") AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtB)) OrElse (Not String.IsNullOrEmpty(formVm.ReportedCodeB) AndAlso IsValidIrsAmount(formVm.ReportedAmtB, "") AndAlso String.IsNullOrEmpty(formVm.ReportedAmtB)) Then

            RetErrors.Add("Validation Box 12b report info|PRE_CODE12B", "For Previously Reported Box 12b both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.ReportedCodeC.ToUpper) Then

            RetErrors.Add("Validation CodeC|PRE_CODE12C", errMsgPreCode12)

        ElseIf (String.IsNullOrEmpty(formVm.ReportedCodeC) AndAlso IsValidIrsAmount(formVm.ReportedAmtC, "") AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtC)) OrElse (Not String.IsNullOrEmpty(formVm.ReportedCodeC) AndAlso IsValidIrsAmount(formVm.ReportedAmtC, "") AndAlso String.IsNullOrEmpty(formVm.ReportedAmtC)) Then

            RetErrors.Add("Validation Box 12c report info|PRE_CODE12C", "For Previously Reported Box 12c both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.ReportedCodeD.ToUpper) Then

            RetErrors.Add("Validation CodeD|PRE_CODE12D", errMsgPreCode12)

        ElseIf (String.IsNullOrEmpty(formVm.ReportedCodeD) AndAlso IsValidIrsAmount(formVm.ReportedAmtD, "") AndAlso Not String.IsNullOrEmpty(formVm.ReportedAmtD)) OrElse (Not String.IsNullOrEmpty(formVm.ReportedCodeD) AndAlso IsValidIrsAmount(formVm.ReportedAmtD, "") AndAlso String.IsNullOrEmpty(formVm.ReportedAmtD)) Then

            RetErrors.Add("Validation Box 12d report info|PRE_CODE12D", "For Previously Reported Box 12d both Code and amount must be entered.")

        End If


        If Not w2Box12CodeList.Contains(formVm.CorrectCodeA.ToUpper) Then

            ' The Correct side uses separate keys and its own message text, errMsgCorrCode12, so a
            ' bad code on both sides of line A yields two messages.
            RetErrors.Add("Validation CodeACORR|CORR_CODE12A", errMsgCorrCode12)

        ElseIf (String.IsNullOrEmpty(formVm.CorrectCodeA) AndAlso IsValidIrsAmount(formVm.CorrectAmtA, "") AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtA)) OrElse (Not String.IsNullOrEmpty(formVm.CorrectCodeA) AndAlso IsValidIrsAmount(formVm.CorrectAmtA, "") AndAlso String.IsNullOrEmpty(formVm.CorrectAmtA)) Then

            ' For example, Correct code "E" with no Correct amount adds this message only if
            ' IsValidIrsAmount accepts the empty string, because that call is part of the second
            ' half of the condition.
            RetErrors.Add("Validation Box 12a correct info|CORR_CODE12A", "For Correct Box 12a both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.CorrectCodeB.ToUpper) Then

            RetErrors.Add("Validation CodeBCORR|CORR_CODE12B", errMsgCorrCode12)

        ElseIf (String.IsNullOrEmpty(formVm.CorrectCodeB) AndAlso IsValidIrsAmount(formVm.CorrectAmtB, "") AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtB)) OrElse (Not String.IsNullOrEmpty(formVm.CorrectCodeB) AndAlso IsValidIrsAmount(formVm.CorrectAmtB, "") AndAlso String.IsNullOrEmpty(formVm.CorrectAmtB)) Then

            ' Line B on the Correct side mirrors line A, keyed to CORR_CODE12B.
            RetErrors.Add("Validation Box 12b correct info|CORR_CODE12B", "For Correct Box 12b both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.CorrectCodeC.ToUpper) Then

            RetErrors.Add("Validation CodeCCORR|CORR_CODE12C", errMsgCorrCode12)

        ElseIf (String.IsNullOrEmpty(formVm.CorrectCodeC) AndAlso IsValidIrsAmount(formVm.CorrectAmtC, "") AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtC)) OrElse (Not String.IsNullOrEmpty(formVm.CorrectCodeC) AndAlso IsValidIrsAmount(formVm.CorrectAmtC, "") AndAlso String.IsNullOrEmpty(formVm.CorrectAmtC)) Then

            RetErrors.Add("Validation Box 12c correct info|CORR_CODE12C", "For Correct Box 12c both Code and amount must be entered.")

        End If

        If Not w2Box12CodeList.Contains(formVm.CorrectCodeD.ToUpper) Then

            RetErrors.Add("Validation CodeDCORR|CORR_CODE12D", errMsgCorrCode12)

        ElseIf (String.IsNullOrEmpty(formVm.CorrectCodeD) AndAlso IsValidIrsAmount(formVm.CorrectAmtD, "") AndAlso Not String.IsNullOrEmpty(formVm.CorrectAmtD)) OrElse (Not String.IsNullOrEmpty(formVm.CorrectCodeD) AndAlso IsValidIrsAmount(formVm.CorrectAmtD, "") AndAlso String.IsNullOrEmpty(formVm.CorrectAmtD)) Then

            ' GeneralValidations ends here. None of its rules returns early, so each one has run
            ' regardless of what the earlier rules added.
            RetErrors.Add("Validation Box 12d correct info|CORR_CODE12D", "For Correct Box 12d both Code and amount must be entered.")

        End If

    End Sub

    ''' <summary>
    ''' Every one of Boxes 3-7, on both the Reported and the Correct side, must be non-empty. Any
    ''' gap adds one shared message keyed to PRE_BOX3. Only emptiness is tested here; the amounts
    ''' themselves are checked in GeneralValidations.
    ''' </summary>
    Private Sub ValidateMedicareGovt(ByRef formVm As IrsFormW2CVm)

        ' OrElse stops at the first empty field, testing Reported and Correct pairs for Box 3, 4,
        ' 5, 6 and then 7. The key added here differs from the Box 3 blank-side keys in
        ' GeneralValidations, so both kinds of message can point at PRE_BOX3 together.
        If String.IsNullOrEmpty(formVm.SSwagesReported) _
                OrElse String.IsNullOrEmpty(formVm.SSwagesCorrect) _
                OrElse String.IsNullOrEmpty(formVm.SStaxReported) _
                OrElse String.IsNullOrEmpty(formVm.SStaxCorrect) _
                OrElse String.IsNullOrEmpty(formVm.MedicareWagesReported) _
                OrElse String.IsNullOrEmpty(formVm.MedicareWagesCorrect) _
                OrElse String.IsNullOrEmpty(formVm.MedicareTaxReported) _
                OrElse String.IsNullOrEmpty(formVm.MedicareTaxCorrect) _
                OrElse String.IsNullOrEmpty(formVm.SStipsReported) _
                OrElse String.IsNullOrEmpty(formVm.SStipsCorrect) Then

            ' All ten empty-field cases share this one key, so the message appears once however
            ' many boxes are missing.
            RetErrors.Add("Validation CorrectBox3|PRE_BOX3", "Boxes 3 - 7 are required if Kind of Payer is 'Medicare Govt Emp.'")

        End If

    End Sub

    ''' <summary>
    ''' This adds no error. It shows a modal information box when only Box 14a or Boxes 16-19
    ''' Correct amounts are filled and Boxes 1-12 Correct amounts are all empty. Because Valid calls
    ''' this on every run, the dialog appears each time that condition holds.
    ''' </summary>
    Public Sub ValidSsaSubmission(ByRef formVm As IrsFormW2CVm)
        'If NOT correcting a Name or SSN (no box E)
        If Not formVm.IsCorrectedNameOrSsn Then
            'Boxes 1 - 12 Correct Info are blank
            If (String.IsNullOrEmpty(formVm.WagesCorrect)) AndAlso
                (String.IsNullOrEmpty(formVm.FederalTaxCorrect)) AndAlso
                    (String.IsNullOrEmpty(formVm.SSwagesCorrect)) AndAlso
                        (String.IsNullOrEmpty(formVm.SStaxCorrect)) AndAlso
                            (String.IsNullOrEmpty(formVm.MedicareWagesCorrect)) AndAlso
                                (String.IsNullOrEmpty(formVm.MedicareTaxCorrect)) AndAlso
                                    (String.IsNullOrEmpty(formVm.SStipsCorrect)) AndAlso
                                        (String.IsNullOrEmpty(formVm.AllocatedTipsCorrect)) AndAlso
                                            (String.IsNullOrEmpty(formVm.DependentCareCorrect)) AndAlso
                                                (String.IsNullOrEmpty(formVm.NonqualifiedPlansCorrect)) AndAlso
                                                    (String.IsNullOrEmpty(formVm.CorrectAmtA)) AndAlso
                                                        (String.IsNullOrEmpty(formVm.CorrectAmtB)) AndAlso
                                                            (String.IsNullOrEmpty(formVm.CorrectAmtC)) AndAlso
                                                                (String.IsNullOrEmpty(formVm.CorrectAmtD)) Then
                'and Boxes 14a and/or 15 - 20 Correct Info are filled
                If (Not String.IsNullOrEmpty(formVm.AmtStateWages1Correct)) OrElse
                (Not String.IsNullOrEmpty(formVm.AmtStateTax1Correct)) OrElse
                    (Not String.IsNullOrEmpty(formVm.AmtLocalWages1Correct)) OrElse
                        (Not String.IsNullOrEmpty(formVm.AmtLocalTax1Correct)) OrElse
                            (Not String.IsNullOrEmpty(formVm.AmtStateWages2Correct)) OrElse
                                (Not String.IsNullOrEmpty(formVm.AmtStateTax2Correct)) OrElse
                                    (Not String.IsNullOrEmpty(formVm.AmtLocalWages2Correct)) OrElse
                                        (Not String.IsNullOrEmpty(formVm.AmtLocalTax2Correct)) OrElse
                                            (Not String.IsNullOrEmpty(formVm.OtherAmt1Correct)) OrElse
                                                (Not String.IsNullOrEmpty(formVm.OtherAmt2Correct)) OrElse
                                                    (Not String.IsNullOrEmpty(formVm.OtherAmt3Correct)) Then
                    ' MsgBox is modal and blocks until the user closes it, so Valid does not
                    ' return RetErrors until then. Only Correct amounts are tested here. A form
                    ' whose Correct side holds only Box 15 state codes or Box 20 names does not
                    ' show the dialog, and nothing is added to RetErrors in either case.
                    MsgBox("If you are trying to Correct Boxes 14a, and 15 - 20 only, no Corrections need to be sent to SSA but you will need to send the forms to the appropriate state or local agency and furnish copies of Form W-2c to your employees.", MsgBoxStyle.Information, "W-2C")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Import validation skips ValidPayer and ValidSsaSubmission, so no payer rules run and no
    ''' message box can appear during an import.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2CVm) As Dictionary(Of String, String)
        ' ValidImport runs ValidRecipient and then ValidForm, in the same order as Valid. The
        ' recipient, SSN, state lookup and box rules therefore all apply to imported forms, and
        ' ValidForm still rewrites the view model through its Check calls.
        ValidRecipient(formVm.CurrRecipientVm, "w2c")
        ValidForm(formVm)
        ' As in Valid, the shared RetErrors is returned once the two steps have run.
        Return RetErrors
    End Function

End Class
