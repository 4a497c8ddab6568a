#Region " Imports "

Option Explicit On
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.Text.RegularExpressions

#End Region

Namespace Validation
    ''' <summary>
    ''' Messages pile up in RetErrors across ValidPayer, ValidRecipient and ValidForm, so a later
    ''' check can see or replace keys set by an earlier one. Indexer assignment replaces any earlier
    ''' message under the same key, whereas Dictionary.Add raises ArgumentException when the key is
    ''' already present.
    ''' </summary>
    Public Class Validator1095B
        Inherits ValidatorBase

        ''' <summary>
        ''' The payer checked is the filer that owns the current recipient. The "1095B" argument
        ''' tells the shared payer and recipient checks which form type they are validating.
        ''' </summary>
        Public Function Valid( _
            ByRef formVm As IrsForm1095BVm) _
            As Dictionary(Of String, String)
            'Validation for Issuer
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095B")

            ValidRecipient(formVm.CurrRecipientVm, "1095B")

            ValidForm(formVm)
            ' ValidForm's own return value is not used here; it returns this same RetErrors
            ' collection.
            Return RetErrors
        End Function

        Private Function checkPartTwoCodeA(ByRef formVm As IrsForm1095BVm) As Boolean
            If Not String.IsNullOrEmpty(formVm.EmployerName) AndAlso Not _
                String.IsNullOrEmpty(formVm.EmployerEin) AndAlso Not _
                String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso Not _
                String.IsNullOrEmpty(formVm.EmployerCity) AndAlso Not _
                String.IsNullOrEmpty(formVm.EmployerState) AndAlso Not _
                String.IsNullOrEmpty(formVm.EmployerPostal) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Used for code B, where Part II is optional but all-or-nothing. It returns True when all
        ''' six fields are blank or all six are filled. For example, name and EIN filled with the
        ''' street blank makes both groups False, so the result is False.
        ''' </summary>
        Private Function checkPartTwoCodeB(ByRef formVm As IrsForm1095BVm) As Boolean
            If (String.IsNullOrEmpty(formVm.EmployerName) AndAlso
                String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
                String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
                String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
                String.IsNullOrEmpty(formVm.EmployerState) AndAlso
                String.IsNullOrEmpty(formVm.EmployerPostal)) OrElse _
                (Not String.IsNullOrEmpty(formVm.EmployerName) AndAlso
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
        ''' Used for code E, where Part II must be left empty. It returns True only when every one
        ''' of the six employer fields is null or empty.
        ''' </summary>
        Private Function checkPartTwoOptionE(ByRef formVm As IrsForm1095BVm) As Boolean
            If String.IsNullOrEmpty(formVm.EmployerName) AndAlso
                            String.IsNullOrEmpty(formVm.EmployerEin) AndAlso
                            String.IsNullOrEmpty(formVm.EmployerStreet) AndAlso
                            String.IsNullOrEmpty(formVm.EmployerCity) AndAlso
                            String.IsNullOrEmpty(formVm.EmployerState) AndAlso
                            String.IsNullOrEmpty(formVm.EmployerPostal) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Tests the same condition as checkPartTwoCodeA, but uses non-short-circuit And, so all
        ''' six tests always run. The result is identical because the tests have no side effects.
        ''' Gates the state and postal checks in ValidForm.
        ''' </summary>
        Private Function checkFillPartTwo(ByRef formVm As IrsForm1095BVm) As Boolean
            If Not String.IsNullOrEmpty(formVm.EmployerName) And
                            Not String.IsNullOrEmpty(formVm.EmployerEin) And
                            Not String.IsNullOrEmpty(formVm.EmployerStreet) And
                            Not String.IsNullOrEmpty(formVm.EmployerCity) And
                            Not String.IsNullOrEmpty(formVm.EmployerState) And
                            Not String.IsNullOrEmpty(formVm.EmployerPostal) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True when any of the twelve month flags of row i converts to True via CBool. The
        ''' loop does not stop early, and the row must hold at least 12 entries (indexes 0 to 11).
        ''' When a caller passes a literal, VB passes a temporary for the ByRef parameter.
        ''' </summary>
        Private Function checkMonth(ByRef i As Int64, ByRef formVm As IrsForm1095BVm) As Boolean
            Dim blnMonthCheck As Boolean = False
            ''1095 B monthly check
            For j As Integer = 0 To 11 Step 1
                If CBool(formVm.CheckMonthList(i)(j)) Then
                    blnMonthCheck = True
                End If
            Next
            Return blnMonthCheck
        End Function

        ''' <summary>
        ''' Declared without a return type, so it returns Object. Checks run in a fixed order
        ''' because the recipient and covered-row steps rewrite DOB, Country, Postal and
        ''' EmployerPostal on formVm before later steps read them.
        ''' </summary>
        Function ValidForm(ByRef formVm As IrsForm1095BVm)
            Dim dobData As Date
            ' These bounds are shared by the recipient DOB check and every covered-individual DOB
            ' check. The comparisons are strict, so a date equal to either bound passes.
            Dim minDate As DateTime = DateTime.Parse(FirstDayOf1900)
            Dim maxDate As DateTime = DateTime.Parse(LastDayOfTheYear)
            Dim dobValid As Boolean = True
            ' Stays True until row 0 of the covered individuals is found non-empty in the loop.
            ' The final "at least one covered individual" message depends on it.
            Dim error_list As Boolean = True

            If formVm.ExsitingCount > 0 Then
                ' The two duplicate checks use keys that differ in "Valid" versus "Invalid", so
                ' both messages can be stored for the same employee.
                RetErrors.Add("Validation fullname Valid|POLICY_ORIGIN", "This employee has an existing form type in record.")
            End If

            If formVm.RowinExcelCount > 0 Then
                RetErrors.Add("Validation fullname Invalid|POLICY_ORIGIN", "Duplicate entry for the same employee.")
            End If

            If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameFirst) Then
                ' Uses the indexer, so it replaces any message stored under this key by
                ' ValidRecipient instead of failing on a duplicate key.
                RetErrors("Validation Blank EmployeeFirstName|rname1,FirstName,FIRST NAME") = "First Name of responsible individual is required."
            End If

            If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
                RetErrors("Validation Blank EmployeeLastName|LastName,LAST NAME") = "Last Name of responsible individual is required."
            End If
            'Validation:     Payer's Identification Number - LINE 2
            If formVm.RecipientDob = DefaultDate Then
                formVm.RecipientDob = ""
            End If
            ' A TIN of "000-00-0000" is treated like a blank one. When both TIN and DOB are
            ' missing, the error is recorded and the GoTo skips the both-present rule, the DOB
            ' format check and the TIN check. For example, TaxId "000-00-0000" with Dob "" gives
            ' one error and a jump to the payer EIN check.
            If String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) OrElse
            formVm.CurrRecipientVm.TaxId = "000-00-0000" Then
                'an employee may have SSN or date of birth, but not both
                If String.IsNullOrEmpty(formVm.RecipientDob) Then
                    RetErrors("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN") = "Recipient's identification number or DOB is required if both are blank."
                    GoTo DOB_Validation
                End If
            End If
            'can not have both SSN and DOB for an employee
            If Not String.IsNullOrEmpty(formVm.RecipientDob) AndAlso
            Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) AndAlso
                formVm.CurrRecipientVm.TaxId <> "000-00-0000" Then
                RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "Either SSN (Box 2) or DOB (Box 3) is required, not both.")
            Else
                If Not String.IsNullOrEmpty(formVm.RecipientDob) Then
                    If formVm.RecipientDob = DefaultDate Then
                        formVm.RecipientDob = ""
                    Else
                        ' The gate works on the trimmed DOB and accepts lengths 8, 9 and 10, e.g.
                        ' "1/5/1980", "01/5/1980" and "01/05/1980". A whitespace-only value trims
                        ' to length 0, passes the gate, fails TryParse, and gets the format
                        ' message. TryParse follows the current culture's date rules.
                        If formVm.RecipientDob.Trim.Length = 10 Or formVm.RecipientDob.Trim.Length = 8 Or formVm.RecipientDob.Trim.Length = 9 Or formVm.RecipientDob.Trim.Length = 0 Then
                            If Not Date.TryParse(formVm.RecipientDob, dobData) Then
                                RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: Invalid date format for DOB.")
                            Else
                                If dobData < minDate Then
                                    RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: DOB must be after 01/01/1900.")
                                ElseIf dobData > maxDate Then
                                    RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: DOB must be before 01/01/2020.")
                                End If
                            End If
                        Else
                            RetErrors.Add("Validation employee DOB|DOB", "Employee's Date of Birth: Invalid date format for DOB.")
                        End If
                    End If
                End If
                ' check the recipient's tax id
                If Not String.IsNullOrEmpty(formVm.CurrRecipientVm.TaxId) Then
                    ' IsTaxIdSsn selects both how IsValidTaxId judges the value and which message
                    ' is shown, SSN or TIN.
                    If Not ValidationTaxId.IsValidTaxId(formVm.CurrRecipientVm.TaxId, formVm.CurrRecipientVm.IsTaxIdSsn, False) Then
                        If formVm.CurrRecipientVm.IsTaxIdSsn Then
                            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "Employee's SSN is invalid.")
                        Else
                            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "Employee's TIN is invalid.")
                        End If
                    Else
                        ' A TIN that passes the general check is still rejected when it contains
                        ' the xxx-xx-xxxx shape and begins with 9, e.g. "912-34-5678". The pattern
                        ' is not anchored, so the shape may appear anywhere in the string.
                        If Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso
                            formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                            RetErrors.Add("Validation EmployerSSN|rfin,TIN,BOX9_TIN,SSN", "Employee's SSN is invalid for this form type.")
                        End If
                    End If
                End If

            End If
' This label is reached by normal flow or by the jump taken when the recipient has neither TIN nor
' DOB; the checks from here on run in both cases. The unanchored pattern matches any ddd-dd-dddd
' run, while an EIN-shaped "12-3456789" does not match.
DOB_Validation:
            ' Payer EIN cannot be an SSN
            If Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
                RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer EIN entered, an SSN cannot be used as the Payer EIN when filing a 1095-B form.")
            End If
            ' EMPLOYERS NAME - LINE 10
            'special characters that are not allowed in a name.
            Dim pattern As String = "^[a-zA-Z0-9)(&' -]*$" 'allow is: alpha,digit, hyphen,ampersand ,single space
            ' The pattern allows letters, digits, parentheses, ampersand, apostrophe, space and
            ' hyphen, repeated freely, so an empty name matches. A double hyphen is rejected by
            ' the separate Contains test.
            Dim exp As Regex = New Regex(pattern)
            If Not exp.IsMatch(formVm.EmployerName) Or formVm.EmployerName.Trim.Contains("--") Then
                RetErrors.Add("Validation EmployerName Valid|EMPLOYERNAME", "Invalid Employer Name. Employer's Name may only contain A-Z, 0-9, hyphen, parentheses, ampersand, apostrophe and single space.")
            End If

            If String.IsNullOrEmpty(formVm.OriginCoverage) Then
                RetErrors.Add("Validation OriginCoverageALL|POLICY_ORIGIN", "Line 8 (Policy Origin) is required.")
            Else
                If formVm.OriginCoverage = "A" Then
                    If Not checkPartTwoCodeA(formVm) Then
                        RetErrors.Add("Validation OriginCoverage_A|POLICY_ORIGIN", "You have selected code A on Line 8. Part II Employer Sponsored Coverage is required.")
                    End If

                ElseIf formVm.OriginCoverage = "B" Then
                    If Not checkPartTwoCodeB(formVm) Then
                        RetErrors.Add("Validation OriginCoverage_B|POLICY_ORIGIN", "You have selected code B on Line 8. Part II Employer Sponsored Coverage is optional but if completing this section, all fields are required.")
                    End If
                ElseIf formVm.OriginCoverage = "E" Then
                    If Not checkPartTwoOptionE(formVm) Then
                        RetErrors.Add("Validation OriginCoverage4|POLICY_ORIGIN", "You have selected code E on Line 8. Part II Employer Sponsored Coverage must be blank.")
                    End If

                ElseIf Not (formVm.OriginCoverage = "F" Or formVm.OriginCoverage = "C" Or formVm.OriginCoverage = "D") Then
                    RetErrors.Add("Validation OriginCoverage5|POLICY_ORIGIN", "Line 8 (Policy Origin) is invalid.")
                End If
            End If

            ' validate the EIN format
            If Not String.IsNullOrEmpty(formVm.EmployerEin) AndAlso Not ValidationTaxId.IsValidTaxId(formVm.EmployerEin, False, False) Then ' Check the EIN format
                RetErrors("Validation SSN|EMPLOYER_EIN") = "You have entered an invalid EIN in Line 11. Please enter a valid EIN."
            End If

            ' Part II Employer Sponsored Coverage
            If checkFillPartTwo(formVm) Then
                Dim localError As String
                'check state
                localError = ExcelUtil.CheckStateName(formVm.Country, formVm.EmployerState)
                If localError.Length > 0 AndAlso localError.Contains("St") Then
                    RetErrors.Add("Validation State invalid|EMPLOYER_STATE", "Line 14 State is invalid.")
                ElseIf formVm.EmployerState.Length = 2 Then
                    If formVm.Country = "US" OrElse formVm.Country = "" Then
                        ' Country is overwritten here, before the zip and postal checks, so those
                        ' checks and the EmployerPostal rebuild below see "US" instead of a blank.
                        formVm.Country = "US"
                        ' default country = US when blank
                        If ValidStateCode(formVm.Country, formVm.EmployerState).Rows.Count = 0 Then
                            RetErrors("Validation State invalid|EMPLOYER_STATE") = "Line 14 State is invalid."
                        End If
                    End If
                End If
                'check if US, if yes check zipcode
                localError = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
                If localError.Length > 0 AndAlso localError.Contains("Zip") Then 'Check Zip Code
                    RetErrors("Validation Zip invalid|EMPLOYER_POSTAL") = "Line 15 ZIP code is invalid."
                End If
                localError = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
                If localError.Length > 0 AndAlso localError.Contains("Post") Then 'Check Postal Code
                    ' The key differs from the zip message key, so both failures can be recorded
                    ' even though the text is the same.
                    RetErrors.Add("Validation PostalCode invalid|EMPLOYER_POSTAL", "Line 15 ZIP code is invalid.")
                End If
                'output now the country in Name|Code format
                If formVm.Postal.Length = 6 Then
                    formVm.Postal = formVm.Postal.Replace("-", String.Empty)
                    formVm.EmployerPostal = CStr(IIf(String.IsNullOrEmpty(formVm.Postal.Trim), "", formVm.Country & "|" & formVm.Postal.Trim))
                End If
            End If

            ' This tests the recipient's address, not the employer's.
            If formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "AS" Or
                        formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "GU" Or
                        formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "MP" Or
                        formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "PR" Or
                        formVm.CurrRecipientVm.EntityAddress.StateOrProvince = "VI" Then 'checking against US territories state codes
                RetErrors.Add("Valid State|STATE", "ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.")
            End If


            ' primary covered individual is empty, iterate rows and check for non empty row. if there is non empty row, then primary error
            Dim firstNameBlank, middleNameBlank, lastNameBlank, suffixBlank, ssnBlank, dobBlank As Boolean
            ' Row 0 is read from each list, so every list must hold at least one entry. In the
            ' loop below, all name, suffix, SSN, DOB and month lists are indexed by the same row
            ' as FNameList, so each must be at least as long as FNameList.
            firstNameBlank = String.IsNullOrEmpty(formVm.FNameList(0))
            middleNameBlank = String.IsNullOrEmpty(formVm.MNameList(0))
            lastNameBlank = String.IsNullOrEmpty(formVm.LNameList(0))
            suffixBlank = String.IsNullOrEmpty(formVm.SuffixList(0))
            ssnBlank = String.IsNullOrEmpty(formVm.SsnList(0))
            dobBlank = String.IsNullOrEmpty(formVm.DobList(0))

            ' check every month is also False for the primary row
            Dim monthlyCheck As Int64 = 0
            ' Row 0 counts as empty only when every text field, the all-months flag and each
            ' individual month are unset. monthlyCheck is a zero variable passed by reference to
            ' checkMonth to select row 0.
            If firstNameBlank And middleNameBlank And lastNameBlank And suffixBlank And ssnBlank And dobBlank And formVm.CheckAllMonthList(0) = False And Not checkMonth(monthlyCheck, formVm) Then
                RetErrors("Validation Part3|PART4_23A_a") = "At least one covered individual is required in Line 23."
            End If

            ' The pattern allows letters, digits, space, period, apostrophe and hyphen, and an
            ' empty value matches. Blank names are left to the "is required" checks.
            Dim pattern5A As String = "^[a-zA-Z0-9 .'-]*$" ' only above characters allowed
            Dim exp5A As Regex = New Regex(pattern5A)
            For d = 0 To formVm.FNameList.Count - 1 Step 1
                ' A DOB equal to DefaultDate counts as blank from here on. The blank flags for row 0 were
                ' taken before this clearing.
                If formVm.DobList(d) = DefaultDate Then
                    formVm.DobList(d) = ""
                End If
                ' Row 0 and later rows run the same field checks. Row 0 writes the literal 23 and
                ' sets error_list to False, while later rows compute d + 23 and set dobValid to
                ' False.
                If d = 0 Then

                    ' The row is treated as filled in when any text field or the all-months flag
                    ' is set, or when checkMonth finds any single month checked. Only filled rows
                    ' get the required-field and month checks.
                    Dim checkM As Boolean = Not String.IsNullOrEmpty(formVm.FNameList(0)) Or Not String.IsNullOrEmpty(formVm.MNameList(0)) Or Not String.IsNullOrEmpty(formVm.LNameList(0)) Or
       Not String.IsNullOrEmpty(formVm.SuffixList(0)) Or Not String.IsNullOrEmpty(formVm.SsnList(0)) Or Not String.IsNullOrEmpty(formVm.DobList(0)) Or formVm.CheckAllMonthList(0)
                    ' check row is not empty

                    Dim row As Int64 = 0
                    If checkM Or checkMonth(row, formVm) Then
                        ' Lengths are measured after trimming: middle name at most 1, suffix at
                        ' most 3, first and last names at most 20. Because of ElseIf, an overlong
                        ' name gets only the length message, even if it also holds disallowed
                        ' characters.
                        If formVm.MNameList(0).Trim.Length > 1 Then
                            RetErrors.Add("Validation" & 23 & " Part4Mname|PART4_" & 23 & "A_b", "Line " & 23 & ": Middle Name can not be more than 1 characters.")
                        End If
                        If formVm.SuffixList(0).Trim.Length > 3 Then
                            RetErrors.Add("Validation" & 23 & " Part4Sname|PART4_" & 23 & "A_d", "Line " & 23 & ": Suffix can not be more than 3 characters.")
                        End If
                        If formVm.LNameList(0).Trim.Length > 20 Then
                            RetErrors.Add("Validation" & 23 & " Part4LnameL|PART4_" & 23 & "A_c", "Line " & 23 & ": Last Name can not be more than 20 characters.")
                        ElseIf Not exp5A.IsMatch(formVm.LNameList(0)) OrElse formVm.LNameList(0).Contains("--") Then
                            RetErrors.Add("Validation  " & 23 & "Part4LnameL|PART4_" & 23 & "A_c", "Line " & 23 & ": Last Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")

                        End If
                        If formVm.FNameList(0).Trim.Length > 20 Then
                            RetErrors.Add("Validation " & 23 & "Part4FnameL|PART4_" & 23 & "A_a", "Line " & 23 & ": First Name can not be more than 20 characters.")
                        ElseIf Not exp5A.IsMatch(formVm.FNameList(0)) OrElse formVm.FNameList(0).Contains("--") Then
                            RetErrors.Add("Validation  " & 23 & "Part4FnameL|PART4_" & 23 & "A_a", "Line " & 23 & ": First Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")

                        End If
                        If String.IsNullOrEmpty(formVm.LNameList(0)) Then
                            RetErrors.Add("Validation" & 23 & " Part4Lname|PART4_" & 23 & "A_c", "Line " & 23 & ": Last Name is required.")
                        End If
                        If String.IsNullOrEmpty(formVm.FNameList(0)) Then
                            RetErrors.Add("Validation " & 23 & "Part4Fname|PART4_" & 23 & "A_a", "Line " & 23 & ": First Name is required.")
                        End If
                        ' The DOB has already been cleared when it equaled DefaultDate, so that
                        ' placeholder does not satisfy the SSN-or-DOB rule.
                        If String.IsNullOrEmpty(formVm.SsnList(0)) And String.IsNullOrEmpty(formVm.DobList(0)) Then
                            RetErrors.Add("Validation " & 23 & "Part4SSN|PART4_" & 23 & "B", "Line " & 23 & ": SSN or DOB is required.")
                        End If
                        ' An all-zero SSN alongside a DOB is not treated as supplying both.
                        If Not String.IsNullOrEmpty(formVm.SsnList(0)) AndAlso formVm.SsnList(0) <> "000-00-0000" And Not String.IsNullOrEmpty(formVm.DobList(0)) Then
                            RetErrors.Add("Validation " & 23 & "Part4DOB|PART4_" & 23 & "C", "Line " & 23 & ": Either SSN or DOB is required, not both.")
                        End If

                        ' The month rule requires exactly one of two choices: the all-months flag
                        ' or at least one individual month. For example, CheckAllMonthList(0) True
                        ' with month 3 checked gives the "not both" message, and neither set gives
                        ' the "must check" message.
                        If formVm.CheckAllMonthList(0) And checkMonth(0, formVm) Then
                            RetErrors.Add("Validation " & 23 & "Part4Allmonth|PART4_" & 23 & "D", "Line " & 23 & ": Please check either all 12 months or one or more individual months, not both.")
                        End If

                        If Not formVm.CheckAllMonthList(0) And checkMonth(0, formVm) = False Then
                            RetErrors.Add("Validation " & 23 & "Part4Month|PART4_" & 23 & "D", "Line " & 23 & ": you must check either all 12 months or one or more individual months.")
                        End If
                        ' Marks row 0 as filled in, which suppresses the final "at least one
                        ' covered individual" message.
                        error_list = False
                    End If
                ElseIf d > 0 Then
                    ' Same row test as for row 0, applied to row d.
                    Dim checkM As Boolean = Not String.IsNullOrEmpty(formVm.FNameList(d)) Or Not String.IsNullOrEmpty(formVm.MNameList(d)) Or Not String.IsNullOrEmpty(formVm.LNameList(d)) Or
            Not String.IsNullOrEmpty(formVm.SuffixList(d)) Or Not String.IsNullOrEmpty(formVm.SsnList(d)) Or Not String.IsNullOrEmpty(formVm.DobList(d)) Or formVm.CheckAllMonthList(d)
                    ' check row is not empty
                    If checkM Or checkMonth(d, formVm) Then
                        If formVm.MNameList(d).Trim.Length > 1 Then
                            RetErrors.Add("Validation" & d + 23 & " Part4Mname|PART4_" & d + 23 & "A_b", "Line " & d + 23 & ": Middle Name can not be more than 1 characters.")
                        End If
                        If formVm.SuffixList(d).Trim.Length > 3 Then
                            RetErrors.Add("Validation" & d + 23 & " Part4Sname|PART4_" & d + 23 & "A_d", "Line " & d + 23 & ": Suffix can not be more than 3 characters.")
                        End If
                        If formVm.LNameList(d).Trim.Length > 20 Then
                            RetErrors.Add("Validation" & d + 23 & " Part4LnameL|PART4_" & d + 23 & "A_c", "Line " & d + 23 & ": Last Name can not be more than 20 characters.")
                        ElseIf Not exp5A.IsMatch(formVm.LNameList(d)) OrElse formVm.LNameList(d).Contains("--") Then
                            RetErrors.Add("Validation  " & d + 23 & "Part4LnameL|PART4_" & d + 23 & "A_c", "Line " & d + 23 & ": Last Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")

                        End If
                        If formVm.FNameList(d).Trim.Length > 20 Then
                            RetErrors.Add("Validation " & d + 23 & "Part4FnameL|PART4_" & d + 23 & "A_a", "Line " & d + 23 & ": First Name can not be more than 20 characters.")
                        ElseIf Not exp5A.IsMatch(formVm.FNameList(d)) OrElse formVm.FNameList(d).Contains("--") Then
                            RetErrors.Add("Validation  " & d + 23 & "Part4FnameL|PART4_" & d + 23 & "A_a", "Line " & d + 23 & ": First Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")

                        End If
                        If String.IsNullOrEmpty(formVm.LNameList(d)) Then
                            RetErrors.Add("Validation" & d + 23 & " Part4Lname|PART4_" & d + 23 & "A_c", "Line " & d + 23 & ": Last Name is required.")
                        End If
                        If String.IsNullOrEmpty(formVm.FNameList(d)) Then
                            RetErrors.Add("Validation " & d + 23 & "Part4Fname|PART4_" & d + 23 & "A_a", "Line " & d + 23 & ": First Name is required.")
                        End If
                        If String.IsNullOrEmpty(formVm.SsnList(d)) And String.IsNullOrEmpty(formVm.DobList(d)) Then
                            RetErrors.Add("Validation " & d + 23 & "Part4SSN|PART4_" & d + 23 & "B", "Line " & d + 23 & ": SSN or DOB is required.")
                        End If
                        If Not String.IsNullOrEmpty(formVm.SsnList(d)) AndAlso formVm.SsnList(d) <> "000-00-0000" And Not String.IsNullOrEmpty(formVm.DobList(d)) Then
                            RetErrors.Add("Validation " & d + 23 & "Part4DOB|PART4_" & d + 23 & "C", "Line " & d + 23 & ": Either SSN or DOB is required, not both.")
                        End If
                        If formVm.CheckAllMonthList(d) And checkMonth(d, formVm) Then
                            RetErrors.Add("Validation " & d + 23 & "Part4Allmonth|PART4_" & d + 23 & "D", "Line " & d + 23 & ": Please check either all 12 months or one or more individual months, not both.")
                        End If
                        If Not formVm.CheckAllMonthList(d) And checkMonth(d, formVm) = False Then
                            RetErrors.Add("Validation " & d + 23 & "Part4Month|PART4_" & d + 23 & "D", "Line " & d + 23 & ": you must check either all 12 months or one or more individual months.")
                        End If
                        dobValid = False
                    End If
                End If
                ' The DOB is checked for every row with a non-empty DOB, whether or not the row
                ' passed the filled-in test, and it is not trimmed here. Lengths outside 8 to 10
                ' give a format error; lengths 8 to 10 go through TryParse and the range bounds.
                ' Any exception raised in this block is recorded as a format error for the row.
                Try
                    If Not String.IsNullOrEmpty(formVm.DobList(d)) Then
                        If formVm.DobList(d).Length < 8 OrElse formVm.DobList(d).Length > 10 Then
                            ' Uses the same key as the TryParse failure and the catch handler, so
                            ' at most one format message per row survives. The range messages
                            ' below are reached only when the length is 8 to 10 and the date
                            ' parses.
                            RetErrors("Validation " & d + 23 & "DOB|PART4_" & d + 23 & "C") = "Line " & d + 23 & ": Invalid date format for DOB."
                        End If
                        If formVm.DobList(d).Length = 10 Or formVm.DobList(d).Length = 8 Or formVm.DobList(d).Length = 9 Then
                            If Not Date.TryParse(formVm.DobList(d), dobData) Then
                                RetErrors("Validation " & d + 23 & "DOB|PART4_" & d + 23 & "C") = "Line " & d + 23 & ": Invalid date format for DOB."
                            Else
                                If dobData < minDate Then
                                    RetErrors.Add("Validation " & d + 23 & "DOB|PART4_" & d + 23 & "C", "Line " & d + 23 & ": DOB must be after 01/01/1900.")
                                ElseIf dobData > maxDate Then
                                    RetErrors.Add("Validation " & d + 23 & "DOB|PART4_" & d + 23 & "C", "Line " & d + 23 & ": DOB must be before 01/01/2020.")
                                End If
                            End If
                        End If
                    End If
                Catch exe As Exception
                    RetErrors("Validation " & d + 23 & "DOB|PART4_" & d + 23 & "C") = "Line " & d + 23 & ": Invalid date format for DOB."
                End Try
                ' The SSN must be exactly 11 characters, as in xxx-xx-xxxx, before IsValidTaxId is
                ' asked to judge it as an SSN. For example, "123456789" (9 characters) gets the
                ' "must contain 9 digits" message without further checks.
                If Not String.IsNullOrEmpty(formVm.SsnList(d)) Then
                    If formVm.SsnList(d).Length <> 11 Then ' format is xxx-xx-xxxx
                        RetErrors.Add("Validation " & d + 23 & "SSN|PART4_" & d + 23 & "B", "Line " & d + 23 & ": SSN must contain 9 digits.")
                    Else
                        If Not ValidationTaxId.IsValidTaxId(formVm.SsnList(d), True, False) Then
                            RetErrors("Validation " & d + 23 & "SSN|PART4_" & d + 23 & "B") = "Line " & d + 23 & ": Invalid SSN."
                        ElseIf formVm.SsnList(d) = "000-00-0000" AndAlso formVm.DobList(d).Trim.Length = 0 Then
                            RetErrors("Validation " & d + 23 & "SSN|PART4_" & d + 23 & "B") = "Line " & d + 23 & ": SSN or DOB is required."
                        End If
                    End If
                End If
            Next

            ' Raised when error_list is still True, meaning row 0 was not judged filled in. It
            ' uses the indexer, so it replaces the identical message possibly set by the earlier
            ' empty-row check.
            If (dobValid = True AndAlso error_list = True) OrElse (dobValid = False AndAlso error_list = True) Then
                RetErrors("Validation Part3|PART4_23A_a") = "At least one covered individual is required in Line 23."
            End If

            Return RetErrors
        End Function

        ''' <summary>
        ''' Same flow as Valid but without the payer check: recipient first, then ValidForm,
        ''' returning the accumulated RetErrors.
        ''' </summary>
        Public Function ValidImport( _
            ByRef formVm As IrsForm1095BVm) _
            As Dictionary(Of String, String)

            ' Employee Info: the essential field for the formVm including EIN, SSN, Name, & Address
            ValidRecipient(formVm.CurrRecipientVm, "1095B")

            ValidForm(formVm)
            Return RetErrors
        End Function

    End Class

End Namespace
