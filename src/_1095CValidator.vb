Imports LanraNix.Utilities


Public Class _1095CValidator
    Inherits Validation.ValidatorBase


    ''' <summary>
    ''' The payer checks read the recipient's parent filer, so CurrRecipientVm and its ParentFilerVm
    ''' must be set before this call. ValidForm runs last, after the payer and recipient checks have
    ''' run with "1095C".
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1095CVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
        ValidRecipient(formVm.CurrRecipientVm, "1095C")
        ValidForm(formVm)
        Return RetErrors
    End Function


    Private Function checkMonth(ByRef i As Long, ByRef formVm As IrsForm1095CVM) As Boolean

        For monthIndex As Integer = 0 To 11
            If formVm.CheckMonthList(i)(monthIndex) Then
                checkMonth = True
            End If
        Next
    End Function


    ''' <summary>
    ''' Adds form-level errors to RetErrors and returns it. It also writes back into formVm, so the
    ''' model changes even when no error is found. Row messages print i + 17 as the line number,
    ''' while month keys use the zero-based month index.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1095CVM)

        ' ExsitingCount and RowinExcelCount come from the model. Any count above zero adds one
        ' error each: one for an existing record and one for a repeated person.
        If formVm.ExsitingCount > 0 Then
            RetErrors.Add("Validation fullname Valid|suffix", "This employee has an existing form type in record.")
        End If
        If formVm.RowinExcelCount > 0 Then
            RetErrors.Add("Validation fullname Invalid|suffix", "Duplicate entry for the same person.")
        End If

        ' The pattern is not anchored, so it matches when the payer TIN contains the dashed 3-2-4
        ' layout anywhere, such as "123-45-6789". A 2-7 layout such as "12-3456789" does not
        ' match.
        If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 1095-C form.")

        End If

        ' Only a dashed, SSN-style recipient TIN that starts with "9" is rejected here. An
        ' undashed value skips both tests.
        If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_SSN,SSN", "Employee's SSN is invalid for this form type.")

            End If

        End If
        ' The "MM/DD/YYYY" placeholder becomes an empty string before any check, so an untouched
        ' DOB box counts as blank rather than as a bad date. The loop is bounded by
        ' FNameList.Count, so DOBList needs at least that many entries.
        For I As Integer = 0 To formVm.FNameList.Count - 1
            If formVm.DOBList(I) = "MM/DD/YYYY" Then
                formVm.DOBList(I) = ""
            End If
        Next

        formVm.ContributionAllMonths = CheckAmtField(formVm.ContributionAllMonths, "AMT_15_ALL", True)
        formVm.ContributionJan = CheckAmtField(formVm.ContributionJan, "AMT_15_JAN", True)
        formVm.ContributionFeb = CheckAmtField(formVm.ContributionFeb, "AMT_15_FEB", True)
        formVm.ContributionMar = CheckAmtField(formVm.ContributionMar, "AMT_15_MAR", True)
        formVm.ContributionApril = CheckAmtField(formVm.ContributionApril, "AMT_15_APR", True)
        formVm.ContributionMay = CheckAmtField(formVm.ContributionMay, "AMT_15_MAY", True)
        formVm.ContributionJune = CheckAmtField(formVm.ContributionJune, "AMT_15_JUNE", True)
        formVm.ContributionJuly = CheckAmtField(formVm.ContributionJuly, "AMT_15_JULY", True)
        formVm.ContributionAug = CheckAmtField(formVm.ContributionAug, "AMT_15_AUG", True)
        formVm.ContributionSep = CheckAmtField(formVm.ContributionSep, "AMT_15_SEPT", True)
        formVm.ContributionOct = CheckAmtField(formVm.ContributionOct, "AMT_15_OCT", True)
        formVm.ContributionNov = CheckAmtField(formVm.ContributionNov, "AMT_15_NOV", True)
        formVm.ContributionDec = CheckAmtField(formVm.ContributionDec, "AMT_15_DEC", True)

        ' These are the DOB bounds used below. A date earlier than 1900-01-01 or later than
        ' 2017-12-31 is rejected.
        Dim minDatetime As DateTime = DateTime.Parse("1900-1-1")
        Dim maxDatetime As DateTime = DateTime.Parse("2017-12-31")

        ' isRequied stays True until a covered-individual row counts as used. Each counter below
        ' lets its month-by-month error be reported only once across the twelve months.
        Dim isRequied As Boolean = True
        Dim coverageRowCount As Int32 = 0
        Dim CodesForOf14Row_2CCount As Int32 = 0
        Dim CodesFor15Row_1ACount As Int32 = 0
        Dim CodesFor14Row_NotPresent As Int32 = 0
        Dim CodesFor15Row_1FCount As Int32 = 0
        Dim CodesFor15Row_1GCount As Int32 = 0
        Dim CodesFor15Row_1HCount As Int32 = 0

        ' A recipient state of AS, GU, MP, PR or VI adds a single error, whichever of the five it
        ' is.
        If (formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "AS" Or _
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "GU" Or _
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "MP" Or _
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "PR" Or _
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "VI") Then
            RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")

        End If
        Dim dt As Date


        ' The covered-individual rows are checked only when IsCOVERAGE is set. Otherwise this
        ' whole block is skipped, including the at-least-one-line rule.
        If formVm.IsCOVERAGE Then

            For i As Integer = 0 To formVm.FNameList.Count - 1
                If formVm.DOBList(i) = "MM/DD/YYYY" Then
                    formVm.DOBList(i) = ""
                End If
                ' A row counts as used when any name part, the SSN, the DOB or the all-months flag
                ' is non-empty, or any single month is ticked. Only used rows get the name,
                ' SSN/DOB and month checks.
                Dim fieldsFilled As Boolean = (Not String.IsNullOrEmpty(formVm.FNameList(i))) Or (Not String.IsNullOrEmpty(formVm.MNameList(i))) Or (Not String.IsNullOrEmpty(formVm.LNameList(i))) Or (Not String.IsNullOrEmpty(formVm.SuffixList(i))) Or (Not String.IsNullOrEmpty(formVm.SSNList(i))) Or (Not String.IsNullOrEmpty(formVm.DOBList(i))) Or formVm.checkAllMonthList(i)
                Dim anyMonthTicked As Boolean = checkMonth(i, formVm)
                If fieldsFilled Or anyMonthTicked Then
                    If formVm.MNameList(i).Trim.Length > 1 Then
                        RetErrors.Add("Validation" & i + 17 & " Part3Mname|PART3_" & i + 17 & "A_b", "Line " & i + 17 & ": Middle Name can not be more than 1 characters.")
                    End If
                    If formVm.SuffixList(i).Trim.Length > 3 Then
                        RetErrors.Add("Validation" & i + 17 & " Part3Sname|PART3_" & i + 17 & "A_d", "Line " & i + 17 & ": Suffix can not be more than 3 characters.")
                    End If
                    If formVm.LNameList(i).Trim.Length > 40 Then
                        RetErrors.Add("Validation" & i + 17 & " Part3LnameL|PART3_" & i + 17 & "A_c", "Line " & i + 17 & ": Last Name can not be more than 40 characters.")
                    End If
                    If formVm.FNameList(i).Trim.Length > 40 Then
                        RetErrors.Add("Validation " & i + 17 & "Part3FnameL|PART3_" & i + 17 & "A_a", "Line " & i + 17 & ": First Name can not be more than 40 characters.")
                    End If
                    If String.IsNullOrEmpty(formVm.LNameList(i)) Then
                        RetErrors.Add("Validation" & i + 17 & " Part3Lname|PART3_" & i + 17 & "A_c", "Line " & i + 17 & ": Last Name is required.")
                    End If

                    If String.IsNullOrEmpty(formVm.FNameList(i)) Then
                        RetErrors.Add("Validation " & i + 17 & "Part3Fname|PART3_" & i + 17 & "A_a", "Line " & i + 17 & ": First Name is required.")
                    End If

                    ' Exactly one of SSN and DOB must be given. Both empty adds the "required"
                    ' error, and both present adds the "not both" error.
                    If String.IsNullOrEmpty(formVm.SSNList(i)) And String.IsNullOrEmpty(formVm.DOBList(i)) Then
                        RetErrors.Add("Validation " & i + 17 & "Part3SSn|PART3_" & i + 17 & "B", "Line " & i + 17 & ": SSN or DOB is required.")
                    End If
                    If (Not String.IsNullOrEmpty(formVm.SSNList(i))) And (Not String.IsNullOrEmpty(formVm.DOBList(i))) Then
                        RetErrors.Add("Validation " & i + 17 & "Part4DOB|PART3_" & i + 17 & "C", "Line " & i + 17 & ": Either SSN or DOB is required, not both.")
                    End If

                    ' The all-months flag and the individual months exclude each other, and one of
                    ' them is needed. Having both set, or neither, adds an error on field D of the
                    ' row.
                    If formVm.checkAllMonthList(i) And checkMonth(i, formVm) Then
                        RetErrors.Add("Validation " & i + 17 & "Part3Allmonth|PART3_" & i + 17 & "D", "Line " & i + 17 & ": Please check either all 12 months or one or more individual months.")
                    End If
                    If Not formVm.checkAllMonthList(i) And Not checkMonth(i, formVm) Then
                        RetErrors.Add("Validation " & i + 17 & "Part3Month|PART3_" & i + 17 & "D", "Line " & i + 17 & ": you must check either all 12 months or one or more individual months, not both.")
                    End If
                    ' Any used row clears the requirement, so one filled line from 17 onward is
                    ' enough.
                    isRequied = False
                End If

                ' The DOB check runs for every row, used or not. A trimmed length of 8, 9 or 10
                ' lets forms such as "1/5/1980", "1/15/1980" and "01/15/1980" go on to parsing. A
                ' length of 0 means no DOB, and any other length adds an invalid-format error
                ' without parsing.
                If formVm.DOBList(i).Trim.Length = 10 Or
                formVm.DOBList(i).Trim.Length = 8 Or
                formVm.DOBList(i).Trim.Length = 9 Or
                 formVm.DOBList(i).Trim.Length = 0 Then

                    If Not String.IsNullOrEmpty(formVm.DOBList(i)) Then


                        ' TryParse uses the current culture's date rules. A parsed date is then
                        ' checked against the bounds: "12/31/1899" is too early and "01/01/2018"
                        ' is too late, and each case has its own message.
                        If Not DateTime.TryParse(formVm.DOBList(i), dt) Then
                            RetErrors.Add("Validation " & i + 17 & "DOB|PART3_" & i + 17 & "C", "Line " & i + 17 & ": Invalid date format for DOB.")
                        Else
                            If DateTime.Compare(dt, minDatetime) < 0 Then
                                RetErrors.Add("Validation " & i + 17 & "DOB|PART3_" & i + 17 & "C", "Line " & i + 17 & ": DOB must be after 01/01/1900.")

                            Else
                                If DateTime.Compare(dt, maxDatetime) > 0 Then
                                    RetErrors.Add("Validation " & i + 17 & "DOB|PART3_" & i + 17 & "C", "Line " & i + 17 & ": DOB must be befor 01/01/2017.")

                                End If
                            End If
                        End If
                    End If
                Else
                    RetErrors.Add("Validation " & i + 17 & "DOB|PART3_" & i + 17 & "C", "Line " & i + 17 & ": Invalid date format for DOB.")
                End If

                ' A non-empty SSN is passed to isValidTaxId with True. When that call returns
                ' False, a per-line "SSN is invalid" error is added.
                If Not String.IsNullOrEmpty(formVm.SSNList(i)) Then
                    If Not LanraNix.TaxSoftware.ViewModel.Validation.ValidationTaxId.isValidTaxId(formVm.SSNList(i), True) Then
                        RetErrors.Add("Validation " & i + 17 & " SSN|PART3_" & i + 17 & "B", "Line " & i + 17 & ": SSN is invalid.")
                    End If
                End If

            Next
            ' This is raised only inside the coverage block, and only when no row counted as used.
            If isRequied = True Then
                RetErrors.Add("Validation Part3|PART3_17A_a", "At least one line is required for Lines 17-34")

            End If
        End If

        ' Zero means no start month and is allowed. Any other value must be from 1 to 12, so 13 or
        ' -1 adds an error.
        If formVm.StartMonth <> 0 Then
            If formVm.StartMonth < 1 Or formVm.StartMonth > 12 Then
                RetErrors.Add("Validation StartMonth|MONTH_START", "Plan Start Month is invalid. Must be between 1 and 12")
            End If
        End If

        If String.IsNullOrEmpty(formVm.CoverageAllMonths) Then
            Dim i As Boolean = False
            For it As Integer = 0 To formVm.CoverageList.Count - 1
                If String.IsNullOrEmpty(formVm.CoverageList(it)) Then
                    i = True
                End If
            Next
            If i Then
                RetErrors.Add("Validation Offer of Coverage1|CODE_14_ALL", " Line 14 for All 12 months or All individual months must be filled out. If there is no coverage, use code 1H.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
            Dim containIndividualValue As Boolean = False
            For i As Integer = 0 To 11
                If Not String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                    containIndividualValue = True
                End If
            Next
            If containIndividualValue Then
                RetErrors.Add("Validation Offer of Coverage2|AMT_15_ALL", "Please enter a value for Line 15 all 12 months or all individual months, not both")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

            Dim containIndividualValue As Boolean = False
            For i As Integer = 0 To 11
                If Not String.IsNullOrEmpty(formVm.CoverageList(i)) Then
                    containIndividualValue = True
                End If
            Next
            If containIndividualValue Then
                RetErrors.Add("Validation Offer of Coverage3|CODE_14_ALL", "You can only select Line 14 All 12 Months or one or more months. You cannot select both.")
            End If
        End If
        For i As Integer = 0 To 11


            If Not String.IsNullOrEmpty(formVm.Section4980hList(i)) Then
                If formVm.Section4980hList(i) <> "2A" And formVm.Section4980hList(i) <> "2B" And formVm.Section4980hList(i) <> "2C" And formVm.Section4980hList(i) <> "2D" And formVm.Section4980hList(i) <> "2E" And formVm.Section4980hList(i) <> "2F" And formVm.Section4980hList(i) <> "2G" And formVm.Section4980hList(i) <> "2H" Then
                    RetErrors.Add("Validation 4980 Safe Harbor" & i & "|CODE_16_ALL", "Safe Harbor does not match the allowed Codes.")
                End If
            End If

            If Not String.IsNullOrEmpty(formVm.CoverageList(i)) Then
                If (coverageRowCount = 0 AndAlso (formVm.CoverageList(i) <> "1A")) And formVm.CoverageList(i) <> "1B" And formVm.CoverageList(i) <> "1C" And formVm.CoverageList(i) <> "1D" And formVm.CoverageList(i) <> "1E" And formVm.CoverageList(i) <> "1F" And formVm.CoverageList(i) <> "1G" And formVm.CoverageList(i) <> "1H" And formVm.CoverageList(i) <> "1J" And formVm.CoverageList(i) <> "1K" Then
                    RetErrors.Add("Validation Offer of" & i & " Coverage|CODE_14_ALL", "Offer of Coverage does not match the allowed Codes.")
                    coverageRowCount += 1
                Else

                    If ((CodesForOf14Row_2CCount = 0) AndAlso formVm.CoverageList(i) = "1G") And (formVm.Section4980hList(i) = "2C") Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage|CODE_14_ALL", "Code 2C cannot be used for Line 16 when Code 1G is used for Line 14.")
                        CodesForOf14Row_2CCount += 1
                    End If
                    If (CodesFor15Row_1ACount = 0 AndAlso formVm.CoverageList(i) = "1A") And Not String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1A.")
                        CodesFor15Row_1ACount += 1
                    End If
                    If (CodesFor15Row_1FCount = 0 AndAlso formVm.CoverageList(i) = "1F") And Not String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage 1F|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1F.")
                        CodesFor15Row_1FCount += 1
                    End If
                    If (CodesFor15Row_1GCount = 0 AndAlso formVm.CoverageList(i) = "1G") And Not String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage 1G|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1G.")
                        CodesFor15Row_1GCount += 1
                    End If
                    If (CodesFor15Row_1HCount = 0 AndAlso formVm.CoverageList(i) = "1H") And Not String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage 1H|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1H.")
                        CodesFor15Row_1HCount += 1
                    End If
                    If (CodesFor14Row_NotPresent = 0 AndAlso (formVm.CoverageList(i) <> "1A" And formVm.CoverageList(i) <> "1F" And formVm.CoverageList(i) <> "1G" And formVm.CoverageList(i) <> "1H")) And String.IsNullOrEmpty(formVm.ContributionList(i)) Then
                        RetErrors.Add("Validation Offer of" & i & " Coverage|CODE_14_ALL", " Line 15 All 12 months or all individual months are required. If Employee Required Contribution is zero, enter '0.00'.")
                        CodesFor14Row_NotPresent += 1
                    End If
                End If
            End If
        Next

        If Not String.IsNullOrEmpty(formVm.Section4980hAllMonths) Then
            If formVm.Section4980hAllMonths <> "2A" And formVm.Section4980hAllMonths <> "2B" And formVm.Section4980hAllMonths <> "2C" And formVm.Section4980hAllMonths <> "2D" And formVm.Section4980hAllMonths <> "2E" And formVm.Section4980hAllMonths <> "2F" And formVm.Section4980hAllMonths <> "2G" And formVm.Section4980hAllMonths <> "2H" Then
                RetErrors.Add("Validation 4980 Safe Harbor|CODE_16_ALL", "Safe Harbor does not match the allowed Codes.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

            If formVm.CoverageAllMonths <> "1A" And formVm.CoverageAllMonths <> "1B" And formVm.CoverageAllMonths <> "1C" And formVm.CoverageAllMonths <> "1D" And formVm.CoverageAllMonths <> "1E" And formVm.CoverageAllMonths <> "1F" And formVm.CoverageAllMonths <> "1G" And formVm.CoverageAllMonths <> "1H" And formVm.CoverageAllMonths <> "1J" And formVm.CoverageAllMonths <> "1K" Then
                RetErrors.Add("Validation Offer of Coverage4|CODE_14_ALL", "Offer of Coverage does not match the allowed Codes.")
            Else
                If formVm.CoverageAllMonths = "1G" And formVm.Section4980hAllMonths = "2C" Then
                    RetErrors.Add("Validation Section4980hAllMonths|CODE_16_ALL", "Code 2C cannot be used for Line 16 when Code 1G is used for Line 14.")
                End If
                If formVm.CoverageAllMonths = "1A" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors.Add("Validation Offer of Coverage All1|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1A.")
                End If
                If formVm.CoverageAllMonths = "1F" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors.Add("Validation Offer of Coverage All 1F|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1F.")
                End If
                If formVm.CoverageAllMonths = "1G" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors.Add("Validation Offer of Coverage All 1G|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1G.")
                End If
                If formVm.CoverageAllMonths = "1H" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors.Add("Validation Offer of Coverage All 1H|CODE_14_ALL", "You should leave Line 15 blank for any month where Line 14 has code 1H.")
                End If
                If (formVm.CoverageAllMonths <> "1A") And formVm.CoverageAllMonths <> "1F" And formVm.CoverageAllMonths <> "1G" And formVm.CoverageAllMonths <> "1H" And String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                    RetErrors.Add("Validation Offer of Coverage All2|CODE_14_ALL", " Line 15 All 12 months or all individual months are required. If Employee Required Contribution is zero, enter '0.00'.")
                End If
            End If

        End If
        If Not String.IsNullOrEmpty(formVm.Section4980hAllMonths) Then
            Dim containIndividualValue As Boolean = False
            For i As Integer = 0 To 11
                If Not String.IsNullOrEmpty(formVm.Section4980hList(i)) Then
                    containIndividualValue = True
                End If
            Next
            If containIndividualValue Then
                RetErrors.Add("Validation 4980 Safe Harbor all|CODE_16_ALL", "Please enter a value for Line 16 all 12 months or all individual months, not both")
            End If

        End If
        Return RetErrors
    End Function

    ''' <summary>
    ''' This import path runs only the recipient and form checks, with no payer check, and adds to
    ''' the same RetErrors.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1095CVM) As Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, "1095C")

        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
