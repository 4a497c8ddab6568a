Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model

Public Class _1095BValidator
    Inherits Validation.ValidatorBase

    ''' <summary>
    ''' Checks the payer of the recipient's parent filer first, then the recipient, then the form
    ''' itself, passing the "1095B" form code to the first two; errors from all three land in
    ''' RetErrors, which is returned as a whole.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1095BVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095B")
        ValidRecipient(formVm.CurrRecipientVm, "1095B")
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' True only when all six Part II employer fields are Nothing or empty; ValidForm uses it to
    ''' enforce that policy origin E leaves Part II blank.
    ''' </summary>
    Private Function checkBlankPartTwo(ByRef formVm As IrsForm1095BVM) As Boolean
        If String.IsNullOrEmpty(formVm.EmployerName) And String.IsNullOrEmpty(formVm.EmployerEin) And
           String.IsNullOrEmpty(formVm.EmployerStreet) And String.IsNullOrEmpty(formVm.EmployerCity) And
           String.IsNullOrEmpty(formVm.EmployerState) And String.IsNullOrEmpty(formVm.EmployerPostal) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The mirror of checkBlankPartTwo: true only when all six employer fields hold text, and false
    ''' if any one of them is Nothing or empty.
    ''' </summary>
    Private Function checkFillPartTwo(ByRef formVm As IrsForm1095BVM) As Boolean
        If Not String.IsNullOrEmpty(formVm.EmployerName) And Not String.IsNullOrEmpty(formVm.EmployerEin) And
           Not String.IsNullOrEmpty(formVm.EmployerStreet) And Not String.IsNullOrEmpty(formVm.EmployerCity) And
           Not String.IsNullOrEmpty(formVm.EmployerState) And Not String.IsNullOrEmpty(formVm.EmployerPostal) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reports whether any of the twelve individual month flags is set for covered-individual row
    ''' i, so CheckMonthList(i) must hold at least 12 entries. The all-12-months flag lives apart in
    ''' checkAllMonthList, so a row with only that flag returns False here.
    ''' </summary>
    Private Function checkMonth(ByRef i As Long, ByRef formVm As IrsForm1095BVM) As Boolean
        Dim blName As Boolean = False
        For mnthloop As Integer = 0 To 11
            If formVm.CheckMonthList(i)(mnthloop) Then
                blName = True
            End If
        Next
        Return blName
    End Function

    ''' <summary>
    ''' Has no declared return type, so it hands back RetErrors as Object; Valid and ValidImport
    ''' ignore that value and return RetErrors themselves.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1095BVM)
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then

            RetErrors.Add(" Validation Part3|LAST NAME", "Last Name of responsible individual is required.")
        End If
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) Then

            RetErrors.Add(" Validation Part3|FIRST NAME", "First Name of responsible individual is required.")
        End If
        ' Any positive count adds its own error under its own key, so both the existing-record and
        ' the duplicate-row errors can be reported together.
        If formVm.ExsitingCount > 0 Then
            RetErrors.Add("Validation fullname Valid|POLICY_ORIGIN", "This employee has an existing form type in record.")
        End If
        If formVm.RowinExcelCount > 0 Then
            RetErrors.Add("Validation fullname Invalid|POLICY_ORIGIN", "Duplicate entry for the same person.")
        End If

        ' Regex.IsMatch is not anchored, so a payer TIN containing the dashed 3-2-4 digit pattern
        ' anywhere, such as 123-45-6789, is rejected, while an undashed nine-digit value does not
        ' match.
        If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a 1095-B form.")
        End If

        ' The origin code decides what Part II may hold: A needs all six employer fields, B allows
        ' all or none, E needs all blank, and C, D and F skip the Part II check; any other value
        ' is reported as invalid.
        If String.IsNullOrEmpty(formVm.OriginCoverage) Then
            RetErrors.Add("Validation OriginCoverageALL|POLICY_ORIGIN", "Policy Origin is required.")
        Else
            If formVm.OriginCoverage = "A" Then 'if policy origin code = A, part2 is required
                If String.IsNullOrEmpty(formVm.EmployerName) Or String.IsNullOrEmpty(formVm.EmployerEin) Or
                    String.IsNullOrEmpty(formVm.EmployerStreet) Or String.IsNullOrEmpty(formVm.EmployerCity) Or
                    String.IsNullOrEmpty(formVm.EmployerState) Or String.IsNullOrEmpty(formVm.EmployerPostal) Then
                    RetErrors.Add("Validation OriginCoverage_A|POLICY_ORIGIN", "When selecting a Policy Origin of A, Part II is required.")
                End If
            ElseIf formVm.OriginCoverage = "B" Then 'if policy origin code = B, part2 must be complete when any of it is filled
                ' The first group is true when at least one field is filled and the second when at
                ' least one is empty, so only a partly filled Part II fails, for example an
                ' employer name and EIN with no address.
                If (Not String.IsNullOrEmpty(formVm.EmployerName) OrElse Not String.IsNullOrEmpty(formVm.EmployerEin) OrElse
                    Not String.IsNullOrEmpty(formVm.EmployerStreet) OrElse Not String.IsNullOrEmpty(formVm.EmployerCity) OrElse
                    Not String.IsNullOrEmpty(formVm.EmployerState) OrElse Not String.IsNullOrEmpty(formVm.EmployerPostal)) _
                     AndAlso (String.IsNullOrEmpty(formVm.EmployerName) OrElse String.IsNullOrEmpty(formVm.EmployerEin) OrElse
                    String.IsNullOrEmpty(formVm.EmployerStreet) OrElse String.IsNullOrEmpty(formVm.EmployerCity) OrElse
                    String.IsNullOrEmpty(formVm.EmployerState) OrElse String.IsNullOrEmpty(formVm.EmployerPostal)) Then
                    RetErrors.Add("Validation OriginCoverage|POLICY_ORIGIN", "When selecting a Policy Origin of B, Part II must be completed in totality.")
                End If
            ElseIf formVm.OriginCoverage = "E" Then 'if policy origin code = E, part2 is required to be blank
                If checkBlankPartTwo(formVm) = False Then
                    RetErrors.Add("Validation OriginCoverage4|POLICY_ORIGIN", "You have selected code E on line 8. Part II Employer Sponsored Coverage must be blank.")
                End If
            ElseIf Not (formVm.OriginCoverage = "F" Or formVm.OriginCoverage = "C" Or formVm.OriginCoverage = "D") Then
                RetErrors.Add("Validation OriginCoverage5|POLICY_ORIGIN", "Policy Origin is invalid.")
            End If

        End If

        ' The EIN is checked only when given, with False in the flag position that receives
        ' IsTaxIdSsn for the recipient further down.
        If Not String.IsNullOrEmpty(formVm.EmployerEin) Then
            If Not ValidationTaxId.isValidTaxId(formVm.EmployerEin, False) Then
                RetErrors.Add("Validation SSN|EMPLOYER_EIN", "Box 11 EIN is invalid.")
            End If
        End If


        Dim line23FieldsBlank As Boolean = (String.IsNullOrEmpty(formVm.FNameList(0)) And String.IsNullOrEmpty(formVm.MNameList(0)) And String.IsNullOrEmpty(formVm.LNameList(0)) And
                String.IsNullOrEmpty(formVm.SuffixList(0)) And String.IsNullOrEmpty(formVm.SSNList(0)) And String.IsNullOrEmpty(formVm.DOBList(0))) And formVm.checkAllMonthList(0) = False
        If line23FieldsBlank = True And checkMonth(0, formVm) = False Then
            RetErrors.Add("Validation Part3|EMPLOYER_STATE", "At least one covered individual is required in Line 23.")
        End If

        ' CheckZipCode and CheckPostalCode each return a message string; only a result starting
        ' with "Zip" or "Post" counts as an error, and because the keys differ both errors can be
        ' added with the same text.
        Dim zipCheck As String = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
        If zipCheck.Length > 0 AndAlso zipCheck.Substring(0, 3) = "Zip" Then
            RetErrors.Add("Validation Zip invalid|EMPLOYER_POSTAL", "Line 15 ZIP or foreign postal code is invalid.")
        End If
        Dim postalCheck As String = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
        If postalCheck.Length > 0 AndAlso postalCheck.Substring(0, 4) = "Post" Then
            RetErrors.Add("Validation PostalCode invalid|EMPLOYER_POSTAL", "Line 15 ZIP or foreign postal code is invalid.")
        End If

        ' A six-character postal code loses its hyphens and is then stored in EmployerPostal as
        ' Country, a "|" and the code, or as "" if nothing is left; for example "12345-" becomes
        ' "12345". This runs after the Part II checks above, so it does not change their outcome
        ' in this call.
        If formVm.Postal.Length = 6 Then
            formVm.Postal = formVm.Postal.Replace("-", String.Empty)
            formVm.EmployerPostal = IIf(String.IsNullOrEmpty(formVm.Postal.Trim()), "", formVm.Country & "|" & formVm.Postal.Trim())
        End If

        ' The DOB range used for every covered row and for the recipient runs from 1900-01-01
        ' through 2017-12-31 inclusive; allSectElank stays True until some row holds data.
        Dim earliestDob As DateTime = DateTime.Parse("1900-1-1")
        Dim latestDob As DateTime = DateTime.Parse("2017-12-31")
        Dim allSectElank As Boolean = True
        ' The recipient's address state code is compared exactly against these five values.
        If formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "AS" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "GU" Or
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "MP" Or formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "PR" Or
            formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "VI" Then
            RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")
        End If
        For uLoop As Integer = 0 To formVm.FNameList.Count - 1

            ' Clearing the placeholder writes back into DOBList, so a row holding only the
            ' placeholder counts as empty here and stays cleared for later readers of the view
            ' model.
            If formVm.DOBList(uLoop) = "MM/DD/YYYY" Then
                formVm.DOBList(uLoop) = ""
            End If
            ' A row counts as used when any text field holds text or the all-months flag is set;
            ' checkMonth adds the single-month flags in the next test.
            Dim fieldsFilled As Boolean = (Not String.IsNullOrEmpty(formVm.FNameList(uLoop)) Or Not String.IsNullOrEmpty(formVm.MNameList(uLoop)) Or Not String.IsNullOrEmpty(formVm.LNameList(uLoop)) Or Not String.IsNullOrEmpty(formVm.SuffixList(uLoop)) Or Not String.IsNullOrEmpty(formVm.SSNList(uLoop)) Or Not String.IsNullOrEmpty(formVm.DOBList(uLoop)) Or formVm.checkAllMonthList(uLoop))

            If fieldsFilled = True Or checkMonth(uLoop, formVm) = True Then

                ' Trim is called on each entry, so these checks expect the lists to hold strings
                ' rather than Nothing; lengths are counted after trimming, so "A " passes the
                ' one-character middle-name limit.
                If formVm.MNameList(uLoop).Trim().Length > 1 Then
                    RetErrors.Add("Validation" & uLoop + 23 & " Part4Mname|PART4_" & uLoop + 23 & "A_b", "Line " & uLoop + 23 & ": Middle Name can not be more than 1 characters.")
                End If
                If formVm.SuffixList(uLoop).Trim().Length > 3 Then
                    RetErrors.Add("Validation" & uLoop + 23 & " Part4Sname|PART4_" & uLoop + 23 & "A_d", "Line " & uLoop + 23 & ": Suffix can not be more than 3 characters.")
                End If
                If formVm.LNameList(uLoop).Trim().Length > 40 Then
                    RetErrors.Add("Validation" & uLoop + 23 & " Part4LnameL|PART4_" & uLoop + 23 & "A_c", "Line " & uLoop + 23 & ": Last Name can not be more than 40 characters.")
                End If
                If formVm.FNameList(uLoop).Trim().Length > 40 Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4FnameL|PART4_" & uLoop + 23 & "A_a", "Line " & uLoop + 23 & ": First Name can not be more than 40 characters.")
                End If

                If String.IsNullOrEmpty(formVm.LNameList(uLoop)) Then
                    RetErrors.Add("Validation" & uLoop + 23 & " Part4Lname|PART4_" & uLoop + 23 & "A_c", "Line " & uLoop + 23 & ": Last Name is required.")
                End If
                If String.IsNullOrEmpty(formVm.FNameList(uLoop)) Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4Fname|PART4_" & uLoop + 23 & "A_a", "Line " & uLoop + 23 & ": First Name is required.")
                End If
                ' Together with the next check this requires exactly one of SSN or DOB on a used
                ' row.
                If String.IsNullOrEmpty(formVm.SSNList(uLoop)) And String.IsNullOrEmpty(formVm.DOBList(uLoop)) Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4SSN|PART4_" & uLoop + 23 & "B", "Line " & uLoop + 23 & ": SSN or DOB is required.")
                End If
                If Not String.IsNullOrEmpty(formVm.SSNList(uLoop)) And Not String.IsNullOrEmpty(formVm.DOBList(uLoop)) Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": Either SSN or DOB is required, not both.")
                End If
                ' The all-12 flag and the individual months are mutually exclusive, and the
                ' following check requires one of them to be set.
                If formVm.checkAllMonthList(uLoop) = True And checkMonth(uLoop, formVm) = True Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4Allmonth|PART4_" & uLoop + 23 & "D", "Line " & uLoop + 23 & ": Please check either all 12 months or one or more individual months.")
                End If

                If formVm.checkAllMonthList(uLoop) = False And checkMonth(uLoop, formVm) = False Then
                    RetErrors.Add("Validation " & uLoop + 23 & "Part4Month|PART4_" & uLoop + 23 & "D", "Line " & uLoop + 23 & ": you must check either all 12 months or one or more individual months, not both.")
                End If
                allSectElank = False
            End If

            ' Runs for every row with a non-empty DOB, whether or not the block above ran. Only
            ' values of 8 to 10 characters reach TryParse, which uses the current culture;
            ' "1/1/2000" (8) and "12/31/2000" (10) qualify. Any exception falls to the Catch and
            ' is reported as a format error under the same key.
            Dim dt As DateTime
            Try
                If Not String.IsNullOrEmpty(formVm.DOBList(uLoop)) Then
                    If formVm.DOBList(uLoop).Length = 10 Or formVm.DOBList(uLoop).Length = 8 Or formVm.DOBList(uLoop).Length = 9 Then
                        If DateTime.TryParse(formVm.DOBList(uLoop), dt) Then
                            If dt < earliestDob Then
                                RetErrors.Add("Validation " & uLoop + 23 & "DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": DOB must be after 01/01/1900.")
                            End If
                            If dt > latestDob Then
                                RetErrors.Add("Validation " & uLoop + 23 & "DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": DOB must be before 01/01/2018.")
                            End If
                        Else
                            RetErrors.Add("Validation " & uLoop + 23 & "DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": Invalid date format for DOB.")
                        End If
                    Else
                        RetErrors.Add("Validation " & uLoop + 23 & "DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": Invalid date format for DOB.")
                    End If
                End If
            Catch ex As Exception
                RetErrors.Add("Validation " & uLoop + 23 & "DOB|PART4_" & uLoop + 23 & "C", "Line " & uLoop + 23 & ": Invalid date format for DOB.")
            End Try

            ' A row SSN is validated with the SSN flag set to True.
            If Not String.IsNullOrEmpty(formVm.SSNList(uLoop)) Then
                If Not ValidationTaxId.isValidTaxId(formVm.SSNList(uLoop), True) Then
                    RetErrors.Add("Validation " & uLoop + 23 & "SSN|PART4_" & uLoop + 23 & "B", "Line " & uLoop + 23 & ": SSN is invalid.")
                End If
            End If

        Next
        ' Both branches share one key and message. A placeholder DOB is cleared first so that it
        ' counts as blank.
        If formVm.RecipientDob = "MM/DD/YYYY" Then
            formVm.RecipientDob = ""
        End If
        ' The recipient needs exactly one of TaxId or RecipientDob; the format checks in the Else
        ' branch run only when that holds.
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) AndAlso String.IsNullOrEmpty(formVm.RecipientDob) Then
            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "SSN or DOB is required, not both.")
        ElseIf Not String.IsNullOrEmpty(formVm.RecipientDob) AndAlso Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "SSN or DOB is required, not both.")
        Else
            If Not String.IsNullOrEmpty(formVm.RecipientDob) Then
                If formVm.RecipientDob = "MM/DD/YYYY" Then
                    formVm.RecipientDob = ""
                ElseIf formVm.RecipientDob.Trim.Length = 10 Or formVm.RecipientDob.Trim().Length = 8 Or formVm.RecipientDob.Trim().Length = 9 Or formVm.RecipientDob.Trim().Length = 0 Then
                    Dim vmDate As DateTime
                    If Not DateTime.TryParse(formVm.RecipientDob, vmDate) Then
                        RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: Invalid date format for DOB.")
                    ElseIf vmDate < earliestDob Then
                        RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: DOB must be after 01/01/1900.")
                    ElseIf vmDate > latestDob Then
                        RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: DOB must be before 01/01/2018.")
                    End If
                Else
                    RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: Invalid date format for DOB.")
                End If
            End If
            If Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
                ' Validity is judged with the recipient's own IsTaxIdSsn flag, which also decides
                ' whether the message names an SSN or a TIN.
                If Not ValidationTaxId.isValidTaxId(formVm.CurrRecipientVm.TaxId, formVm.CurrRecipientVm.IsTaxIdSsn) Then
                    If formVm.CurrRecipientVm.IsTaxIdSsn Then
                        RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "Employee's SSN is invalid.")
                    Else
                        RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "Employee's TIN is invalid.")
                    End If

                Else
                    ' A TaxId that passes validation but is written in the dashed 3-2-4 form and
                    ' begins with 9 is still rejected for this form type.
                    If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
                        If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                            RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_SSN,SSN", "Employee's SSN is invalid for this form type.")
                        End If
                    End If
                End If
            End If
        End If


        ' Still True when no row in the loop had any data, which includes an empty FNameList.
        If allSectElank Then
            RetErrors.Add("Validation Part3|EMPLOYER_POSTAL", "At least one line is required for Lines 23-34")
        End If

        Return RetErrors
    End Function

    ''' <summary>
    ''' Same as Valid without the payer check: only the recipient and form checks run before
    ''' RetErrors is returned.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1095BVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "1095B")
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
