Namespace Validation
Public Class Validator1094C
    Inherits ValidatorBase

    ''' <summary>
    ''' Payer checks go through ValidPayer from the base class before the form checks, and both
    ''' write into the same RetErrors, so order only affects the order in which errors are added.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1094Cvm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
        ValidForm(formVm)
        Return RetErrors
    End Function
    Private Function checkBlankPartTwo(ByRef formVm As IrsForm1094Cvm) As Boolean
        If String.IsNullOrEmpty(formVm.TotalFormForALE) _
            AndAlso (Not formVm.IsMemberALEgroup OrElse formVm.IsMemberALEgroup Is Nothing) _
            AndAlso Not formVm.IsQualifyingOffer _
            AndAlso Not formVm.IsSection4980H _
            AndAlso Not formVm.Is98Percent Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function CheckBlankPartThree(ByRef formVm As IrsForm1094Cvm) As Boolean
        If (Not formVm.P3AllMonthsEssentitalOffer OrElse formVm.P3AllMonthsEssentitalOffer Is Nothing) _
            AndAlso String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) _
            AndAlso String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) _
            AndAlso Not formVm.P3AllMonthsAggregatedGroup _
            AndAlso Not formVm.P3AllMonthsSection4980HRelief Then
            Dim result = True
            For i As Integer = 0 To 11
                If formVm.CheckEssentialList.Item(i) _
                    Or Not String.IsNullOrEmpty(formVm.Section4980HList.Item(i)) _
                    Or Not String.IsNullOrEmpty(formVm.TotalALEList.Item(i)) _
                    Or formVm.CheckGroupList.Item(i) Then
                    result = False
                End If
            Next
            Return result
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Walks the name list and reads the EIN list at the same index, so the EIN list must be at
    ''' least as long; an empty name list gives True.
    ''' </summary>
    Public Function CheckBlankPartFour(ByRef formVm As IrsForm1094Cvm) As Boolean
        Dim result = True
        For i As Integer = 0 To formVm.ALENameList.Count - 1
            If Not String.IsNullOrEmpty(formVm.ALENameList.Item(i)) Or Not String.IsNullOrEmpty(formVm.ALEEINList.Item(i)) Then
                result = False
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' True as soon as any one of the nine provider fields is non-empty; no trimming is done, so a
    ''' whitespace-only value counts as filled.
    ''' </summary>
    Private Function checkProvider(ByRef formVm As IrsForm1094Cvm) As Boolean
        Dim result = False
        If Not String.IsNullOrEmpty(formVm.ProviderName) _
            Or Not String.IsNullOrEmpty(formVm.ProviderEin) _
            Or Not String.IsNullOrEmpty(formVm.ProviderStreet) _
            Or Not String.IsNullOrEmpty(formVm.ProviderCity) _
            Or Not String.IsNullOrEmpty(formVm.ProviderState) _
            Or Not String.IsNullOrEmpty(formVm.ProviderPostal) _
            Or Not String.IsNullOrEmpty(formVm.ProviderContactFirstName) _
            Or Not String.IsNullOrEmpty(formVm.ProviderContactLastName) _
            Or Not String.IsNullOrEmpty(formVm.ProviderPhone) Then
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Besides recording errors, this may change formVm.Postal and formVm.ProviderPostal, and it
    ''' returns the shared RetErrors.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1094Cvm)
        '1.	Front Page:
        If (String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) AndAlso Not String.IsNullOrEmpty(formVm.FilerContactLastName.Trim)) _
            OrElse
            (Not String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) AndAlso String.IsNullOrEmpty(formVm.FilerContactLastName.Trim)) _
           OrElse (String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) AndAlso
            String.IsNullOrEmpty(formVm.FilerContactLastName.Trim)) Then
            ' Together the three alternatives mean "not both names filled after trimming", so any
            ' blank name, including both blank, reaches this line.
            RetErrors.Add("Validation ContactName", "The Contact name in Box 7 - First Name and Last Name - are required.")
        End If
        ' Only a non-blank EIN is reported as invalid here; a blank one is left to the provider
        ' completeness rule below.
        If Not String.IsNullOrEmpty(formVm.ProviderEin) And Not ValidationTaxId.IsValidTaxId(formVm.ProviderEin, False, False) Then
            RetErrors.Add("Validation SSN", "Line 10 EIN is invalid.")
        End If
        '63	Provider information as a whole is required IF any portion of the provider information is used
        If (checkProvider(formVm) = True) AndAlso (String.IsNullOrEmpty(formVm.ProviderName) Or
            String.IsNullOrEmpty(formVm.ProviderEin) Or
            String.IsNullOrEmpty(formVm.ProviderStreet) Or
            String.IsNullOrEmpty(formVm.ProviderCity) Or
            String.IsNullOrEmpty(formVm.ProviderState) Or
            String.IsNullOrEmpty(formVm.ProviderPostal) Or
            (String.IsNullOrEmpty(formVm.ProviderContactFirstName) Or
            String.IsNullOrEmpty(formVm.ProviderContactLastName)) Or
            String.IsNullOrEmpty(formVm.ProviderPhone)) Then
            ' Applies only once checkProvider found at least one provider field in use; then any
            ' single blank field gives this one error. For example, if only ProviderPhone is
            ' filled, ProviderName is blank and the error is added.
            RetErrors.Add("Validation Pro", "You are using Lines 9-16 and they are all required.")
        End If

        '50	If a ZIP code is provided, the country code must be "US"or equivlent (same for zipcode required checks)
        Dim ZipResult = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
        ' CheckZipCode reports a ZIP problem through a result starting with "Zip"; any other
        ' non-empty result is ignored here.
        If ZipResult.Length > 0 AndAlso ZipResult.Substring(0, 3) = "Zip" Then
            RetErrors.Add("Validation Zip invalid", "Line 14 ZIP or foreign postal code is invalid.")
        End If

        'for old uploaded xml's - in memory we replace only the first "-"
        'but under validation we correct the whole string
        Dim PostalResult = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
        ' Same pattern for CheckPostalCode with a "Post" prefix; the key carries a "|PostalCode"
        ' suffix after the bar.
        If PostalResult.Length > 0 AndAlso PostalResult.Substring(0, 4) = "Post" Then
            RetErrors.Add("Validation PostalCode invalid|PostalCode", "Line 14 ZIP or foreign postal code is invalid.")
        End If
        ' Runs after both code checks, so they saw the value before normalising. For example,
        ' "12-345" has length 6 and becomes "12345", and ProviderPostal is then set to Country &
        ' "|" & "12345", or to "" if Postal is blank after trimming.
        If formVm.Postal.Length = 6 Then
            formVm.Postal = formVm.Postal.Replace("-", String.Empty)
            formVm.ProviderPostal = IIf(String.IsNullOrEmpty(formVm.Postal.Trim), "", formVm.Country & "|" & formVm.Postal.Trim)
        End If

        If (Not formVm.IsAuthoritative) AndAlso (Not checkBlankPartTwo(formVm) _
                Or Not CheckBlankPartThree(formVm) _
                Or Not CheckBlankPartFour(formVm)) Then
            RetErrors.Add("Validation Line 19", "Parts II, III, and IV cannot be complete unless Line 19 is checked.")
        End If
        If formVm.IsCorrected And Not formVm.IsAuthoritative Then
            RetErrors.Add("Validation Line 19corrections", "Box 19 must be checked for corrections.")
        End If
        If formVm.IsAuthoritative Then
            'EssentialOffer in Part •   **************************************
            Dim emptyEssentialcounter = 0
            For essentialOffer = 0 To formVm.CheckEssentialList.Count - 1
                ' A month counts when either its yes box or its no box is ticked.
                If formVm.CheckEssentialList.Item(essentialOffer) Or formVm.CheckEssentialListNo.Item(essentialOffer) Then emptyEssentialcounter += 1
            Next

            Select Case emptyEssentialcounter
                Case 0
                Case 12     'Allow counter to be 12 for when user only selects unknown check box.
                Case Else
                    RetErrors.Add("Validation line23a", "Please complete lines 23a or 24a-35a.")
            End Select
            ''CHECKED BOX 19    line 20
            If String.IsNullOrEmpty(formVm.TotalFormForALE) Then
                RetErrors.Add("Validation Line 20", "Line 20 is required.")
            End If

            ' Section4980HCount b *********************************************
            If Not String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) Then
                ' With a value in 23b, any filled monthly 24b-35b entry is a conflict; the flag
                ' becomes True as soon as one month is non-empty.
                Dim Section4980hEmptycounter As Boolean = False
                'Check to see if all monthly blocks are empty
                For Section4980H = 0 To formVm.Section4980HList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.Section4980HList.Item(Section4980H)) Then
                        'At least one of the dynamic text boxes are not empty
                        Section4980hEmptycounter = True
                    End If
                Next
                If Section4980hEmptycounter Then
                    RetErrors.Add("Validation Section4980hCountb", "You are using line 23b and to clear 24b-35b.")
                End If
            End If

            'Section4980HCount c *********************************************
            If Not String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) Then
                ' Same rule for column c: a value in 23c conflicts with any filled monthly 24c-35c
                ' entry.
                Dim Section4980hEmptycounter As Boolean = False
                'Check to see if all monthly blocks are empty
                For TotalALE = 0 To formVm.TotalALEList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.TotalALEList.Item(TotalALE)) Then
                        'At least one of the dynamic text boxes are not empty
                        Section4980hEmptycounter = True
                    End If
                Next
                If Section4980hEmptycounter Then
                    RetErrors.Add("Validation Section4980hCountc", "You are using line 23c and to clear 24c-35c.")
                End If
            End If

            'TotalAleNumber precense but not c  *********************************************
            If String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) And
                    formVm.IsAuthoritative Then


                ' With 23c blank, every month in 24c-35c must be filled. The flag becomes True on
                ' any blank month, so 11 filled months and 1 empty month still give the error.
                Dim TotalAleEmptycounter As Boolean = False
                For TotalAle = 0 To formVm.TotalALEList.Count - 1
                    If String.IsNullOrEmpty(formVm.TotalALEList.Item(TotalAle)) Then
                        TotalAleEmptycounter = True
                    End If
                Next
                If TotalAleEmptycounter Then
                    RetErrors.Add("Validation line23c", "Please complete lines 23c or 24c-35c.")
                End If
            End If

            'Deal with conflict to the simplified Reporting Method
            'Section4980H/c b !=  c every month  *********************************************
            If formVm.Is98Percent = False Then
                ' Without the 98% method, column b must be supplied either in 23b or in at least
                ' one month; the flag starts True, and the first non-empty month clears it.
                If String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) Then
                    Dim Section4980hEmptycounter As Boolean = True
                    'Check to see if all monthly blocks are empty
                    For Section4980H = 0 To formVm.Section4980HList.Count - 1
                        If Not String.IsNullOrEmpty(formVm.Section4980HList.Item(Section4980H)) Then
                            'At least one of the dynamic text boxes are not empty
                            Section4980hEmptycounter = False
                        End If
                    Next
                    If Section4980hEmptycounter Then
                        'The empty counter is zero
                        RetErrors.Add("Validation Line 22d", "You are not using Line 22d. Please complete lines 23b or 24b-35b.")
                    End If
                End If
            ElseIf String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) Then
                ' With the 98% method and 23b blank, any filled monthly b entry is an error.
                Dim Section4980hEmptycounter As Boolean = True
                'Check to see if all monthly blocks are empty
                For Section4980H = 0 To formVm.Section4980HList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.Section4980HList.Item(Section4980H)) Then
                        'At least one of the dynamic text boxes are not empty
                        Section4980hEmptycounter = False
                    End If
                Next
                If Not Section4980hEmptycounter Then
                    RetErrors.Add("Validation Line 22d", "You selected d (98% Offer Method) for line 22, therefore, column b in Part III must be blank.")
                End If
            Else
                ' With the 98% method, a value in 23b itself is always an error.
                RetErrors.Add("Validation Line 22d", "You selected d (98% Offer Method) for Line 22, therefore, column b in Part III must be blank.")
            End If


            If formVm.IsMemberALEgroup = True Then ' Section4980HCount c 
                'member of ALE group
                If Not formVm.P3AllMonthsAggregatedGroup Then
                    ' A member whose group box in 23d is unchecked must tick column d for at least
                    ' one of the months 24-35.
                    Dim MemberALEgroupEmptycounter As Boolean = True
                    'Check to see if all monthly blocks are empty
                    For MemberALEgroup = 0 To formVm.CheckGroupList.Count - 1
                        If formVm.CheckGroupList.Item(MemberALEgroup) Then
                            'At least one of the dynamic text boxes are not empty
                            MemberALEgroupEmptycounter = False
                        End If
                    Next
                    If MemberALEgroupEmptycounter Then
                        'The empty counter is zero
                        RetErrors.Add("Validation MemberALEgroup_d", "Please complete lines 23d or 24d-35d.")
                    End If
                End If
            Else
                'not member of ALE group
                If formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count() > 0 _
                Or
                formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count() > 0 Then
                    ' For No (or unanswered), any non-empty Part IV name or EIN gives this error.
                    RetErrors.Add("Validation MemberALEgroup", "You selected No for Line 21 so clear all Part Ⅳ")
                End If
                ' Only the monthly group boxes are checked in this branch; any ticked month gives
                ' the second No error.
                Dim MemberALEgroupEmptycounter As Boolean = False
                'Check to see if all monthly blocks are empty
                For MemberALEgroup = 0 To formVm.CheckGroupList.Count - 1
                    If formVm.CheckGroupList.Item(MemberALEgroup) Then
                        'At least one of the dynamic text boxes are not empty
                        MemberALEgroupEmptycounter = True
                    End If
                Next
                If MemberALEgroupEmptycounter Then
                    RetErrors.Add("Validation MemberALEgroupcleard", "You selected No for Line 21 so clear all lines 23d-35d.")
                End If
            End If

            'Part III box C cannot be larger than box B *****************************************

            Dim P3AllMonthsALEmembercounter = If(String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount), 0, formVm.P3AllMonthsALEmemberCount)
            Dim P3AllMonthsSection4980Hcounter = If(String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount), 0, formVm.P3AllMonthsSection4980HCount)

            ' A blank side counts as 0, and a non-blank side that is not integer text is reported.
            ' For example, 23c = 5 and 23b = 7 fails because 5 < 7.
            Dim countC, countB As Integer
            ' And, unlike AndAlso, runs both parses, so countC and countB are both assigned before
            ' the comparison below; text such as "3.5" fails to parse and gives the whole-number
            ' error.
            If Not (Integer.TryParse(P3AllMonthsALEmembercounter.ToString(), countC) And Integer.TryParse(P3AllMonthsSection4980Hcounter.ToString(), countB)) Then
                RetErrors.Add("Validation All Month number", "Line 23:  Part III boxes B and C must be whole numbers.")
            ElseIf Not (String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) And String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount)) AndAlso
                countC < countB Then
                ' Reached only when at least one side is non-blank and C is less than B. For
                ' example, 23c blank (read as 0) with 23b = 2 gives this error.
                RetErrors.Add("Validation All Month", "Line 23:  Part III box B cannot be larger than box C.")
            End If
            For i As Integer = 0 To 11
                Dim TotalALEcounter = If(String.IsNullOrEmpty(formVm.TotalALEList.Item(i)), 0, formVm.TotalALEList.Item(i))
                Dim Section4980Hcounter = If(String.IsNullOrEmpty(formVm.Section4980HList.Item(i)), 0, formVm.Section4980HList.Item(i))

                If Not (Integer.TryParse(TotalALEcounter.ToString(), countC) And Integer.TryParse(Section4980Hcounter.ToString(), countB)) Then
                    RetErrors.Add("Validation " & (24 + i) & "MonthNumber", "Line " & (i + 24) & ":  Part III boxes B and C must be whole numbers.")
                ElseIf Not (String.IsNullOrEmpty(formVm.TotalALEList.Item(i)) And String.IsNullOrEmpty(formVm.Section4980HList.Item(i))) AndAlso
                    countC < countB Then
                    RetErrors.Add("Validation " & (24 + i) & "Month", "Line " & (i + 24) & ":  Part III box B cannot be larger than box C.")
                End If
            Next

            '3.	“Yes” can only be checked for member of group in line 21 if one or more name and EIN of the member is entered.

            If formVm.IsMemberALEgroup = True Then
                Dim allALEnamesEmpty = True
                For aleIndex As Integer = 0 To formVm.ALENameList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.ALENameList.Item(aleIndex)) Then allALEnamesEmpty = False
                    'calculated field for 1094c with empty ALEname and EIN
                    If (String.IsNullOrEmpty(formVm.ALENameList.Item(aleIndex)) And Not String.IsNullOrEmpty(formVm.ALEEINList.Item(aleIndex))) _
                        Or (String.IsNullOrEmpty(formVm.ALEEINList.Item(aleIndex)) And Not String.IsNullOrEmpty(formVm.ALENameList.Item(aleIndex))) Then
                        RetErrors.Add("Validation " & (36 + aleIndex) & "EINName", "Line " & (36 + aleIndex) & ": Both Name and EIN are required " &
                                                                               "to fill out an ALE  Member.")
                    End If

                    If Not String.IsNullOrEmpty(formVm.ALEEINList.Item(aleIndex)) _
                    AndAlso Not ValidationTaxId.IsValidTaxId(formVm.ALEEINList.Item(aleIndex), False, False) Then
                        RetErrors.Add("Validation " & (36 + aleIndex) & "SSN", "Line " & (36 + aleIndex) & ": EIN is invalid.")
                    End If
                Next
                ' Only a name clears allALEnamesEmpty, so rows that hold only EINs give both the
                ' per-row error and this one.
                If allALEnamesEmpty Then
                    RetErrors.Add("Validation Line21CheckNoName", "You have line 19 checked and selected 'Yes' on line 21, so you must fill out at " &
                                         "least one ALE Member on lines 36 - 65.")
                End If
            End If

        End If

        'validate if only first name or only last name supplied
        If (String.IsNullOrEmpty(formVm.ProviderContactFirstName.Trim) AndAlso Not String.IsNullOrEmpty(formVm.ProviderContactLastName.Trim)) _
            OrElse
            (Not String.IsNullOrEmpty(formVm.ProviderContactFirstName.Trim) AndAlso String.IsNullOrEmpty(formVm.ProviderContactLastName.Trim)) Then
            ' Only a half-filled pair is reported here; both names blank passes this check,
            ' although the provider completeness rule above already reports blank names once any
            ' provider field is in use.
            RetErrors.Add("Validation ProviderContactName", "The Contact name in Box 15 is required.")
        End If

        ' Trimmed first, so a title of only spaces counts as missing.
        If String.IsNullOrEmpty(formVm.ContactTitle.Trim) Then
            RetErrors.Add("Validation TitleName", "The title in Part II is required.")
        End If

        ' This is the same dictionary that Valid and ValidImport return.
        Return RetErrors
    End Function


    ''' <summary>
    ''' Checks the current recipient through ValidRecipient instead of the payer, then applies the
    ''' same form checks as Valid.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1094Cvm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "1095C")
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
End Namespace
