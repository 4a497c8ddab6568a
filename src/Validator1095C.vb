Imports System.Text.RegularExpressions
Imports LanraNix.Forms2026_1095_C
Imports LanraNix.Forms2026_1095_C.IrsVariables

''' <summary>
''' Checks a 1095-C entry and records each problem as a keyed message in RetErrors from
''' ValidatorBase.
''' </summary>
Public Class Validator1095C
    Inherits ValidatorBase

    ''' <summary>
    ''' Runs the payer, recipient and form checks, which all add to the same RetErrors dictionary
    ''' that is returned.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1095Cvm) As Dictionary(Of String, String)

        ' Checks run in a fixed order: payer, then recipient, then the form itself, and each one
        ' writes into RetErrors. Nothing here clears RetErrors, so messages from an earlier call
        ' on the same instance are still in the returned dictionary. A key written with Add must
        ' not already be present, because Dictionary.Add throws on a duplicate key. A write
        ' through the indexer replaces any existing message instead.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
        ValidRecipient(formVm.CurrRecipientVm, "1095C")
        ValidForm(formVm)
        ' The returned object is RetErrors itself, not a copy, so a caller holding it sees any
        ' later change this validator makes.
        Return RetErrors
    End Function

    ''' <summary>
    ''' True when any of the twelve month boxes of covered-individual row i is checked.
    ''' CheckMonthList(i) must hold at least 12 entries.
    ''' </summary>
    Private Function CheckMonth(ByRef i As Long, ByRef formVm As IrsForm1095Cvm) As Boolean
        ' The loop visits all twelve boxes with no early exit, and the result is the OR of them. A
        ' row whose only checked box is index 11 still gives True, and a row with none checked
        ' gives False. The Part III in-use test and month-box rules depend on this.
        Dim monthChecked = False
        For chkNum As Integer = 0 To 11
            If formVm.CheckMonthList(i)(chkNum) Then monthChecked = True
        Next
        Return monthChecked
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm1095Cvm)

        ' Any positive count from the caller adds the message.
        If formVm.ExsitingCount > 0 Then
            ' Both counts come from formVm, and this method only compares them with zero. In each
            ' key, the part after the bar is a field tag, such as suffix here. Other checks use
            ' tags like CODE_14_ALL or a comma-separated list of tags.
            RetErrors.Add("Validation fullname Valid|suffix", "This employee has an existing form type in record.")
        End If

        If formVm.RowinExcelCount > 0 Then
            RetErrors.Add("Validation fullname Invalid|suffix", "Duplicate entry for the same employee.")
        End If

        ' Any payer TIN containing the NNN-NN-NNNN pattern is taken as an SSN. The pattern is not
        ' anchored, so text around it still matches.
        If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            ' Only the shape of the payer TIN is tested. A value such as 12-3456789 contains no
            ' NNN-NN-NNNN run and passes, while 123-45-6789 is reported.
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 1095-C form.")
        End If
        'Recipient Tin
        If ((Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9")) OrElse Not Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
            ' Raised when the recipient TIN is not in NNN-NN-NNNN form, or is in that form but
            ' starts with 9.
            RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_TIN,SSN", "Employee's SSN is invalid for this form type.")
        End If


        ' DefaultDate marks an unset DOB. Turning it into "" makes the Part III blank checks treat
        ' it as missing. DobList must be at least as long as FNameList.
        For i38 As Integer = 0 To formVm.FNameList.Count - 1
            If formVm.DobList(i38) = DefaultDate Then
                formVm.DobList(i38) = ""
            End If
        Next


        'Form By Months
        formVm.ContributionAllMonths = CheckAmtField(formVm.ContributionAllMonths, "AMT_15_ALL", True, "")

        formVm.ContributionJan = CheckAmtField(formVm.ContributionJan, "AMT_15_JAN", True, "")
        formVm.ContributionFeb = CheckAmtField(formVm.ContributionFeb, "AMT_15_FEB", True, "")
        formVm.ContributionMar = CheckAmtField(formVm.ContributionMar, "AMT_15_MAR", True, "")
        formVm.ContributionApril = CheckAmtField(formVm.ContributionApril, "AMT_15_APR", True, "")
        formVm.ContributionMay = CheckAmtField(formVm.ContributionMay, "AMT_15_MAY", True, "")
        formVm.ContributionJune = CheckAmtField(formVm.ContributionJune, "AMT_15_JUNE", True, "")
        formVm.ContributionJuly = CheckAmtField(formVm.ContributionJuly, "AMT_15_JULY", True, "")
        formVm.ContributionAug = CheckAmtField(formVm.ContributionAug, "AMT_15_AUG", True, "")
        formVm.ContributionSep = CheckAmtField(formVm.ContributionSep, "AMT_15_SEPT", True, "")
        formVm.ContributionOct = CheckAmtField(formVm.ContributionOct, "AMT_15_OCT", True, "")
        formVm.ContributionNov = CheckAmtField(formVm.ContributionNov, "AMT_15_NOV", True, "")
        formVm.ContributionDec = CheckAmtField(formVm.ContributionDec, "AMT_15_DEC", True, "")

        ' Date.Parse throws if LastDayOfTaxYear is not a date string. The value is the upper bound
        ' for Part III DOBs.
        Dim maxDate1 = Date.Parse(LastDayOfTaxYear)
        Dim emptyEntriesInRowP3 As Boolean = True
        Dim emptyEntriesInRowByMonthP3 As Boolean = True

        ' The state code is compared exactly and case-sensitively, so only these five upper-case
        ' codes raise the message.
        If (formVm.CurrRecipientVm.StateOrProvince = "AS" Or formVm.CurrRecipientVm.StateOrProvince = "GU" Or formVm.CurrRecipientVm.StateOrProvince = "MP" Or formVm.CurrRecipientVm.StateOrProvince = "PR" Or formVm.CurrRecipientVm.StateOrProvince = "VI") Then
            RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")
        End If
        'part II
        If String.IsNullOrEmpty(formVm.StartMonth) Then
            RetErrors.Add("Validation StartMonth|MONTH_START", "Plan start month (MM) in Part II is required.  If there is no health plan under which coverage is offered to the employee, enter '00'.")
        ElseIf Not IsNumeric(formVm.StartMonth) OrElse (CDbl(formVm.StartMonth) <> 0 AndAlso (CDbl(formVm.StartMonth) < 1 OrElse CDbl(formVm.StartMonth) > 12 OrElse CDbl(formVm.StartMonth) <> Math.Floor(CDbl(formVm.StartMonth)))) Then
            ' Reached when StartMonth is not numeric, or is a nonzero number outside 1 to 12 or
            ' with a fraction. For example, "00" converts to 0 and is accepted, "07" is accepted,
            ' and "13" and "2.5" fail. "ab" fails IsNumeric, so OrElse never evaluates CDbl on it.
            RetErrors.Add("Validation StartMonth|MONTH_START", "Plan Start Month is invalid.")
        End If

        ' With "All 12 Months" empty, every month must have a code. One blank month adds both
        ' messages.
        If String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

            ' Set when any month is blank. This loop runs to CoverageList.Count, while the later
            ' monthly loops index 0 to 11 directly.
            Dim codeFourteenCheck As Boolean = False

            For i12 As Integer = 0 To formVm.CoverageList.Count - 1 Step 1

                If String.IsNullOrEmpty(formVm.CoverageList(i12)) Then
                    codeFourteenCheck = True
                End If

            Next

            If codeFourteenCheck Then
                ' Two keys are written, so one message attaches to the all-months field and the
                ' other to a month field. Both use Add, so neither key may already be present.
                RetErrors.Add("Validation Offer of Coverage1|CODE_14_ALL", "Please select the applicable code (1A, 1B, 1C, 1D, 1E, 1F, 1G, 1H, 1J, 1K, 1L, 1M, 1N, 1O, 1P, 1Q, 1R, 1S, 1T, 1U) either under 'All 12 Months' or in the applicable boxes under January through December.")
                RetErrors.Add("Validation Offer of Coverage1|CODE_14_FEB", "If an employee was not covered for a month, enter code 1H and do not leave any month blank.")
            End If

        End If

        ' The all-months code and the monthly codes exclude each other. A non-empty all-months
        ' code plus any non-empty monthly code gives one message, however many months are filled.
        If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

            Dim codeFourteenCheck As Boolean = False

            ' Indexes 0 to 11 directly, so CoverageList needs at least 12 entries here and in
            ' every later monthly loop.
            For i As Integer = 0 To 11 Step 1
                If Not String.IsNullOrEmpty(formVm.CoverageList(i)) Then
                    codeFourteenCheck = True
                End If
            Next

            If codeFourteenCheck Then
                RetErrors.Add("Validation Offer of Coverage3|CODE_14_MAR", "Please enter a value for Line 14 'All 12 Months' or all individual months, not both.")
            End If

        End If


        ' One counter per rule, so each monthly rule reports at most once per form even when
        ' several months break it.
        Dim line14ErrorA = 0
        Dim line14ErrorB = 0
        Dim line14ErrorD = 0
        Dim line14Error1A = 0
        Dim line14Error1F = 0
        Dim line14Error1G = 0
        Dim line14Error1H = 0
        Dim line14Error1R = 0
        Dim line14Error1S = 0

        Dim codeFourteenList As New List(Of String)

        codeFourteenList.Add("1L")
        codeFourteenList.Add("1M")
        codeFourteenList.Add("1N")
        codeFourteenList.Add("1O")
        codeFourteenList.Add("1P")
        codeFourteenList.Add("1Q")
        codeFourteenList.Add("1T")
        codeFourteenList.Add("1U")


        ' The codes in codeFourteenList need the employee's age, whether used in any single month
        ' or for all 12 months.
        If ListCheck(formVm.CoverageList, codeFourteenList) OrElse codeFourteenList.Contains(formVm.CoverageAllMonths) Then
            ' Any of the eight codes, in any single month or for all months, triggers this. For
            ' example, 1E in eleven months and 1L in March still requires the age.
            If String.IsNullOrEmpty(formVm.CurrentAge) Then
                RetErrors.Add("Validation BlankCurrentAge|CURRENT_AGE", "Employee's age on January 1 in Part II is required.")
            End If

        End If

        If Not String.IsNullOrEmpty(formVm.CurrentAge) Then
            ' Age must be numeric and between 14 and 99: "13" and "100" fail, "14" passes. An age
            ' given while none of these codes is in use is also an error.
            If (IsNumeric(formVm.CurrentAge) AndAlso (Val(formVm.CurrentAge) < 14 OrElse Val(formVm.CurrentAge) > 99)) OrElse Not IsNumeric(formVm.CurrentAge) Then
                RetErrors.Add("Validation CurrentAge|CURRENT_AGE", "Employee's Age on January 1 is invalid.")
            ElseIf Not codeFourteenList.Contains(formVm.CoverageAllMonths) AndAlso Not ListCheck(formVm.CoverageList, codeFourteenList) Then
                ' Only reached with a valid age, because this branch follows the invalid-age test.
                ' A valid age with 1E for all months and none of the listed codes in any month is
                ' reported under CODE_14_DEC.
                RetErrors.Add("Validation Code14required|CODE_14_DEC", "Please select the applicable code (1L, 1M, 1N, 1O, 1P, 1Q, 1T, 1U) and enter it either under 'All 12 Months' or in the applicable boxes under January through December.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then

            Dim contributionCheck As Boolean = False

            For infoCount As Integer = 0 To 11 Step 1

                If Not String.IsNullOrEmpty(formVm.ContributionList(infoCount)) Then
                    contributionCheck = True
                End If

            Next

            If contributionCheck Then
                RetErrors.Add("Validation Offer of Coverage2|AMT_15_ALL", "Please enter a value for Line 15 'All 12 Months' or all individual months, not both.")
            End If

        End If


        Dim checkCodeFourteenAllowedList As New List(Of String)


        checkCodeFourteenAllowedList.Add("1A")
        checkCodeFourteenAllowedList.Add("1B")
        checkCodeFourteenAllowedList.Add("1C")
        checkCodeFourteenAllowedList.Add("1D")
        checkCodeFourteenAllowedList.Add("1E")
        checkCodeFourteenAllowedList.Add("1F")
        checkCodeFourteenAllowedList.Add("1G")
        checkCodeFourteenAllowedList.Add("1H")
        checkCodeFourteenAllowedList.Add("1J")
        checkCodeFourteenAllowedList.Add("1K")
        checkCodeFourteenAllowedList.Add("1L")
        checkCodeFourteenAllowedList.Add("1M")
        checkCodeFourteenAllowedList.Add("1N")
        checkCodeFourteenAllowedList.Add("1O")
        checkCodeFourteenAllowedList.Add("1P")
        checkCodeFourteenAllowedList.Add("1Q")
        checkCodeFourteenAllowedList.Add("1R")
        checkCodeFourteenAllowedList.Add("1S")
        checkCodeFourteenAllowedList.Add("1T")
        checkCodeFourteenAllowedList.Add("1U")


        ' Counts only months whose code is exactly 1G. The all-months field is not counted, so 1G
        ' entered only under All 12 Months leaves the count at zero and passes the whole-year rule
        ' below.
        Dim partThreeLine14countG As Integer = 0
        For i26 As Integer = 0 To 11 Step 1

            If formVm.CoverageList(i26) = "1G" Then
                partThreeLine14countG += 1
            End If

        Next


        ' Code 1G must cover the whole year. For example, 1G in 11 months counts 11 and fails, 12
        ' passes, and none skips the check. The indexer replaces any message already under this
        ' key.
        If partThreeLine14countG > 0 And partThreeLine14countG < 12 Then
            RetErrors("Validation Offer of Coverage|CODE_14_ALL") = "If code 1G is selected on Line 14, you must select either 'All 12 Months' or enter code 1G under each month from January through December."

        End If


        For monthIndex As Integer = 0 To 11 Step 1

            If Not String.IsNullOrEmpty(formVm.CoverageList(monthIndex)) Then

                If line14ErrorA = 0 AndAlso Not checkCodeFourteenAllowedList.Contains(formVm.CoverageList(monthIndex)) Then
                    ' The month index keeps keys distinct, though line14ErrorA lets only the first
                    ' unknown code through.
                    RetErrors.Add("Validation Offer of" & CStr(monthIndex) & " Coverage|CODE_14_ALL", "Line 14 - Offer of Coverage does not match the allowed Codes.")
                    line14ErrorA += 1
                Else
                    If line14ErrorB = 0 AndAlso formVm.CoverageList(monthIndex) = "1G" And formVm.Section4980HList(monthIndex) = "2C" Then
                        RetErrors.Add("Validation Offer of" & CStr(monthIndex) & " Coverage|CODE_14_ALL", "Do not enter code 2C for any month on Line 16 if code 1G is entered on Line 14.")
                        line14ErrorB += 1
                    End If

                    If line14Error1A = 0 AndAlso formVm.CoverageList(monthIndex) = "1A" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1A
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1A += 1
                    End If

                    If line14Error1F = 0 AndAlso formVm.CoverageList(monthIndex) = "1F" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1F
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1F += 1
                    End If
                    If line14Error1G = 0 AndAlso formVm.CoverageList(monthIndex) = "1G" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1G
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1G += 1
                    End If

                    If line14Error1H = 0 AndAlso formVm.CoverageList(monthIndex) = "1H" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1H
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1H += 1
                    End If
                    If line14Error1R = 0 AndAlso formVm.CoverageList(monthIndex) = "1R" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1R
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1R += 1
                    End If

                    If line14Error1S = 0 AndAlso formVm.CoverageList(monthIndex) = "1S" And Not String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then ' case 1S
                        RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                        line14Error1S += 1
                    End If

                    If line14ErrorD = 0 AndAlso formVm.CoverageList(monthIndex) <> "1A" And formVm.CoverageList(monthIndex) <> "1F" And formVm.CoverageList(monthIndex) <> "1G" And formVm.CoverageList(monthIndex) <> "1H" And formVm.CoverageList(monthIndex) <> "1R" And formVm.CoverageList(monthIndex) <> "1S" And String.IsNullOrEmpty(formVm.ContributionList(monthIndex)) Then
                        RetErrors("Validation InvalidCode|AMT_15_JAN") = "Complete Line 15 if code 1B, 1C, 1D, 1E, 1J, 1K, 1L, 1M, 1N, 1O, 1P, 1Q, 1T, or 1U is entered on Line 14 either under 'All 12 Months' or in any of the monthly boxes Jan through Dec."
                        RetErrors("Validation InvalidCode|AMT_15_FEB") = "If the employee is offered coverage but the Employee Required Contribution is zero, enter '0.00' and do not leave Line 15 blank."
                        line14ErrorD += 1
                    End If
                End If

            End If


            If Not String.IsNullOrEmpty(formVm.Section4980HList(monthIndex)) Then
                If formVm.Section4980HList(monthIndex) <> "2A" And formVm.Section4980HList(monthIndex) <> "2B" And formVm.Section4980HList(monthIndex) <> "2C" And formVm.Section4980HList(monthIndex) <> "2D" And formVm.Section4980HList(monthIndex) <> "2E" And formVm.Section4980HList(monthIndex) <> "2F" And formVm.Section4980HList(monthIndex) <> "2G" And formVm.Section4980HList(monthIndex) <> "2H" Then
                    RetErrors.Add("Validation 4980 Safe Harbor" & CStr(monthIndex) & "|CODE_16_JAN", "Either enter the applicable code (2A, 2B, 2C, 2D, 2E, 2F, 2G, 2H) under 'All 12 Months' or in January through December or leave Line 16 blank if no code applies.")
                End If

            End If

        Next

        If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

            ' An unknown all-months code gets only this message; the pairing rules in the Else
            ' branch are skipped for it.
            If Not checkCodeFourteenAllowedList.Contains(formVm.CoverageAllMonths) Then
                RetErrors.Add("Validation Offer of Coverage4|CODE_14_ALL", "Line 14 - Offer of Coverage does not match the allowed Codes.")
            Else

                ' As in the monthly loop, the six no-amount codes share one key, so at most one
                ' message results for all months.
                If formVm.CoverageAllMonths = "1A" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1A
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                End If
                If formVm.CoverageAllMonths = "1F" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1F
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                End If
                If formVm.CoverageAllMonths = "1G" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1G
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                End If

                If formVm.CoverageAllMonths = "1H" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1H
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."

                End If

                If formVm.CoverageAllMonths = "1R" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1R
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."

                End If

                If formVm.CoverageAllMonths = "1S" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then ' case 1S
                    RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, 1H, 1R, or 1S is entered, Line 15 must be left blank."
                End If

                ' This key is also written by the monthly no-amount rule. The later indexer write
                ' is the one that remains under the key.
                If formVm.CoverageAllMonths <> "1A" And formVm.CoverageAllMonths <> "1F" And formVm.CoverageAllMonths <> "1G" And formVm.CoverageAllMonths <> "1H" And formVm.CoverageAllMonths <> "1R" And formVm.CoverageAllMonths <> "1S" And String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors("Validation InvalidCode|CODE_14_ALL") = "Complete Line 15 if code 1B, 1C, 1D, 1E, 1J, 1K, 1L, 1M, 1N, 1O, 1P, 1Q, 1T, or 1U is entered on Line 14 either under 'All 12 Months' or in any of the monthly boxes Jan through Dec."
                    RetErrors("Validation InvalidCode|AMT_15_ALL") = "If the employee is offered coverage but the Employee Required Contribution is zero, enter '0.00' and do not leave Line 15 blank."
                End If

                If formVm.CoverageAllMonths = "1G" And formVm.Section4980HAllMonths = "2C" Then
                    RetErrors.Add("Validation Section4980hAllMonths|CODE_16_ALL", "Do not enter code 2C for any month on Line 16 if code 1G is entered on Line 14.")
                End If
            End If

        End If

        If Not String.IsNullOrEmpty(formVm.Section4980HAllMonths) Then
            If formVm.Section4980HAllMonths <> "2A" And formVm.Section4980HAllMonths <> "2B" And formVm.Section4980HAllMonths <> "2C" And formVm.Section4980HAllMonths <> "2D" And formVm.Section4980HAllMonths <> "2E" And formVm.Section4980HAllMonths <> "2F" And formVm.Section4980HAllMonths <> "2G" And formVm.Section4980HAllMonths <> "2H" Then
                RetErrors.Add("Validation 4980 Safe Harbor|CODE_16_ALL", "Either enter the applicable code (2A, 2B, 2C, 2D, 2E, 2F, 2G, 2H) under 'All 12 Months' or in January through December or leave Line 16 blank if no code applies.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.Section4980HAllMonths) Then

            Dim healthAllMonth = False

            For iAll As Integer = 0 To 11 Step 1

                If Not String.IsNullOrEmpty(formVm.Section4980HList(iAll)) Then
                    healthAllMonth = True
                End If

            Next


            If healthAllMonth Then
                RetErrors.Add("Validation 4980 Safe Harbor all|CODE_16_ALL", "Please enter a value for Line 16 'All 12 Months' or all individual months, not both.")
            End If

        End If


        ' The "All 12 Months" ZIP is required when that code is in codeFourteenList. Otherwise,
        ' and only with "All 12 Months" blank, each month using such a code needs its own ZIP.
        If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) AndAlso codeFourteenList.Contains(formVm.CoverageAllMonths) Then
            If String.IsNullOrEmpty(formVm.ZipCodeAllMonths) Then
                RetErrors.Add("Validation ZIP Code All|ZIPCODE_17_ALL", "Line 17 ZIP code (All 12 Months) is required.")
            End If
        Else

            ' The Else branch also covers a filled all-months code outside codeFourteenList. In
            ' that case no ZIP is required at all, because the monthly scan below only runs when
            ' the all-months code is blank.
            If String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

                For i3 As Integer = 0 To 11 Step 1

                    If Not String.IsNullOrEmpty(formVm.CoverageList(i3)) AndAlso codeFourteenList.Contains(formVm.CoverageList(i3)) Then

                        ' Only empty ZIPs are reported here. Format checks further down run only
                        ' on non-empty monthly ZIPs, so a month never gets both a required message
                        ' and a format message. For example, 1N in April with no ZIP is reported
                        ' under ZIPCODE_17_APR.
                        If String.IsNullOrEmpty(formVm.ZipCodeList(i3)) Then

                            If i3 = 0 Then
                                ' January writes through the indexer, replacing any earlier
                                ' message under this key. The later months use Add.
                                RetErrors("Validation ZIP Code|ZIPCODE_17_JAN") = "Line 17 ZIP code (January) is required."

                            ElseIf i3 = 1 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_FEB", "Line 17 ZIP code (February) is required.")
                            ElseIf i3 = 2 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAR", "Line 17 ZIP code (March) is required.")
                            ElseIf i3 = 3 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_APR", "Line 17 ZIP code (April) is required.")
                            ElseIf i3 = 4 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAY", "Line 17 ZIP code (May) is required.")
                            ElseIf i3 = 5 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JUNE", "Line 17 ZIP code (June) is required.")
                            ElseIf i3 = 6 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JULY", "Line 17 ZIP code (July) is required.")
                            ElseIf i3 = 7 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_AUG", "Line 17 ZIP code (August) is required.")
                            ElseIf i3 = 8 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_SEPT", "Line 17 ZIP code (September) is required.")
                            ElseIf i3 = 9 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_OCT", "Line 17 ZIP code (October) is required.")
                            ElseIf i3 = 10 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_NOV", "Line 17 ZIP code (November) is required.")
                            ElseIf i3 = 11 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_DEC", "Line 17 ZIP code (December) is required.")

                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' reg1 matches digit-only text, including the empty string.
        Dim numRgx As String = "^[0-9]*$"
        Dim zipExt = "^[0-9]{5}-[0-9{4}]*$"
        ' Both patterns are compiled once and reused for the all-months ZIP and every monthly ZIP.
        ' A value reaches the length rule only if it matches reg1 (digits only) or ext (five
        ' digits and a hyphen at the start).
        Dim reg1 As New Regex(numRgx)
        Dim ext As New Regex(zipExt)

        If Not String.IsNullOrEmpty(formVm.ZipCodeAllMonths) Then
            ' Any letter in the text CheckZipCode returns is taken as an invalid ZIP.
            Dim tempCheck As String = ExcelUtil.CheckZipCode("US", formVm.ZipCodeAllMonths)
            ' CheckZipCode is called with the country code US. Its result is only inspected and is
            ' not written back into formVm.
            If tempCheck.Length > 0 Then
                If System.Text.RegularExpressions.Regex.IsMatch(tempCheck, "[a-z]|[A-Z]") Then
                    RetErrors("Validation ZIP Code All|ZIPCODE_17_ALL") = "Line 17 ZIP code (All 12 Months) is invalid."
                End If
            End If

            ' A digit-only value of five characters passes this length rule. The indexer replaces
            ' the invalid message above, so one ZIP message stays.
            If reg1.IsMatch(formVm.ZipCodeAllMonths) OrElse ext.IsMatch(formVm.ZipCodeAllMonths) Then
                ' Count here is the LINQ character count of each string. The message is written
                ' only when the ZIP is not five characters long and the CheckZipCode result is not
                ' 20 characters long. For example, 1234 matches reg1, has four characters, and is
                ' reported unless the result has 20 characters. 12345 is never reported by this
                ' rule.
                If tempCheck.Count <> 20 AndAlso formVm.ZipCodeAllMonths.Count <> 5 Then
                    RetErrors("Validation ZIP Code All|ZIPCODE_17_ALL") = "Line 17 ZIP code (All 12 Months) allows 5 numerics."
                End If
            End If
        Else
            ' Monthly ZIPs are checked only when the "All 12 Months" ZIP is empty.
            For monthIndex As Integer = 0 To 11 Step 1
                ' Each filled month gets the same two checks as the all-months ZIP. The month
                ' index selects both the message text and the field tag.
                If Not String.IsNullOrEmpty(formVm.ZipCodeList(monthIndex)) Then

                    Dim tempCheck2 As String = ExcelUtil.CheckZipCode("US", formVm.ZipCodeList(monthIndex))
                    If tempCheck2.Length > 0 Then
                        If System.Text.RegularExpressions.Regex.IsMatch(tempCheck2, "[a-z]|[A-Z]") Then
                            If monthIndex = 0 Then
                                ' January writes through the indexer, as in the required-ZIP check
                                ' above; the other months use Add.
                                RetErrors("Validation ZIP Code|ZIPCODE_17_JAN") = "Line 17 ZIP code (January) is invalid."
                            ElseIf monthIndex = 1 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_FEB", "Line 17 ZIP code (February) is invalid.")
                            ElseIf monthIndex = 2 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAR", "Line 17 ZIP code (March) is invalid.")
                            ElseIf monthIndex = 3 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_APR", "Line 17 ZIP code (April) is invalid.")
                            ElseIf monthIndex = 4 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAY", "Line 17 ZIP code (May) is invalid.")
                            ElseIf monthIndex = 5 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JUNE", "Line 17 ZIP code (June) is invalid.")
                            ElseIf monthIndex = 6 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JULY", "Line 17 ZIP code (July) is invalid.")
                            ElseIf monthIndex = 7 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_AUG", "Line 17 ZIP code (August) is invalid.")
                            ElseIf monthIndex = 8 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_SEPT", "Line 17 ZIP code (September) is invalid.")
                            ElseIf monthIndex = 9 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_OCT", "Line 17 ZIP code (October) is invalid.")
                            ElseIf monthIndex = 10 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_NOV", "Line 17 ZIP code (November) is invalid.")
                            ElseIf monthIndex = 11 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_DEC", "Line 17 ZIP code (December) is invalid.")
                            End If

                        End If
                    End If

                    If reg1.IsMatch(formVm.ZipCodeList(monthIndex)) OrElse ext.IsMatch(formVm.ZipCodeList(monthIndex)) Then
                        ' Same length rule as the all-months ZIP. 12345 passes, and 123456 in
                        ' March is reported under ZIPCODE_17_MAR unless the CheckZipCode result is
                        ' 20 characters long.
                        If tempCheck2.Count <> 20 AndAlso formVm.ZipCodeList(monthIndex).Count <> 5 Then
                            If monthIndex = 0 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JAN", "Line 17 ZIP code (January) allows 5 numerics.")
                            ElseIf monthIndex = 1 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_FEB", "Line 17 ZIP code (February) allows 5 numerics.")
                            ElseIf monthIndex = 2 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAR", "Line 17 ZIP code (March) allows 5 numerics.")
                            ElseIf monthIndex = 3 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_APR", "Line 17 ZIP code (April) allows 5 numerics.")
                            ElseIf monthIndex = 4 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_MAY", "Line 17 ZIP code (May) allows 5 numerics.")
                            ElseIf monthIndex = 5 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JUNE", "Line 17 ZIP code (June) allows 5 numerics.")
                            ElseIf monthIndex = 6 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_JULY", "Line 17 ZIP code (July) allows 5 numerics.")
                            ElseIf monthIndex = 7 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_AUG", "Line 17 ZIP code (August) allows 5 numerics.")
                            ElseIf monthIndex = 8 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_SEPT", "Line 17 ZIP code (September) allows 5 numerics.")
                            ElseIf monthIndex = 9 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_OCT", "Line 17 ZIP code (October) allows 5 numerics.")
                            ElseIf monthIndex = 10 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_NOV", "Line 17 ZIP code (November) allows 5 numerics.")
                            ElseIf monthIndex = 11 Then
                                RetErrors.Add("Validation ZIP Code|ZIPCODE_17_DEC", "Line 17 ZIP code (December) allows 5 numerics.")
                            End If

                        End If
                    End If
                End If
            Next
        End If


        ' A filled all-months ZIP together with any filled monthly ZIP gives a single message
        ' through the indexer.
        If Not String.IsNullOrEmpty(formVm.ZipCodeAllMonths) Then

            Dim infoCount As Integer = 0
            Dim zipCodeAllMonthsCheck = False

            While infoCount < 12

                If Not String.IsNullOrEmpty(formVm.ZipCodeList(infoCount)) Then
                    zipCodeAllMonthsCheck = True
                End If

                infoCount = infoCount + 1
            End While


            If zipCodeAllMonthsCheck Then
                RetErrors("Validation ZipCode|ZIPCODE_17_ALL") = "Please enter a ZIP Code for Line 17 'All 12 Months' or all individual months, not both."
            End If

        End If


        If Not String.IsNullOrEmpty(formVm.ZipCodeAllMonths) Then

            ' A filled all-months ZIP requires an all-months code from codeFourteenList. A ZIP
            ' with 1E for all months, or with no all-months code, is reported even when some
            ' monthly codes are 1L.
            If String.IsNullOrEmpty(formVm.CoverageAllMonths) OrElse Not codeFourteenList.Contains(formVm.CoverageAllMonths) Then
                RetErrors.Add("Validation CODE14ALLl|CODE_14_ALL", "You must select code 1L, 1M, 1N, 1O, 1P, 1Q, 1T, or 1U on Line 14 when Line 17 is completed for that month.")
            End If
        Else
            If String.IsNullOrEmpty(formVm.ZipCodeAllMonths) Then

                For i9 As Integer = 0 To 11 Step 1
                    ' Each month with a ZIP must carry one of the eight codes in that same month,
                    ' and a blank code fails Contains. All months share one key, so ZIPs in April
                    ' with 1E and in May with no code give a single message.
                    If Not String.IsNullOrEmpty(formVm.ZipCodeList(i9)) AndAlso Not codeFourteenList.Contains(formVm.CoverageList(i9)) Then
                        RetErrors("Validation Code 14 Individual|CODE_14_JAN") = "You must select code 1L, 1M, 1N, 1O, 1P, 1Q, 1T, or 1U on Line 14 when Line 17 is completed for that month."
                    End If
                Next
            End If
        End If

        ' Letters, space and hyphen only. The pattern also matches empty text, so blank names are
        ' caught by the required checks below, and a double hyphen is rejected separately.
        Dim alphanumericRegex As New Regex("^[a-zA-Z -]*$")
        ' Part III rows are validated only when self-insured coverage is marked. Otherwise any row
        ' in use is an error.
        If formVm.IsCoverage Then

            For rowIndex As Integer = 0 To formVm.FNameList.Count - 1

                If formVm.DobList(rowIndex) = DefaultDate Then
                    formVm.DobList(rowIndex) = ""
                End If


                ' Row 0 has its own branch so that it can set emptyEntriesInRowByMonthP3, while
                ' every later row sets emptyEntriesInRowP3. The checks inside are the same, with
                ' 18 + 0 in place of rowIndex + 18.
                If rowIndex = 0 Then
                    ' A row is validated only when it is in use, meaning any name, SSN or DOB is
                    ' entered or any month box is checked. Blank rows are skipped.
                    If Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) Or formVm.CheckAllMonthList(0) Or CheckMonth(0, formVm) Then

                        ' The middle name may have at most one character after trimming.
                        If formVm.MNameList(0).Trim.Length > 1 Then RetErrors.Add("Validation " & CStr(18 + 0) & " Part3Mname|PART3_" & CStr(18 + 0) & "A_b", "Line " & CStr(18 + 0) & ": Middle Name can not be more than 1 characters.")
                        ' The character check runs only when the length is within 20.
                        If formVm.LNameList(0).Trim.Length > 20 Then
                            ' The length and character rules exclude each other through ElseIf, so
                            ' a 25-letter name reports only the length message. Length uses the
                            ' trimmed text while the pattern tests the raw text. Spaces are
                            ' allowed by the pattern, so padding fails neither rule.
                            RetErrors.Add("Validation " & CStr(18 + 0) & " Part3LnameL|PART3_" & CStr(18 + 0) & "A_c", "Line " & CStr(18 + 0) & ": Last Name can not be more than 20 characters.")
                        ElseIf Not alphanumericRegex.IsMatch(formVm.LNameList(0)) OrElse (formVm.LNameList(0).Contains("--")) Then
                            ' This key has no space before Part3LnameL, so it differs from the
                            ' length key above, although only one of the two can be written per
                            ' row.
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3LnameL|PART3_" & CStr(18 + 0) & "A_c", "Line " & CStr(18 + 0) & ": Last Name may only contain A-Z, hyphens, and space.")
                        End If

                        If formVm.FNameList(0).Trim.Length > 20 Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3FnameL|PART3_" & CStr(18 + 0) & "A_a", "Line " & CStr(18 + 0) & ": First Name can not be more than 20 characters.")
                        ElseIf Not alphanumericRegex.IsMatch(formVm.FNameList(0)) OrElse (formVm.FNameList(0).Contains("--")) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3FnameL|PART3_" & CStr(18 + 0) & "A_a", "Line " & CStr(18 + 0) & ": First Name may only contain A-Z, hyphens, and space.")
                        End If

                        If String.IsNullOrEmpty(formVm.LNameList(0)) Then
                            RetErrors.Add("Validation" & CStr(18 + 0) & " Part3Lname|PART3_" & CStr(18 + 0) & "A_c", "Line " & CStr(18 + 0) & ": Last Name is required.")
                        End If
                        If String.IsNullOrEmpty(formVm.FNameList(0)) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3Fname|PART3_" & CStr(18 + 0) & "A_a", "Line " & CStr(18 + 0) & ": First Name is required.")
                        End If
                        ' The DOB tested here is already blanked if it equalled DefaultDate, so a
                        ' default DOB with no SSN reaches this message.
                        If String.IsNullOrEmpty(formVm.SsnList(0)) And String.IsNullOrEmpty(formVm.DobList(0)) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3SSn|PART3_" & CStr(18 + 0) & "B", "Line " & CStr(18 + 0) & ": SSN/other TIN or DOB is required.")
                        End If
                        ' An SSN of "000-00-0000" together with a DOB is not treated as "both";
                        ' here the zero SSN counts as absent.
                        If (Not String.IsNullOrEmpty(formVm.SsnList(0)) AndAlso formVm.SsnList(0) <> "000-00-0000") And Not String.IsNullOrEmpty(formVm.DobList(0)) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part4DOB|PART3_" & CStr(18 + 0) & "C", "Line " & CStr(18 + 0) & ": Either SSN/other TIN or DOB is required, not both.")
                        End If

                        ' "All 12 Months" and individual month boxes exclude each other, and one
                        ' of them is required.
                        If formVm.CheckAllMonthList(0) And CheckMonth(0, formVm) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3Allmonth|PART3_" & CStr(18 + 0) & "D", "Line " & CStr(18 + 0) & ": Please check either 'All 12 Months' or one or more individual months, not both.")
                        End If
                        If Not formVm.CheckAllMonthList(0) And Not CheckMonth(0, formVm) Then
                            RetErrors.Add("Validation " & CStr(18 + 0) & "Part3Month|PART3_" & CStr(18 + 0) & "D", "Line " & CStr(18 + 0) & ": Either 'All 12 Months' or one or more individual months must be checked.")
                        End If

                        emptyEntriesInRowByMonthP3 = False
                    End If

                ElseIf rowIndex > 0 Then

                    ' The same in-use test and the same field checks as row 0, reported as form
                    ' line rowIndex + 18.
                    If Not String.IsNullOrEmpty(formVm.FNameList(rowIndex)) Or Not String.IsNullOrEmpty(formVm.MNameList(rowIndex)) Or Not String.IsNullOrEmpty(formVm.LNameList(rowIndex)) Or Not String.IsNullOrEmpty(formVm.SsnList(rowIndex)) Or Not String.IsNullOrEmpty(formVm.DobList(rowIndex)) Or formVm.CheckAllMonthList(rowIndex) Or CheckMonth(rowIndex, formVm) Then
                        If formVm.MNameList(rowIndex).Trim.Length > 1 Then RetErrors.Add("Validation " & CStr(rowIndex + 18) & " Part3Mname|PART3_" & CStr(rowIndex + 18) & "A_b", "Line " & CStr(rowIndex + 18) & ": Middle Name can not be more than 1 characters.")
                        If formVm.LNameList(rowIndex).Trim.Length > 20 Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & " Part3LnameL|PART3_" & CStr(rowIndex + 18) & "A_c", "Line " & CStr(rowIndex + 18) & ": Last Name can not be more than 20 characters.")
                        ElseIf Not alphanumericRegex.IsMatch(formVm.LNameList(rowIndex)) OrElse (formVm.LNameList(rowIndex).Contains("--")) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3LnameL|PART3_" & CStr(rowIndex + 18) & "A_c", "Line " & CStr(rowIndex + 18) & ": Last Name may only contain A-Z, hyphens, and space.")
                        End If

                        If formVm.FNameList(rowIndex).Trim.Length > 20 Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3FnameL|PART3_" & CStr(rowIndex + 18) & "A_a", "Line " & CStr(rowIndex + 18) & ": First Name can not be more than 20 characters.")
                        ElseIf Not alphanumericRegex.IsMatch(formVm.FNameList(rowIndex)) OrElse (formVm.FNameList(rowIndex).Contains("--")) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3FnameL|PART3_" & CStr(rowIndex + 18) & "A_a", "Line " & CStr(rowIndex + 18) & ": First Name may only contain A-Z, hyphens, and space.")
                        End If

                        If String.IsNullOrEmpty(formVm.LNameList(rowIndex)) Then
                            RetErrors.Add("Validation" & CStr(rowIndex + 18) & " Part3Lname|PART3_" & CStr(rowIndex + 18) & "A_c", "Line " & CStr(rowIndex + 18) & ": Last Name is required.")

                        End If
                        If String.IsNullOrEmpty(formVm.FNameList(rowIndex)) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3Fname|PART3_" & CStr(rowIndex + 18) & "A_a", "Line " & CStr(rowIndex + 18) & ": First Name is required.")
                        End If

                        If String.IsNullOrEmpty(formVm.SsnList(rowIndex)) And String.IsNullOrEmpty(formVm.DobList(rowIndex)) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3SSn|PART3_" & CStr(rowIndex + 18) & "B", "Line " & CStr(rowIndex + 18) & ": SSN/other TIN or DOB is required.")

                        End If

                        If (Not String.IsNullOrEmpty(formVm.SsnList(rowIndex)) AndAlso formVm.SsnList(rowIndex) <> "000-00-0000") And Not String.IsNullOrEmpty(formVm.DobList(rowIndex)) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part4DOB|PART3_" & CStr(rowIndex + 18) & "C", "Line " & CStr(rowIndex + 18) & ": Either SSN/other TIN or DOB is required, not both.")

                        End If

                        If formVm.CheckAllMonthList(rowIndex) And CheckMonth(rowIndex, formVm) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3Allmonth|PART3_" & CStr(rowIndex + 18) & "D", "Line " & CStr(rowIndex + 18) & ": Please check either 'All 12 Months' or one or more individual months, not both.")

                        End If
                        If Not formVm.CheckAllMonthList(rowIndex) And Not CheckMonth(rowIndex, formVm) Then
                            RetErrors.Add("Validation " & CStr(rowIndex + 18) & "Part3Month|PART3_" & CStr(rowIndex + 18) & "D", "Line " & CStr(rowIndex + 18) & ": Either 'All 12 Months' or one or more individual months must be checked.")


                        End If
                        ' Any later row in use clears this flag, even if the row fails its own
                        ' checks.
                        emptyEntriesInRowP3 = False
                    End If

                End If

                ' DOB
                Try
                    ' The DOB and SSN checks sit outside the in-use test, so they run for every
                    ' row. Blank rows have an empty DOB and SSN, so they produce nothing here.
                    If Not String.IsNullOrEmpty(formVm.DobList(rowIndex)) Then
                        ' DOB text must be 8 to 10 characters before it is parsed, from 1/1/YYYY
                        ' (8) up to MM/DD/YYYY (10).
                        If (formVm.DobList(rowIndex).Length < 8) OrElse (formVm.DobList(rowIndex).Length > 10) Then
                            ' Only lengths 8 to 10 are parsed below, so outside that range this is
                            ' the only DOB message written.
                            RetErrors("Validation " & CStr(rowIndex + 18) & "DOB|PART3_" & CStr(rowIndex + 18) & "C") = "Line " & CStr(rowIndex + 18) & ": Invalid date format for DOB."
                        End If

                        If (formVm.DobList(rowIndex).Length = 10 OrElse formVm.DobList(rowIndex).Length = 8 OrElse formVm.DobList(rowIndex).Length = 9) Then
                            Dim DOB As Date

                            ' TryParse follows the current culture's date rules, so whether
                            ' day-first text parses depends on that culture.
                            If Not Date.TryParse(formVm.DobList(rowIndex), DOB) Then
                                RetErrors("Validation " & CStr(rowIndex + 18) & "DOB|PART3_" & CStr(rowIndex + 18) & "C") = "Line " & CStr(rowIndex + 18) & ": Invalid date format for DOB."
                            Else
                                ' filing date the last day of the tax year check
                                If DOB.Year + 120 < BaseVm.SoftwareTaxYear OrElse DOB > maxDate1 Then
                                    ' A birth year exactly 120 years before SoftwareTaxYear
                                    ' passes. A year 121 years before fails, as does any date
                                    ' after maxDate1.
                                    Dim oldestYear = BaseVm.SoftwareTaxYear - 120

                                    ' This key matches the format key used above but is added with
                                    ' Add. On this path neither format write has happened, because
                                    ' the length was in range and the parse succeeded. The message
                                    ' shows SoftwareTaxYear minus 120 through SoftwareTaxYear,
                                    ' while the upper bound actually tested is maxDate1.
                                    RetErrors.Add("Validation " & CStr(rowIndex + 18) & "DOB|PART3_" & CStr(rowIndex + 18) & "C", "Line " & CStr(rowIndex + 18) & ": Please enter a valid DOB between the years " & oldestYear.ToString() & " and " & BaseVm.SoftwareTaxYear.ToString() & ".")
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception in the DOB checks above becomes the invalid-format message
                    ' under the same key, replacing any earlier one.
                    RetErrors("Validation " & CStr(rowIndex + 18) & "DOB|PART3_" & CStr(rowIndex + 18) & "C") = "Line " & CStr(rowIndex + 18) & ": Invalid date format for DOB."
                End Try

                ' SSN
                If Not String.IsNullOrEmpty(formVm.SsnList(rowIndex)) Then
                    ' Length 11 is nine digits plus the two hyphens of NNN-NN-NNNN. The format is
                    ' checked only after the length matches.
                    If formVm.SsnList(rowIndex).Length <> 11 Then
                        ' The ElseIf chain gives at most one SSN message per row: wrong length
                        ' first, then IsValidTaxId, then the all-zero SSN with no DOB. For
                        ' example, 123456789 has nine characters and gets only this message.
                        RetErrors.Add("Validation " & CStr(rowIndex + 18) & " SSN|PART3_" & CStr(rowIndex + 18) & "B", "Line " & CStr(rowIndex + 18) & ": SSN/other TIN must contain 9 digits.")
                    ElseIf Not ValidationTaxId.IsValidTaxId(formVm.SsnList(rowIndex), True, False) Then
                        RetErrors("Validation " & CStr(rowIndex + 18) & "SSN|PART3_" & CStr(rowIndex + 18) & "B") = "Line " & CStr(rowIndex + 18) & ": Invalid SSN/other TIN."
                    ElseIf formVm.SsnList(rowIndex) = "000-00-0000" AndAlso formVm.DobList(rowIndex).Trim.Length = 0 Then
                        ' A zero SSN with a blank or whitespace DOB counts as no identifier, the
                        ' same way the in-use checks treat a zero SSN as absent when a DOB is
                        ' present.
                        RetErrors("Validation " & CStr(rowIndex + 18) & "SSN|PART3_" & CStr(rowIndex + 18) & "B") = "Line " & CStr(rowIndex + 18) & ": SSN/other TIN or DOB is required."
                    End If
                End If

            Next rowIndex

            If emptyEntriesInRowP3 AndAlso emptyEntriesInRowByMonthP3 <> False Then
                RetErrors.Add("Validation Part3|PART3_18A_a", "At least Line 18 is required in Part III.")
            ElseIf emptyEntriesInRowP3 = False Then
                If emptyEntriesInRowByMonthP3 Then
                    RetErrors.Add("Validation Part3|PART3_18A_a", "Line 18 cannot leave blank.")
                End If
            End If

        Else
            ' Same in-use test as above, used only to detect data that must not be present.
            For i21 As Integer = 0 To (formVm.FNameList.Count - 1)

                If i21 = 0 Then

                    ' Only the in-use flags are updated here. No field checks run when
                    ' self-insured coverage is not marked.
                    If Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) Or formVm.CheckAllMonthList(0) Or CheckMonth(0, formVm) Then

                        emptyEntriesInRowByMonthP3 = False

                    End If

                ElseIf i21 > 0 Then

                    If Not String.IsNullOrEmpty(formVm.FNameList(i21)) Or Not String.IsNullOrEmpty(formVm.MNameList(i21)) Or Not String.IsNullOrEmpty(formVm.LNameList(i21)) Or Not String.IsNullOrEmpty(formVm.SsnList(i21)) Or Not String.IsNullOrEmpty(formVm.DobList(i21)) Or formVm.CheckAllMonthList(i21) Or CheckMonth(i21, formVm) Then

                        emptyEntriesInRowP3 = False

                    End If

                End If

            Next

            If emptyEntriesInRowP3 = False OrElse emptyEntriesInRowByMonthP3 = False Then
                RetErrors.Add("Validation Part3|PART3_COVERAGE", "Lines 18 - 30 must be blank as the box Provided Self-Insured Coverage in Part III is NOT checked.")
            End If

        End If

        ' Returns the shared RetErrors, the same object that Valid and ValidImport return
        ' themselves.
        Return RetErrors
    End Function

    ''' <summary>
    ''' Same as Valid but without the payer check.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1095Cvm) As Dictionary(Of String, String)

        ' Recipient and form checks add to the same RetErrors as in Valid; no ValidPayer messages
        ' are produced on this path.
        ValidRecipient(formVm.CurrRecipientVm, "1095C")
        ValidForm(formVm)

        Return RetErrors
    End Function

    ''' <summary>
    ''' True when the two sequences share any element under default equality. An empty sequence
    ''' gives False.
    ''' </summary>
    Private Shared Function ListCheck(Of T)(ByRef listOne As IEnumerable(Of T), ByRef listTwo As IEnumerable(Of T)) As Boolean

        ' Intersect compares with the element type's default equality, which for strings is exact
        ' and case-sensitive. Empty monthly codes therefore never match the code lists. Any()
        ' stops at the first shared element.
        If listOne.Intersect(listTwo).Any() Then
            Return True
        End If

        Return False
    End Function

End Class
