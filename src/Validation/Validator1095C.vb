Imports System.Text.RegularExpressions

Namespace Validation
    ''' <summary>
    ''' Validates one 1095-C employee record and collects the problems in RetErrors. Each key is a
    ''' description, a '|' and the screen field or fields the message belongs to. The key is what
    ''' keeps entries apart, so two messages for the same field need different descriptions.
    ''' </summary>
    Public Class Validator1095C
        Inherits ValidatorBase
        ''' <summary>
        ''' The constructor sets nothing up. RetErrors is reached through ValidatorBase, and no
        ''' method here empties it, so every call made on one instance adds its entries to the same
        ''' collection.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Function Valid(ByRef formVm As IrsForm1095Cvm) As Dictionary(Of String, String)
            ' Both CurrRecipientVm and its ParentFilerVm are dereferenced without a check, so the
            ' record must carry both before Valid is called.
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
            ValidRecipient(formVm.CurrRecipientVm, "1095C")
            ' ValidForm's return value is discarded here; only its additions to RetErrors and its
            ' edits to formVm matter.
            ValidForm(formVm)
            ' Returns the same dictionary instance that the three checks filled, not a copy.
            Return RetErrors
        End Function
        ''' <summary>
        ''' True when at least one of the twelve individual month boxes is ticked for
        ''' covered-individual row i. This does not look at the all-12-months box.
        ''' </summary>
        Private Function checkMonth(ByRef i As Long, ByRef formVm As IrsForm1095Cvm) As Boolean
            ' Starts False and only ever flips to True, so one ticked box among the twelve is
            ' enough. CheckMonthList(i) must hold at least 12 entries, because indexes 0 to 11 are
            ' read directly.
            Dim monthChecked As Boolean = False
            For x = 0 To 11
                ' Each element goes through CBool, so the list may hold any value that CBool
                ' converts, not only Booleans.
                If CBool(formVm.CheckMonthList(i)(x)) Then
                    monthChecked = True
                End If
            Next
            Return monthChecked
        End Function

        Public Function ValidForm(ByRef formVm As IrsForm1095Cvm)
            ' ExsitingCount is a count of forms already on record for this employee, so any value
            ' above zero blocks a second one.
            If formVm.ExsitingCount > 0 Then
                ' The description "Valid" differs from "Invalid" in the duplicate-row entry below.
                ' Both messages can then be stored against the same "suffix" field without a key
                ' clash.
                RetErrors.Add("Validation fullname Valid|suffix", "This employee has an existing form type in record.")
            End If

            ' RowinExcelCount above zero means the same employee appears more than once in the
            ' incoming rows.
            If (formVm.RowinExcelCount) > 0 Then
                RetErrors.Add("Validation fullname Invalid|suffix", "Duplicate entry for the same employee.")
            End If

            ' The pattern has no anchors, so it matches a ###-##-#### group anywhere in the text.
            ' "123-45-6789" matches; an EIN written as "12-3456789" does not.
            Dim matchEmpSsn As Regex = New Regex("\d{3}-\d{2}-\d{4}")
            ' Regex.IsMatch throws on a null input, so the payer's TaxId must be a string
            ' (possibly empty), never Nothing.
            If matchEmpSsn.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
                ' Any ###-##-#### group counts, so a payer TaxId such as "123-45-6789" is rejected
                ' while "12-3456789" passes.
                RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 1095-C form.")
            End If
            ' Only flags an employee number that is in SSN layout and begins with 9.
            If matchEmpSsn.IsMatch(formVm.CurrRecipientVm.TaxId) AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                ' One message is tied to all four listed screen fields, so each of them is marked
                ' by this single entry.
                RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_TIN,SSN", "Employee's SSN is invalid for this form type.")
            End If

            ' Turns the DefaultDate placeholder into an empty string. The SSN/DOB and date checks
            ' below then treat that row as having no DOB.
            For x As Integer = 0 To (formVm.FNameList.Count - 1)
                ' DobList is indexed by FNameList's count. DobList must therefore be at least as
                ' long as FNameList, and the same holds for every per-row list read in the Part 3
                ' loops below.
                If formVm.DobList(x) = DefaultDate Then
                    ' After this, a row whose DOB was the placeholder fails the IsNullOrEmpty
                    ' tests below. It then needs an SSN instead, and it skips the DOB format
                    ' checks.
                    formVm.DobList(x) = ""
                End If
            Next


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

            ' DOB limits for the covered-individual rows. DateTime.Parse is outside any Try, so
            ' these constants must parse.
            Dim firstDay As DateTime = DateTime.Parse(FirstDayOf1900)
            Dim lastDay As DateTime = DateTime.Parse(LastDayOfTheYear)
            ' Starts True and turns False as soon as any row after the first holds data.
            Dim noCovreageError As Boolean = True
            Dim coverageMandatory As Boolean = True
            ' These counters let each cross-month message be raised for the first qualifying month
            ' only, so a code repeated over several months gives one entry.
            Dim invalidCodeCount As Integer = 0
            Dim missingContributionCount As Integer = 0
            Dim code1FCount As Integer = 0
            Dim code1HCount As Integer = 0
            Dim code1ACount As Integer = 0
            Dim code1GCount As Integer = 0
            Dim code1G2CCount As Integer = 0

            ' Part 2 Match State in Address

            If formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "AS" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "GU" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "MP" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "PR" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "VI" Then

                ' These five codes are blocked for the employee address regardless of the rest of
                ' the form.
                RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")
            End If
            'If the coverage checkbox is checked
            If formVm.IsCoverage Then

                For j As Integer = 0 To (formVm.FNameList.Count - 1)
                    If formVm.DobList(j) = DefaultDate Then
                        formVm.DobList(j) = ""
                    End If
                    ' The row-0 and later-row branches run the same checks. Row 0 uses the literal
                    ' 17 and clears coverageMandatory, while later rows use j + 17 and clear
                    ' noCovreageError.
                    If j = 0 Then


                        ' A row is validated only if any name, SSN, DOB or month box is filled, so
                        ' untouched rows are skipped. Or does not short-circuit, so checkMonth
                        ' runs every time.
                        If (Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) _
                            Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or Not String.IsNullOrEmpty(formVm.SuffixList(0)) _
                            Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) _
                            Or formVm.CheckAllMonthList(0) Or checkMonth(0, formVm)) Then
                            ' Trim is called without a null test, so every name and suffix list
                            ' must hold empty strings rather than Nothing for each row.
                            If (formVm.MNameList(0).Trim.Length > 1) Then
                                RetErrors.Add("Validation" & 17 & " Part3Mname|PART3_" & 17 & "A_b",
                                      "Line " & 17 & ": Middle Name can not be more than 1 characters.")
                            End If
                            If (formVm.SuffixList(0).Trim.Length > 3) Then
                                RetErrors.Add("Validation" & 17 & " Part3Sname|PART3_" & 17 & "A_d",
                                      "Line " & 17 & ": Suffix can not be more than 3 characters.")
                            End If
                            If (formVm.LNameList(0).Trim.Length > 40) Then
                                RetErrors.Add("Validation" & 17 & " Part3LnameL|PART3_" & 17 & "A_c",
                                      "Line " & 17 & ": Last Name can not be more than 40 characters.")
                            End If
                            ' The length check uses the description "Part3FnameL" and the required
                            ' check uses "Part3Fname". The two keys on field A_a stay distinct.
                            If (formVm.FNameList(0).Trim.Length > 40) Then
                                RetErrors.Add("Validation " & 17 & "Part3FnameL|PART3_" & 17 & "A_a",
                                       "Line " & 17 & ": First Name can not be more than 40 characters.")
                            End If
                            ' IsNullOrEmpty does not trim, so a last name made only of spaces
                            ' counts as present here.
                            If (String.IsNullOrEmpty(formVm.LNameList(0))) Then
                                RetErrors.Add("Validation" & 17 & " Part3Lname|PART3_" & 17 & "A_c",
                                                                  "Line " & 17 & ": Last Name is required.")
                            End If
                            If (String.IsNullOrEmpty(formVm.FNameList(0))) Then
                                RetErrors.Add("Validation " & 17 & "Part3Fname|PART3_" & 17 & "A_a",
                                               "Line " & 17 & ": First Name is required.")
                            End If
                            ' A row needs an SSN or a DOB.
                            If (String.IsNullOrEmpty(formVm.SsnList(0))) And String.IsNullOrEmpty(formVm.DobList(0)) Then
                                ' Field B is the SSN field. This entry uses the description
                                ' "Part3SSn", which keeps it apart from the SSN format entries
                                ' added after the DOB checks.
                                RetErrors.Add("Validation " & 17 & "Part3SSn|PART3_" & 17 & "B",
                                                                       "Line " & 17 & ": SSN or DOB is required.")
                            End If
                            ' "000-00-0000" counts as no SSN here, so a DOB alongside it is
                            ' accepted.
                            If (Not String.IsNullOrEmpty(formVm.SsnList(0)) AndAlso formVm.SsnList(0) <> "000-00-0000") And Not String.IsNullOrEmpty(formVm.DobList(0)) Then
                                ' "Part4DOB" is kept apart from the "DOB" description used by the
                                ' date format checks. Both kinds of message can then sit on field
                                ' C for the same row.
                                RetErrors.Add("Validation " & 17 & "Part4DOB|PART3_" & 17 & "C",
                                                                       "Line " & 17 & ": Either SSN or DOB is required, not both.")
                            End If
                            ' The all-12-months box and the individual month boxes are mutually
                            ' exclusive, and the next check requires one of them.
                            If formVm.CheckAllMonthList(0) And checkMonth(0, formVm) Then
                                RetErrors.Add("Validation " & 17 & "Part3Allmonth|PART3_" & 17 & "D",
                                                                       "Line " & 17 & ": Please check either all 12 months or one or more individual months, not both.")
                            End If
                            ' Not binds only to CheckAllMonthList(0), and the comparison is
                            ' evaluated first. The test reads as: all-months box clear and no
                            ' individual month ticked.
                            If Not formVm.CheckAllMonthList(0) And checkMonth(0, formVm) = False Then
                                RetErrors.Add("Validation " & 17 & "Part3Month|PART3_" & 17 & "D",
                                                                       "Line " & 17 & ": you must check either all 12 months or one or more individual months.")
                            End If
                            coverageMandatory = False
                        End If
                    ElseIf j > 0 Then

                        If (Not String.IsNullOrEmpty(formVm.FNameList(j)) Or Not String.IsNullOrEmpty(formVm.MNameList(j)) _
                            Or Not String.IsNullOrEmpty(formVm.LNameList(j)) Or Not String.IsNullOrEmpty(formVm.SuffixList(j)) _
                            Or Not String.IsNullOrEmpty(formVm.SsnList(j)) Or Not String.IsNullOrEmpty(formVm.DobList(j)) _
                             Or formVm.CheckAllMonthList(j) Or checkMonth(j, formVm)) Then

                            If (formVm.MNameList(j).Trim.Length > 1) Then
                                ' + is evaluated before &, so j + 17 is added before joining. For
                                ' j = 2 the key is "Validation19 Part3Mname|PART3_19A_b", not
                                ' "Validation217 …".
                                RetErrors.Add("Validation" & j + 17 & " Part3Mname|PART3_" & j + 17 & "A_b",
                                          "Line " & j + 17 & ": Middle Name can not be more than 1 characters.")
                            End If
                            If (formVm.SuffixList(j).Trim.Length > 3) Then
                                RetErrors.Add("Validation" & j + 17 & " Part3Sname|PART3_" & j + 17 & "A_d",
                                      "Line " & j + 17 & ": Suffix can not be more than 3 characters.")
                            End If
                            If (formVm.LNameList(j).Trim.Length > 40) Then
                                RetErrors.Add("Validation" & j + 17 & " Part3LnameL|PART3_" & j + 17 & "A_c",
                                      "Line " & j + 17 & ": Last Name can not be more than 40 characters.")
                            End If
                            If (formVm.FNameList(j).Trim.Length > 40) Then
                                RetErrors.Add("Validation " & j + 17 & "Part3FnameL|PART3_" & j + 17 & "A_a",
                                       "Line " & j + 17 & ": First Name can not be more than 40 characters.")
                            End If
                            If (String.IsNullOrEmpty(formVm.LNameList(j))) Then
                                RetErrors.Add("Validation" & j + 17 & " Part3Lname|PART3_" & j + 17 & "A_c",
                                                                  "Line " & j + 17 & ": Last Name is required.")
                            End If
                            If (String.IsNullOrEmpty(formVm.FNameList(j))) Then
                                RetErrors.Add("Validation " & j + 17 & "Part3Fname|PART3_" & j + 17 & "A_a",
                                               "Line " & j + 17 & ": First Name is required.")
                            End If
                            If (String.IsNullOrEmpty(formVm.SsnList(j))) And String.IsNullOrEmpty(formVm.DobList(j)) Then
                                RetErrors.Add("Validation " & j + 17 & "Part3SSn|PART3_" & j + 17 & "B",
                                                                       "Line " & j + 17 & ": SSN or DOB is required.")
                            End If
                            If (Not String.IsNullOrEmpty(formVm.SsnList(j)) AndAlso formVm.SsnList(j) <> "000-00-0000") And Not String.IsNullOrEmpty(formVm.DobList(j)) Then
                                RetErrors.Add("Validation " & j + 17 & "Part4DOB|PART3_" & j + 17 & "C",
                                                                       "Line " & j + 17 & ": Either SSN or DOB is required, not both.")
                            End If
                            If formVm.CheckAllMonthList(j) And checkMonth(j, formVm) Then
                                RetErrors.Add("Validation " & j + 17 & "Part3Allmonth|PART3_" & j + 17 & "D",
                                                                       "Line " & j + 17 & ": Please check either all 12 months or one or more individual months, not both.")
                            End If
                            If Not formVm.CheckAllMonthList(j) And checkMonth(j, formVm) = False Then
                                RetErrors.Add("Validation " & j + 17 & "Part3Month|PART3_" & j + 17 & "D",
                                                                       "Line " & j + 17 & ": you must check either all 12 months or one or more individual months.")
                            End If

                            ' Marks that some line from 18 onward has data.
                            noCovreageError = False
                        End If

                    End If
                    ' Any exception raised while checking the DOB is reported as a format error
                    ' for that row instead of stopping validation.
                    Try

                        ' Runs for every row whose DOB is non-empty, whether or not the row passed
                        ' the data guard above.
                        If Not String.IsNullOrEmpty(formVm.DobList(j)) Then
                            ' Fewer than 8 or more than 10 characters cannot be a date. For
                            ' example, "1/1/1990" is 8 characters and "01/01/1990" is 10.
                            If formVm.DobList(j).Length < 8 OrElse formVm.DobList(j).Length > 10 Then
                                ' Uses the indexer instead of Add, so setting this key again at
                                ' the parse or catch step replaces the message rather than
                                ' throwing on a duplicate key.
                                RetErrors("Validation " & j + 17 & "DOB|PART3_" & j + 17 & "C") = "Line " & j + 17 & ": Invalid date format for DOB."
                            End If
                            ' For a non-empty DOB, lengths 8, 9 and 10 are exactly the ones not
                            ' rejected above, so each DOB goes through only one of these two
                            ' branches.
                            If formVm.DobList(j).Length = 10 OrElse formVm.DobList(j).Length = 8 OrElse formVm.DobList(j).Length = 9 Then
                                Dim validDOBFormat As DateTime
                                ' TryParse uses the current culture, so which day/month orders are
                                ' accepted depends on the machine's settings.
                                If (Not DateTime.TryParse(formVm.DobList(j), validDOBFormat)) Then
                                    RetErrors("Validation " & j + 17 & "DOB|PART3_" & j + 17 & "C") = "Line " & j + 17 & ": Invalid date format for DOB."
                                Else
                                    ' Reached only when the length is 8 to 10 and parsing
                                    ' succeeded. The format steps above have not set this row's
                                    ' DOB key, so Add does not collide with them. The comparisons
                                    ' are strict, so a DOB equal to firstDay or lastDay is
                                    ' accepted.
                                    If validDOBFormat < firstDay Then
                                        RetErrors.Add("Validation " & j + 17 & "DOB|PART3_" & j + 17 & "C", "Line " & j + 17 & ": DOB must be after 01/01/1900.")
                                    ElseIf validDOBFormat > lastDay Then
                                        RetErrors.Add("Validation " & j + 17 & "DOB|PART3_" & j + 17 & "C", "Line " & j + 17 & ": DOB must be before 01/01/2020.")
                                    End If
                                End If
                            End If
                        End If

                    Catch ex As Exception
                        ' Any exception in the block lands here, including an index past the end
                        ' of DobList. It is reported as a DOB format error for that row.
                        RetErrors("Validation " & j + 17 & "DOB|PART3_" & j + 17 & "C") = "Line " & j + 17 & ": Invalid date format for DOB."
                    End Try

                    ' Outside the Try, so SsnList must have an entry for every row; a missing
                    ' entry stops validation instead of being reported.
                    If Not String.IsNullOrEmpty(formVm.SsnList(j)) Then
                        ' 11 characters is the hyphenated layout: 9 digits plus 2 hyphens, as in
                        ' "123-45-6789".
                        If formVm.SsnList(j).Length <> 11 Then
                            ' The key uses " SSN" with a leading space, while the invalid-SSN key
                            ' below uses "SSN" without one. For example, "123456789" has 9
                            ' characters, fails the length test and gets this message.
                            RetErrors.Add("Validation " & j + 17 & " SSN|PART3_" & j + 17 & "B", "Line " & j + 17 & ": SSN must contain 9 digits.")
                        Else
                            ' Only 11-character values reach this call.
                            If Not ValidationTaxId.IsValidTaxId(formVm.SsnList(j), True, False) Then
                                RetErrors("Validation " & j + 17 & "SSN|PART3_" & j + 17 & "B") = "Line " & j + 17 & ": Invalid SSN."
                            Else
                                ' An all-zero SSN still needs a DOB.
                                If formVm.SsnList(j) = "000-00-0000" AndAlso formVm.DobList(j).Trim.Length = 0 Then
                                    ' The row-level check earlier treats "000-00-0000" as a
                                    ' supplied SSN. This branch is where a missing DOB beside an
                                    ' all-zero SSN gets reported.
                                    RetErrors("Validation " & j + 17 & "SSN|PART3_" & j + 17 & "B") = "Line " & j + 17 & ": SSN or DOB is required."
                                End If
                            End If

                        End If
                    End If
                Next

                ' The coverage box is ticked but no row holds any data.
                If noCovreageError AndAlso (coverageMandatory <> False) Then
                    RetErrors.Add("Validation Part3|PART3_17A_a", "At least one line is required for Lines 17-34")
                ElseIf Not noCovreageError AndAlso coverageMandatory Then
                    RetErrors.Add("Validation Part3|PART3_17A_a", "Line 17 cannot leave blank")
                End If
            Else

                ' With the coverage box unticked, the rows are only scanned for data. No field,
                ' DOB or SSN checks run.
                For j As Integer = 0 To (formVm.FNameList.Count - 1)

                    If j = 0 Then
                        If (Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) _
                        Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or Not String.IsNullOrEmpty(formVm.SuffixList(0)) _
                        Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) _
                        Or formVm.CheckAllMonthList(0) Or checkMonth(0, formVm)) Then
                            coverageMandatory = False
                        End If

                    ElseIf j > 0 Then

                        If (Not String.IsNullOrEmpty(formVm.FNameList(j)) Or Not String.IsNullOrEmpty(formVm.MNameList(j)) _
                      Or Not String.IsNullOrEmpty(formVm.LNameList(j)) Or Not String.IsNullOrEmpty(formVm.SuffixList(j)) _
                      Or Not String.IsNullOrEmpty(formVm.SsnList(j)) Or Not String.IsNullOrEmpty(formVm.DobList(j)) _
                      Or formVm.CheckAllMonthList(j) Or checkMonth(j, formVm)) Then
                            noCovreageError = False
                        End If

                    End If

                Next

                ' Any data in any row while the coverage box is unticked requires the box to be
                ' ticked.
                If Not noCovreageError OrElse Not coverageMandatory Then
                    RetErrors.Add("Validation Part3|PART3_COVERAGE", "Part 3 - Covered Individual checkbox is required")
                End If

            End If


            ' 0 means no plan start month was entered; any other value must be a whole month, 1 to 12.
            If formVm.StartMonth <> 0 AndAlso (formVm.StartMonth < 1 Or formVm.StartMonth > 12 Or formVm.StartMonth Mod 1 <> 0) Then
                RetErrors.Add("Validation StartMonth|MONTH_START", "Plan Start Month is invalid. Must be between 1 and 12")
            End If

            If String.IsNullOrEmpty(formVm.CoverageAllMonths) Then
                Dim blankMonthCoverage As Boolean = False
                For i1 As Integer = 0 To (formVm.CoverageList.Count - 1)

                    If String.IsNullOrEmpty(formVm.CoverageList(i1)) Then
                        blankMonthCoverage = True
                    End If
                Next
                If blankMonthCoverage Then
                    RetErrors.Add("Validation Offer of Coverage1|CODE_14_ALL", "Line 14 for All 12 months or All individual months must be filled out. If there is no coverage, use code 1H.")
                End If
            End If

            ' The Boolean becomes True when any month holds a contribution. An all-months value
            ' plus even one monthly value raises the message.
            If Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                Dim blankMonthContribution As Boolean = False
                ' Indexes 0 to 11 are read directly, so ContributionList, CoverageList and
                ' Section4980HList must each hold at least 12 entries.
                For i1 As Integer = 0 To 11
                    If Not String.IsNullOrEmpty(formVm.ContributionList(i1)) Then
                        blankMonthContribution = True
                    End If
                Next
                If blankMonthContribution Then
                    RetErrors.Add("Validation Offer of Coverage2|AMT_15_ALL", "Please enter a value for Line 15 all 12 months or all individual months, not both")
                End If
            End If


            If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then
                Dim blankMonthContribution As Boolean = False
                For i1 As Integer = 0 To 11
                    If Not String.IsNullOrEmpty(formVm.CoverageList(i1)) Then
                        blankMonthContribution = True
                    End If
                Next
                If blankMonthContribution Then
                    RetErrors.Add("Validation Offer of Coverage3|CODE_14_ALL", "You can only select Line 14 All 12 Months or one or more months. You cannot select both.")
                End If
            End If

            'Validate 1G... it cannot coexist with any other code under the month section of line 14
            Dim chG1 As Integer = 0
            For idxLine14 As Integer = 0 To 11
                If formVm.CoverageList(idxLine14) = "1G" Then
                    chG1 = chG1 + 1
                End If

            Next

            ' Counts of 1 through 11 raise the message; 0 and 12 do not. For example, 1G in 3
            ' months gives chG1 = 3 and an error.
            If chG1 > 0 And chG1 < 12 Then
                ' The key description "Offer of Coverage" has no number, so it does not collide
                ' with the numbered "Offer of Coverage1" to "4" entries raised elsewhere.
                RetErrors("Validation Offer of Coverage|CODE_14_ALL") = "Other codes cannot be used for Line 14 when Code 1G is used."
            End If

            'Validate Line Safe Harbor 16 with listed values 2A..2H only to be used
            For sh4980 As Integer = 0 To 11
                ' An empty month is allowed. Each bad month gets its own entry, because the month
                ' index is part of the key; for example, a bad March code (index 2) gives
                ' "Validation 4980 Safe Harbor2|CODE_16_ALL".
                If Not String.IsNullOrEmpty(formVm.Section4980HList(sh4980)) Then
                    If formVm.Section4980HList(sh4980) <> "2A" And formVm.Section4980HList(sh4980) <> "2B" And formVm.Section4980HList(sh4980) <> "2C" And formVm.Section4980HList(sh4980) <> "2D" And formVm.Section4980HList(sh4980) <> "2E" And formVm.Section4980HList(sh4980) <> "2F" And formVm.Section4980HList(sh4980) <> "2G" And formVm.Section4980HList(sh4980) <> "2H" Then
                        RetErrors.Add("Validation 4980 Safe Harbor" & sh4980 & "|CODE_16_ALL", "Safe Harbor does not match the allowed Codes.")
                    End If


                End If
                If Not String.IsNullOrEmpty(formVm.CoverageList(sh4980)) Then
                    ' While invalidCodeCount is 0, an unrecognised code is reported and it becomes 1. Later
                    ' months, whatever their code, then go to the Else checks instead.
                    If ((invalidCodeCount = 0 AndAlso formVm.CoverageList(sh4980) <> "1A") And formVm.CoverageList(sh4980) <> "1B" And formVm.CoverageList(sh4980) <> "1C" And formVm.CoverageList(sh4980) <> "1D" And formVm.CoverageList(sh4980) <> "1E" And formVm.CoverageList(sh4980) <> "1F" And formVm.CoverageList(sh4980) <> "1G" And formVm.CoverageList(sh4980) <> "1H" And formVm.CoverageList(sh4980) <> "1J" And formVm.CoverageList(sh4980) <> "1K") Then
                        ' The month index keeps the key unique per month, for example "Validation
                        ' Offer of2 Coverage|CODE_14_ALL" for March.
                        RetErrors.Add("Validation Offer of" & sh4980 & " Coverage|CODE_14_ALL", "Offer of Coverage does not match the allowed Codes.")
                        invalidCodeCount += 1
                    Else
                        ' 1G with 2C in the same month is reported for the first such month only.
                        If ((code1G2CCount = 0 AndAlso formVm.CoverageList(sh4980) = "1G") And formVm.Section4980HList(sh4980) = "2C") Then
                            ' This key has the same shape as the invalid-code and
                            ' missing-contribution keys. In one month only one of them can fire,
                            ' because they need an unrecognised code, code 1G, or a code outside
                            ' 1A/1F/1G/1H respectively.
                            RetErrors.Add("Validation Offer of" & sh4980 & " Coverage|CODE_14_ALL", "Code 2C cannot be used for Line 16 when Code 1G is used for Line 14.")
                            code1G2CCount += 1
                        End If
                        'Validation 4980H Line 16 with line 15, The minimal value entered for line 15 must be entered or 0.00
                        If ((code1ACount = 0 AndAlso formVm.CoverageList(sh4980) = "1A") And Not String.IsNullOrEmpty(formVm.ContributionList(sh4980))) Then
                            ' All four codes 1A, 1F, 1G and 1H write the same key with the same
                            ' text through the indexer, so at most one such entry appears. This
                            ' holds no matter how many months or codes trigger it.
                            RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                            code1ACount += 1
                        End If
                        If ((code1FCount = 0 AndAlso formVm.CoverageList(sh4980) = "1F") And Not String.IsNullOrEmpty(formVm.ContributionList(sh4980))) Then
                            RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                            code1FCount += 1
                        End If
                        If ((code1GCount = 0 AndAlso formVm.CoverageList(sh4980) = "1G") And Not String.IsNullOrEmpty(formVm.ContributionList(sh4980))) Then
                            RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                            code1GCount += 1
                        End If
                        If ((code1HCount = 0 AndAlso formVm.CoverageList(sh4980) = "1H") And Not String.IsNullOrEmpty(formVm.ContributionList(sh4980))) Then
                            RetErrors("Validation InvalidCode|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                            code1HCount += 1
                        End If
                        ' For example, January coded "1E" with no January contribution raises this
                        ' and sets the counter. Later months with the same problem add nothing.
                        If ((missingContributionCount = 0 AndAlso (formVm.CoverageList(sh4980) <> "1A" And formVm.CoverageList(sh4980) <> "1F" And formVm.CoverageList(sh4980) <> "1G" And formVm.CoverageList(sh4980) <> "1H")) And String.IsNullOrEmpty(formVm.ContributionList(sh4980))) Then
                            RetErrors.Add("Validation Offer of" & sh4980 & " Coverage|CODE_14_ALL", " Line 15 All 12 months or all individual months are required. If Employee Required Contribution is zero, enter '0.00'.")
                            missingContributionCount += 1
                        End If
                    End If

                End If

            Next





            If Not String.IsNullOrEmpty(formVm.Section4980HAllMonths) Then

                If formVm.Section4980HAllMonths <> "2A" And formVm.Section4980HAllMonths <> "2B" And formVm.Section4980HAllMonths <> "2C" And formVm.Section4980HAllMonths <> "2D" And formVm.Section4980HAllMonths <> "2E" And formVm.Section4980HAllMonths <> "2F" And formVm.Section4980HAllMonths <> "2G" And formVm.Section4980HAllMonths <> "2H" Then
                    RetErrors.Add("Validation 4980 Safe Harbor|CODE_16_ALL", "Safe Harbor does not match the allowed Codes.")
                End If

            End If

            If Not String.IsNullOrEmpty(formVm.CoverageAllMonths) Then

                If formVm.CoverageAllMonths <> "1A" And formVm.CoverageAllMonths <> "1B" And formVm.CoverageAllMonths <> "1C" And formVm.CoverageAllMonths <> "1D" And formVm.CoverageAllMonths <> "1E" And formVm.CoverageAllMonths <> "1F" And formVm.CoverageAllMonths <> "1G" And formVm.CoverageAllMonths <> "1H" And formVm.CoverageAllMonths <> "1J" And formVm.CoverageAllMonths <> "1K" Then
                    RetErrors.Add("Validation Offer of Coverage4|CODE_14_ALL", "Offer of Coverage does not match the allowed Codes.")
                Else
                    'Since line 14 has a specific value with additional checks
                    If formVm.CoverageAllMonths = "1G" And (formVm.Section4980HAllMonths = "2C") Then
                        RetErrors.Add("Validation Section4980hAllMonths|CODE_16_ALL", "Code 2C cannot be used for Line 16 when Code 1G is used for Line 14.")
                    End If
                    'Validation 4980H Line 16 with line 15, The minimal value entered for line 15 must be entered or 0.00

                    If formVm.CoverageAllMonths = "1A" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                        ' The key "Validation AllMonths" differs from the monthly "Validation
                        ' InvalidCode". Both messages can appear when all-months and monthly
                        ' entries break the same rule. CoverageAllMonths holds one value, so only
                        ' one of these four branches can run.
                        RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                    End If
                    If formVm.CoverageAllMonths = "1F" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                        RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                    End If
                    If formVm.CoverageAllMonths = "1G" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                        RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                    End If
                    If formVm.CoverageAllMonths = "1H" And Not String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                        RetErrors("Validation AllMonths|CODE_14_ALL") = "If Line 14 code 1A, 1F, 1G, or 1H is entered, Line 15 must be left blank."
                    End If
                    If (formVm.CoverageAllMonths <> "1A" And formVm.CoverageAllMonths <> "1F" And formVm.CoverageAllMonths <> "1G" And formVm.CoverageAllMonths <> "1H") And String.IsNullOrEmpty(formVm.ContributionAllMonths) Then
                        ' The description "Offer of Coverage All2" keeps this apart from the
                        ' monthly missing-contribution keys, which carry a month index.
                        RetErrors.Add("Validation Offer of Coverage All2|CODE_14_ALL", " Line 15 All 12 months or all individual months are required. If Employee Required Contribution is zero, enter '0.00'.")
                    End If

                End If
            End If

            If Not String.IsNullOrEmpty(formVm.Section4980HAllMonths) Then
                Dim blankMonth4980Contribution As Boolean = False
                For i1 As Integer = 0 To 11
                    If Not String.IsNullOrEmpty(formVm.Section4980HList(i1)) Then
                        blankMonth4980Contribution = True
                    End If
                Next
                If blankMonth4980Contribution Then
                    RetErrors.Add("Validation 4980 Safe Harbor all|CODE_16_ALL", "Please enter a value for Line 16 all 12 months or all individual months, not both")
                End If
            End If

            ' Returns the shared RetErrors dictionary; both public entry points ignore this value
            ' and return RetErrors themselves.
            Return RetErrors
        End Function


        ''' <summary>
        ''' Import path: checks the employee and the form body but not the employer. The form values
        ''' are rewritten the same way as in Valid.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1095Cvm) As Dictionary(Of String, String)
            ' ValidPayer is not called here, yet ValidForm still reads
            ' CurrRecipientVm.ParentFilerVm.TaxId for the payer SSN check. The parent filer must
            ' therefore still be attached to the record.
            ValidRecipient(formVm.CurrRecipientVm, "1095C")
            ValidForm(formVm)
            ' Returns the same dictionary the recipient and form checks filled.
            Return RetErrors
        End Function
    End Class
End Namespace
