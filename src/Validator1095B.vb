' Validates one 1095-B form view model and collects error messages in the inherited RetErrors
' collection, keyed by strings of the form "label|fields". Valid runs the payer, recipient and
' form checks, and ValidImport runs only the recipient and form checks; both return that same
' collection. ValidForm checks the responsible individual's name and the SSN/TIN-or-DOB rule, the
' payer EIN, and the employer name. It matches the Box 8 origin code against the six Part II
' employer fields through the CheckPartTwoCode helpers, checks the employer state and postal code,
' and then checks every Part IV covered-individual row. Some values are rewritten in place along
' the way: default DOBs become empty strings, a blank country becomes "US", and six-character
' postal codes are reformatted.
Imports LanraNix.TaxSoftware.Enums
Imports System.Text.RegularExpressions

''' <summary>
''' RetErrors, ValidPayer, ValidRecipient, ValidStateCode, LastDayOfTaxYear and DefaultDate are used
''' here but not declared in this class, so they come from ValidatorBase or the imports.
''' </summary>
Public Class Validator1095B
    Inherits ValidatorBase
    Sub New()
    End Sub

    ''' <summary>
    ''' The three checks run in this order and all add to the same RetErrors, so the returned
    ''' collection holds payer, recipient and form messages together.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1095BVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095B")
        ValidRecipient(formVm.CurrRecipientVm, "1095B")
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Used for origin code A: the result is True only when all six Part II employer fields are
    ''' non-empty, so any single blank field fails it.
    ''' </summary>
    Private Function CheckPartTwoCodeA(ByRef formVm As IrsForm1095BVm) As Boolean
        'Must be filled
        If (Not String.IsNullOrEmpty(formVm.EmployerName) AndAlso
            Not String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
            Not String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerState) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerPostal)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Used for origin code B: the result is True when the six fields are all empty or all filled.
    ''' A partial fill is False; for example, a name and EIN with a blank city.
    ''' </summary>
    Private Function CheckPartTwoCodeB(ByRef formVm As IrsForm1095BVm) As Boolean
        'If being filled must be correctly filled
        If ((String.IsNullOrEmpty(formVm.EmployerName) AndAlso
            String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
            String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
             String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
             String.IsNullOrEmpty(formVm.EmployerState) AndAlso
             String.IsNullOrEmpty(formVm.EmployerPostal)) OrElse
            (Not String.IsNullOrEmpty(formVm.EmployerName) AndAlso
            Not String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
            Not String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerState) AndAlso
             Not String.IsNullOrEmpty(formVm.EmployerPostal))) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Used for origin code E: the result is True only when every one of the six employer fields is
    ''' empty.
    ''' </summary>
    Private Function CheckPartTwoCodeE(ByRef formVm As IrsForm1095BVm) As Boolean
        'Must be blank
        If ((String.IsNullOrEmpty(formVm.EmployerName) AndAlso
            String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
            String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
             String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
             String.IsNullOrEmpty(formVm.EmployerState) AndAlso
             String.IsNullOrEmpty(formVm.EmployerPostal))) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gives the same result as CheckPartTwoCodeA, but the non-short-circuit And reads all six
    ''' properties. ValidForm uses it to decide whether the state and postal checks run.
    ''' </summary>
    Private Function CheckFillPartTwo(ByRef formVm As IrsForm1095BVm) As Boolean
        If (Not String.IsNullOrEmpty(formVm.EmployerName) And
            Not String.IsNullOrEmpty(formVm.EmployerEin) And
            Not String.IsNullOrEmpty(formVm.EmployerStreet) And
             Not String.IsNullOrEmpty(formVm.EmployerCity) And
             Not String.IsNullOrEmpty(formVm.EmployerState) And
             Not String.IsNullOrEmpty(formVm.EmployerPostal)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans the twelve month flags of row i in CheckMonthList (indexes 0 to 11) and returns True
    ''' if any is set. The loop reads all twelve even after a hit, and i is not changed.
    ''' </summary>
    Private Function CheckMonth(ByRef i As Long, ByRef formVm As IrsForm1095BVm) As Boolean
        Dim anyMonthTicked As Boolean = False
        For a As Integer = 0 To 11
            If formVm.CheckMonthList(i)(a) Then
                anyMonthTicked = True
            End If
        Next

        Return anyMonthTicked
    End Function

    ''' <summary>
    ''' Returns the shared RetErrors collection after adding every message found for this form.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1095BVm)
        Dim parseDate As Date
        Dim parseValue As String
        ' Upper bound for every DOB check below; a parsed DOB later than this date is out of
        ' range.
        Dim lastDate As Date = Date.Parse(LastDayOfTaxYear)
        Dim ZipCheck As String
        ' Set to False once any row after row 0 has content. It is only read in the final row-0
        ' check.
        Dim laterLinesBlank As Boolean = True
        Dim Regex_checkname As Regex
        Dim line23Blank As Boolean = True

        ' ExsitingCount and RowinExcelCount are counts supplied on the model; any positive value
        ' adds its message under its own key.
        If (formVm.ExsitingCount > 0) Then
            RetErrors.Add("Validation fullname Valid|POLICY_ORIGIN", "This individual has an existing form type in record.")
        End If
        If (formVm.RowinExcelCount > 0) Then
            RetErrors.Add("Validation fullname Invalid|POLICY_ORIGIN", "Duplicate entry for the same individual.")
        End If

        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) Then
            ' Assigning through the key sets or replaces the message for that key instead of
            ' adding a second entry.
            RetErrors("Validation Blank EmployeeFirstName|rname1,FirstName,FIRST NAME") = "First Name of responsible individual is required."
        End If

        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
            RetErrors("Validation Blank EmployeeLastName|LastName,LAST NAME") = "Last Name of responsible individual is required."
        End If

        ' A DOB equal to DefaultDate counts as no DOB, so the default does not satisfy the
        ' SSN-or-DOB rule below.
        If formVm.RecipientDob = DefaultDate Then
            formVm.RecipientDob = ""
        End If
        ' A TaxId of "000-00-0000" is treated the same as a blank one. The error is raised only
        ' when there is no usable TIN and no DOB.
        If (String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) OrElse
            formVm.CurrRecipientVm.TaxId = "000-00-0000") AndAlso
            String.IsNullOrEmpty(formVm.RecipientDob) Then
            RetErrors("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN") = "Either SSN or other TIN (Box 2) or DOB (Box 3) is required if both are blank."
        ElseIf Not String.IsNullOrEmpty(formVm.RecipientDob) AndAlso
                    Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) AndAlso
                    formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then
            ' Both a real (non-zero) TIN and a DOB are present, which breaks the either-or rule
            ' for Box 2 and Box 3.
            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "Either SSN or other TIN (Box 2) or DOB (Box 3) is required, not both.")

        Else
            ' This branch is reached when there is only a non-zero TIN, or only a DOB with a blank
            ' or all-zero TIN, so each present value is checked on its own.
            If Not String.IsNullOrEmpty(formVm.RecipientDob) Then
                If formVm.RecipientDob = DefaultDate Then
                    formVm.RecipientDob = ""
                ElseIf (formVm.RecipientDob.Trim.Length = 10 Or formVm.RecipientDob.Trim.Length = 8 Or formVm.RecipientDob.Trim.Length = 9 Or formVm.RecipientDob.Trim.Length = 0) Then
                    If Not Date.TryParse(formVm.RecipientDob, parseDate) Then
                        RetErrors.Add("Validation employee DOB|DOB", "Box 3: Invalid date format for DOB.")
                    ElseIf (parseDate.Year + 120 < BaseVm.SoftwareTaxYear OrElse parseDate > lastDate) Then
                        Dim startYear As Integer = BaseVm.SoftwareTaxYear - 120
                        RetErrors.Add("Validation employee DOB|DOB", "Box 3: Please enter a valid DOB between the years " & startYear.ToString & " and " & BaseVm.SoftwareTaxYear.ToString & ".")
                    End If
                Else
                    RetErrors.Add("Validation employee DOB|DOB", "Box 3: Invalid date format for DOB.")
                End If
            End If
            If Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
                ' The IsTaxIdSsn flag tells the validator which kind of number to expect, and the
                ' message wording follows the same flag.
                If Not ValidationTaxId.IsValidTaxId(formVm.CurrRecipientVm.TaxId, formVm.CurrRecipientVm.IsTaxIdSsn, False) Then
                    If formVm.CurrRecipientVm.IsTaxIdSsn Then
                        RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "SSN (Box 2) is invalid.")
                    Else
                        RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "TIN (Box 2) is invalid.")
                    End If
                Else
                    ' A TIN that passed the general check must also match the ddd-dd-dddd pattern
                    ' and pass IsValidSocSecNum; otherwise it is rejected for this form. The
                    ' pattern is not anchored, so a match anywhere in the value counts.
                    If ((Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso
                        Not ValidationTaxId.IsValidSocSecNum(formVm.CurrRecipientVm.TaxId, True)) OrElse
                        Not Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
                        RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_TIN,SSN", "TIN (Box 2) is invalid for this form type.")
                    End If
                End If
            End If
        End If
        ' A payer TIN in the ddd-dd-dddd SSN layout is rejected, because the payer must have an
        ' EIN on this form.
        If (Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer EIN entered, an SSN cannot be used as the Payer EIN when filing a 1095-B form.")
        End If

        ' Employer names may contain letters, digits, parentheses, ampersand, apostrophe, space
        ' and hyphen. The "--" test below also rejects a double hyphen.
        parseValue = "^[a-zA-Z0-9)(&' -]*$"
        Regex_checkname = New Regex(parseValue)
        'Employer Name
        If Not (Regex_checkname.IsMatch(formVm.EmployerName)) Or formVm.EmployerName.Trim.Contains("--") Then
            RetErrors.Add("Validation EmployerName Valid|EMPLOYERNAME", "Invalid Employer Name. Employer's Name may only contain A-Z, 0-9, hyphen, parentheses, ampersand, apostrophe and single space.")
        End If


        ' Box 8 must hold one of A to G. Codes A, B and E add Part II checks, while C, D, F and G
        ' need no Part II check here.
        If (String.IsNullOrEmpty(formVm.OriginCoverage)) Then
            RetErrors.Add("Validation OriginCoverageALL|POLICY_ORIGIN", "One of the following codes is required in Box 8: A, B, C, D, E, F, or G.")
        Else


            If formVm.OriginCoverage = "A" Then
                If Not CheckPartTwoCodeA(formVm) Then
                    RetErrors.Add("Validation OriginCoverage_A|POLICY_ORIGIN", "Part II Employer Sponsored Coverage is required when code A is selected in Box 8.")
                End If
            ElseIf formVm.OriginCoverage = "B" Then
                If Not CheckPartTwoCodeB(formVm) Then
                    RetErrors.Add("Validation OriginCoverage_B|POLICY_ORIGIN", "You have selected code B in Box 8. Unless you are reporting self-insured group health plans, all fields in Part II Information About Certain Employer Sponsored Coverage are required.")
                End If
            ElseIf formVm.OriginCoverage = "E" Then
                If Not CheckPartTwoCodeE(formVm) Then
                    RetErrors.Add("Validation OriginCoverage4|POLICY_ORIGIN", "Part II Employer Sponsored Coverage must be blank when code E is selected in Box 8.")
                End If
            ElseIf Not (formVm.OriginCoverage = "G" Or formVm.OriginCoverage = "F" Or formVm.OriginCoverage = "C" Or formVm.OriginCoverage = "D") Then
                RetErrors.Add("Validation OriginCoverage5|POLICY_ORIGIN", "One of the following codes is required in Box 8: A, B, C, D, E, F, or G.")
            End If
        End If

        ' The EIN is checked only when present; False as the second argument asks for a non-SSN
        ' number.
        If Not String.IsNullOrEmpty(formVm.EmployerEin) Then
            If Not ValidationTaxId.IsValidTaxId(formVm.EmployerEin, False, False) Then
                RetErrors("Validation SSN|EMPLOYER_EIN") = "You have entered an invalid EIN in Box 11. Please enter a valid EIN."
            End If
        End If


        Dim name As String
        ' The state and postal checks run only when all six Part II fields are filled.
        If CheckFillPartTwo(formVm) = True Then
            ' CheckStateName returns text, and text containing "St" is treated as a state error.
            ' Otherwise a two-letter code may still be checked against the state table below.
            name = ExcelUtil.CheckStateName(formVm.Country, formVm.EmployerState)
            If name.Length > 0 AndAlso name.Contains("St") Then
                RetErrors.Add("Validation State invalid|EMPLOYER_STATE", "Box 14 State is invalid.")
            ElseIf formVm.EmployerState.Length = 2 Then
                ' A blank country is written back as "US" before the lookup, so the model leaves
                ' validation with its country filled in.
                If formVm.Country = "US" Or formVm.Country = "" Then
                    formVm.Country = "US"
                    Dim dt = ValidStateCode(formVm.Country, formVm.EmployerState)
                    ' ValidStateCode returns a table of matching codes, and no rows means the
                    ' two-letter code is unknown for the country.
                    If dt.Rows.Count = 0 Then
                        RetErrors("Validation State invalid|EMPLOYER_STATE") = "Box 14 State is invalid."
                    End If

                End If
            End If

            ' Both postal checks read formVm.Postal with the country. A returned message
            ' containing "Zip" here, or "Post" in the next check, marks the postal code as
            ' invalid.
            name = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
            If name.Length > 0 Then
                If name.Contains("Zip") Then
                    RetErrors("Validation Zip invalid|EMPLOYER_POSTAL") = "Box 15 ZIP code is invalid."
                End If
            End If

            ZipCheck = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
            If ZipCheck.Length > 0 Then
                If ZipCheck.Contains("Post") Then
                    RetErrors.Add("Validation PostalCode invalid|EMPLOYER_POSTAL", "Box 15 ZIP code is invalid.")
                End If
            End If
            ' A six-character postal value has its hyphens removed and is stored in EmployerPostal
            ' as "Country|postal", for example "US|12345", or as an empty string if nothing is
            ' left after trimming.
            If formVm.Postal.Length = 6 Then
                formVm.Postal = formVm.Postal.Replace("-", System.String.Empty)
                formVm.EmployerPostal = IIf(String.IsNullOrEmpty(formVm.Postal.Trim), "", formVm.Country & "|" & formVm.Postal.Trim)
            End If

        End If

        ' Throw UI Error if 1095-B form State has an invalid code (AS, GU, MP, PR, VI)
        If formVm.CurrRecipientVm.StateOrProvince = "AS" Or formVm.CurrRecipientVm.StateOrProvince = "GU" Or formVm.CurrRecipientVm.StateOrProvince = "MP" Or formVm.CurrRecipientVm.StateOrProvince = "PR" Or formVm.CurrRecipientVm.StateOrProvince = "VI" Then
            RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")
        End If

        Dim line23FieldsFilled As Boolean
        ' It is True when row 0 has any name, SSN, DOB or the all-months box. The month boxes
        ' are tested separately.
        line23FieldsFilled = IIf(String.IsNullOrEmpty(formVm.FNameList(0)) And String.IsNullOrEmpty(formVm.MNameList(0)) And String.IsNullOrEmpty(formVm.LNameList(0)) And String.IsNullOrEmpty(formVm.SsnList(0)) And String.IsNullOrEmpty(formVm.DobList(0)) And formVm.CheckAllMonthList(0) = False, False, True)

        Dim i As Long = 0
        ' Row 0 must have either a field or a month box set. The same key is also assigned at the
        ' end of ValidForm, which replaces this message rather than duplicating it.
        If line23FieldsFilled = False And CheckMonth(i, formVm) = False Then
            RetErrors("Validation Part3|PART4_23A_a") = "At least one row in Part IV (Line 23) is required."
        End If

        ' Part IV names allow only letters, space and hyphen, with no digits or apostrophes,
        ' unlike the employer-name pattern.
        Regex_checkname = New Regex("^[a-zA-Z -]*$")
        'Part 4
        For a As Integer = 0 To formVm.FNameList.Count - 1
            'Date validation
            If formVm.DobList(a) = DefaultDate Then
                formVm.DobList(a) = ""
            End If
            If a = 0 Then
                Dim fieldsFilled As Boolean
                fieldsFilled = IIf(Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) Or formVm.CheckAllMonthList(0), True, False)
                i = 0
                ' A row is validated only if some field or some month box is set, so wholly empty
                ' rows are skipped.
                If fieldsFilled = True Or CheckMonth(i, formVm) = True Then
                    'Middle Name
                    If formVm.MNameList(0).Trim.Length > 1 Then
                        RetErrors.Add("Validation" & 23 & " Part4Mname|PART4_" & 23 & "A_b", "Line 23: Middle Name can not be more than 1 characters.")
                    End If

                    'Last Name
                    If (formVm.LNameList(0).Trim.Length > 20) Then
                        RetErrors.Add("Validation " & 23 & " Part4LnameL|PART4_" & 23 & "A_c", "Line 23: Last Name can not be more than 20 characters.")
                    ElseIf (Not Regex_checkname.IsMatch(formVm.LNameList(0)) OrElse formVm.LNameList(0).Contains("--")) Then
                        RetErrors.Add("Validation " & 23 & "Part4LnameL|PART4_" & 23 & "A_c", "Line 23: Last Name may only contain A-Z, hyphens, and space.")
                    End If

                    'FirstName
                    If (formVm.FNameList(0).Trim.Length > 20) Then
                        RetErrors.Add("Validation " & 23 & "Part4FnameL|PART4_" & 23 & "A_a", "Line 23: First Name can not be more than 20 characters.")
                    ElseIf (Not Regex_checkname.IsMatch(formVm.FNameList(0)) OrElse formVm.FNameList(0).Contains("--")) Then
                        RetErrors.Add("Validation " & 23 & "Part4FnameL|PART4_" & 23 & "A_a", "Line 23: First Name may only contain A-Z, hyphens, and space.")
                    End If

                    'Last Name
                    If String.IsNullOrEmpty(formVm.LNameList(0)) Then
                        RetErrors.Add("Validation" & 23 & " Part4Lname|PART4_" & 23 & "A_c", "Line 23: Last Name is required.")
                    End If

                    'FirstName

                    If String.IsNullOrEmpty(formVm.FNameList(0)) Then
                        RetErrors.Add("Validation " & 23 & "Part4Fname|PART4_" & 23 & "A_a", "Line 23: First Name is required.")
                    End If
                    'SSN
                    If String.IsNullOrEmpty(formVm.SsnList(0)) And String.IsNullOrEmpty(formVm.DobList(0)) Then
                        RetErrors.Add("Validation " & 23 & "Part4SSN|PART4_" & 23 & "B", "Line 23: Either SSN/other TIN or DOB is required.")
                    End If

                    ' VB evaluates And and AndAlso left to right at the same precedence. The row
                    ' fails when it has a DOB and an SSN other than "000-00-0000"; an all-zero SSN
                    ' with a DOB is accepted.
                    If Not String.IsNullOrEmpty(formVm.SsnList(0)) AndAlso formVm.SsnList(0) <> "000-00-0000" And Not String.IsNullOrEmpty(formVm.DobList(0)) Then
                        RetErrors.Add("Validation " & 23 & "Part4DOB|PART4_" & 23 & "C", "Line 23: Either SSN/other TIN or DOB is required, not both.")
                    End If
                    'All Month
                    If formVm.CheckAllMonthList(0) = True And CheckMonth(i, formVm) = True Then
                        RetErrors.Add("Validation " & 23 & "Part4Allmonth|PART4_" & 23 & "D", "Line 23: Only complete one column, either (d) Covered all 12 months or (e) Months of Coverage for each covered individual listed in column (a) Name of Covered Individual.")
                    End If
                    If formVm.CheckAllMonthList(0) = False And CheckMonth(i, formVm) = False Then
                        RetErrors.Add("Validation " & 23 & "Part4Month|PART4_" & 23 & "D", "Line 23: You must select either box (d) (Covered all 12 months) or box (e) (Months of Coverage) for each covered individual listed in box (a) to indicate the duration of coverage.")
                    End If
                    line23Blank = False
                End If
            ElseIf a > 0 Then
                Dim fieldsFilled As Boolean = IIf(Not String.IsNullOrEmpty(formVm.FNameList(a)) Or Not String.IsNullOrEmpty(formVm.MNameList(a)) Or Not String.IsNullOrEmpty(formVm.LNameList(a)) Or Not String.IsNullOrEmpty(formVm.SsnList(a)) Or Not String.IsNullOrEmpty(formVm.DobList(a)) Or formVm.CheckAllMonthList(a), True, False)
                ' i carries the row index into CheckMonth, so each row's own month flags are read.
                i = a
                If fieldsFilled = True Or CheckMonth(i, formVm) = True Then
                    'Middle Name
                    If formVm.MNameList(a).Trim.Length > 1 Then
                        RetErrors.Add("Validation" & (a + 23) & " Part4Mname|PART4_" & (a + 23) & "A_b", "Line " & (a + 23) & ": Middle Name can not be more than 1 characters.")
                    End If

                    'Last Name
                    If (formVm.LNameList(a).Trim.Length > 20) Then
                        RetErrors.Add("Validation" & (a + 23) & " Part4LnameL|PART4_" & (a + 23) & "A_c", "Line " & (a + 23) & ": Last Name can not be more than 20 characters.")
                    ElseIf (Not Regex_checkname.IsMatch(formVm.LNameList(a)) OrElse formVm.LNameList(a).Contains("--")) Then
                        RetErrors.Add("Validation  " & (a + 23) & "Part4LnameL|PART4_" & (a + 23) & "A_c", "Line " & (a + 23) & ": Last Name may only contain A-Z, hyphens, and space.")
                    End If

                    'FirstName
                    If (formVm.FNameList(a).Trim.Length > 20) Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4FnameL|PART4_" & (a + 23) & "A_a", "Line " & (a + 23) & ": First Name can not be more than 20 characters.")
                    ElseIf (Not Regex_checkname.IsMatch(formVm.FNameList(a)) OrElse formVm.FNameList(a).Contains("--")) Then
                        RetErrors.Add("Validation  " & (a + 23) & "Part4FnameL|PART4_" & (a + 23) & "A_a", "Line " & (a + 23) & ": First Name may only contain A-Z, hyphens, and space.")
                    End If

                    'Last Name
                    If String.IsNullOrEmpty(formVm.LNameList(a)) Then
                        RetErrors.Add("Validation" & (a + 23) & " Part4Lname|PART4_" & (a + 23) & "A_c", "Line " & (a + 23) & ": Last Name is required.")
                    End If

                    'FirstName
                    If String.IsNullOrEmpty(formVm.FNameList(a)) Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4Fname|PART4_" & (a + 23) & "A_a", "Line " & (a + 23) & ": First Name is required.")
                    End If

                    'SSN
                    If String.IsNullOrEmpty(formVm.SsnList(a)) And String.IsNullOrEmpty(formVm.DobList(a)) Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4SSN|PART4_" & (a + 23) & "B", "Line " & (a + 23) & ": Either SSN/other TIN or DOB is required.")
                    End If
                    If Not String.IsNullOrEmpty(formVm.SsnList(a)) AndAlso formVm.SsnList(a) <> "000-00-0000" And Not String.IsNullOrEmpty(formVm.DobList(a)) Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4DOB|PART4_" & (a + 23) & "C", "Line " & (a + 23) & ": Either SSN/other TIN or DOB is required, not both.")
                    End If
                    'All Month
                    If formVm.CheckAllMonthList(a) = True And CheckMonth(i, formVm) = True Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4Allmonth|PART4_" & (a + 23) & "D", "Line " & (a + 23) & ": Only complete one column, either (d) Covered all 12 months or (e) Months of Coverage for each covered individual listed in column (a) Name of Covered Individual.")
                    End If
                    'If any is empty Then invalid message should be CLEAR and not RED whenever 1095-B/1095-C has any validations failed.
                    If formVm.CheckAllMonthList(a) = False And CheckMonth(i, formVm) = False Then
                        RetErrors.Add("Validation " & (a + 23) & "Part4Month|PART4_" & (a + 23) & "D", "Line " & (a + 23) & ": You must select either box (d) (Covered all 12 months) or box (e) (Months of Coverage) for each covered individual listed in box (a) to indicate the duration of coverage.")
                    End If
                    ' Records that a later row has content; the final check below does not depend
                    ' on this value.
                    laterLinesBlank = False
                End If

            End If

            ' Any exception raised while checking this row's DOB becomes the invalid-format
            ' message under the same key.
            Try
                If Not String.IsNullOrEmpty(formVm.DobList(a)) Then
                    ' A length outside 8 to 10 sets the format message, and only lengths 8, 9 and
                    ' 10 are parsed below.
                    If (formVm.DobList(a).Length < 8 OrElse formVm.DobList(a).Length > 10) Then
                        RetErrors("Validation " & (a + 23) & "DOB|PART4_" & (a + 23) & "C") = "Line " & (a + 23) & ": Invalid date format for DOB."
                    End If

                    If (formVm.DobList(a).Length = 10 Or formVm.DobList(a).Length = 8 Or formVm.DobList(a).Length = 9) Then
                        If Not Date.TryParse(formVm.DobList(a), parseDate) Then
                            RetErrors("Validation " & (a + 23) & "DOB|PART4_" & (a + 23) & "C") = "Line " & (a + 23) & ": Invalid date format for DOB."
                        ElseIf (parseDate.Year + 120 < BaseVm.SoftwareTaxYear OrElse parseDate > lastDate) Then
                            Dim startYear As Integer = BaseVm.SoftwareTaxYear - 120
                            ' This is the same 120-year and lastDate range rule used for the Box 3
                            ' DOB.
                            RetErrors.Add("Validation " & (a + 23) & "DOB|PART4_" & (a + 23) & "C", "Line " & (a + 23) & ": Please enter a valid DOB between the years " & startYear.ToString & " and " & BaseVm.SoftwareTaxYear.ToString & ".")
                        End If
                    End If
                End If
            Catch ex As Exception
                RetErrors("Validation " & (a + 23) & "DOB|PART4_" & (a + 23) & "C") = "Line " & (a + 23) & ": Invalid date format for DOB."
            End Try
            'SSN
            If Not String.IsNullOrEmpty(formVm.SsnList(a)) Then
                ' An SSN must be 11 characters, i.e. 9 digits with two hyphens such as
                ' "123-45-6789", before the tax-id check runs.
                If formVm.SsnList(a).Length <> 11 Then
                    RetErrors.Add("Validation " & (a + 23) & "SSN|PART4_" & (a + 23) & "B", "Line " & (a + 23) & ": SSN/other TIN must contain 9 digits.")
                ElseIf (Not ValidationTaxId.IsValidTaxId(formVm.SsnList(a), True, False)) Then
                    RetErrors("Validation " & (a + 23) & "SSN|PART4_" & (a + 23) & "B") = "Line " & (a + 23) & ": Invalid SSN/other TIN."
                ElseIf formVm.SsnList(a) = "000-00-0000" AndAlso formVm.DobList(a).Trim.Length = 0 Then
                    ' An all-zero SSN counts as missing, so it needs a DOB on the same row.
                    RetErrors("Validation " & (a + 23) & "SSN|PART4_" & (a + 23) & "B") = "Line " & (a + 23) & ": Either SSN/other TIN or DOB is required."
                End If
            End If

        Next
        'If any is empty Then invalid message should be CLEAR and not RED whenever 1095-B/1095-C has any validations failed.
        If (laterLinesBlank = True And line23Blank <> False) Or (laterLinesBlank = False And line23Blank <> False) Then
            RetErrors("Validation Part3|PART4_23A_a") = "At least one row in Part IV (Line 23) is required."
        End If
        Return RetErrors
    End Function

    ''' <summary>
    ''' Unlike Valid, this skips ValidPayer and runs only the recipient and form checks, adding to
    ''' and returning the same RetErrors.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1095BVm) As Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, "1095B")
        ValidForm(formVm)

        Return RetErrors
    End Function
End Class
