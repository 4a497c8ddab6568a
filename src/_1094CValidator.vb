Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.Utilities

''' <summary>
''' Needs only a title: it reports an error when the title is empty or only spaces. Title must not
''' be Nothing, because .Trim is called on it first.
''' </summary>
Public Class _1094BValidator
    Inherits ValidatorBase

    Public Function Valid(ByRef Title As String) As Dictionary(Of String, String)
        If String.IsNullOrEmpty(Title.Trim) Then RetErrors.Add("Validation Title", "Title is required.")

        Return RetErrors
    End Function
End Class
''' <summary>
''' Applies the cross-field rules of the printed form to an IrsForm1094CVM. Form line numbers in the
''' messages map to view-model properties, as the messages in ValidForm show.
''' </summary>
Public Class _1094CValidator
    Inherits ValidatorBase

    ''' <summary>
    ''' Used for filing from the payer side: ValidPayer receives the recipient's parent filer and
    ''' the form code "1095C", then the form-level rules run.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1094CVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
        ValidForm(formVm)
        Return RetErrors
    End Function


    Private Function checkBlankPartTwo(ByRef formVm As IrsForm1094CVM) As Boolean
        Dim retVal As Boolean
        retVal = ((formVm.IsMemberALEgroup = False Or formVm.IsMemberALEgroup Is Nothing) And String.IsNullOrEmpty(formVm.TotalFormForALE) And formVm.IsQualifyingOffer = False And formVm.IsSection4980h = False And formVm.Is98percent = False)

        Return retVal
    End Function

    Public Function checkBlankPartThree(ByRef formVm As IrsForm1094CVM) As Boolean
        Dim retVal As Boolean
        ' Part III is blank only when all of its all-months entries are empty or off, and also
        ' every one of the twelve monthly rows is empty.
        retVal = ((formVm.P3AllMonthsEssentitalOffer = False Or formVm.P3AllMonthsEssentitalOffer Is Nothing) And String.IsNullOrEmpty(formVm.P3AllMonthsSection4980hCount) And String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) And formVm.P3AllMonthsAggregatedGroup = False And formVm.P3AllMonthsSection4980hRelief = False)
        If retVal Then
            For i As Integer = 0 To 11
                ' One monthly entry is enough to make the part non-blank. For example, only month
                ' 3 ticked in CheckGroupList gives False.
                If (formVm.CheckEssentialList(i) Or Not String.IsNullOrEmpty(formVm.Section4980HList(i)) Or Not String.IsNullOrEmpty(formVm.TotalALEList(i)) Or formVm.CheckGroupList(i)) Then
                    retVal = False
                End If
            Next
        End If
        Return retVal
    End Function



    ''' <summary>
    ''' Starts as True, so an empty ALENameList counts as blank. Each ALEEINList entry is read at
    ''' the same index as its name, so that list must be at least as long.
    ''' </summary>
    Public Function checkBlankPartFour(ByRef formVm As IrsForm1094CVM) As Boolean
        Dim retVal As Boolean = True
        For i As Integer = 0 To formVm.ALENameList.Count - 1
            If Not String.IsNullOrEmpty(formVm.ALENameList(i)) Or Not String.IsNullOrEmpty(formVm.ALEEINList(i)) Then retVal = False
        Next
        Return retVal
    End Function

    ''' <summary>
    ''' Returns True as soon as any one of the eight provider fields has text. ValidForm uses this
    ''' to apply its all-or-nothing rule.
    ''' </summary>
    Private Function checkProvider(ByRef formVm As IrsForm1094CVM) As Boolean
        Dim retVal As Boolean = False

        If Not String.IsNullOrEmpty(formVm.ProviderName) _
        Or Not String.IsNullOrEmpty(formVm.ProviderEin) _
        Or Not String.IsNullOrEmpty(formVm.ProviderStreet) _
        Or Not String.IsNullOrEmpty(formVm.ProviderCity) _
        Or Not String.IsNullOrEmpty(formVm.ProviderState) _
        Or Not String.IsNullOrEmpty(formVm.ProviderPostal) _
        Or Not String.IsNullOrEmpty(formVm.ProviderContactName) _
        Or Not String.IsNullOrEmpty(formVm.ProviderPhone) Then retVal = True

        Return retVal
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm1094CVM)
        ' The EIN format is checked only when an EIN is present. An empty EIN is handled by the
        ' all-or-nothing provider check below.
        If Not String.IsNullOrEmpty(formVm.ProviderEin) And Not ValidationTaxId.isValidTaxId(formVm.ProviderEin, False) Then RetErrors.Add("Validation SSN", "Line 10 EIN is invalid.")

        If checkProvider(formVm) Then
            ' Once any provider field is filled, each of the eight fields must be non-empty, or a
            ' single combined error is added.
            If String.IsNullOrEmpty(formVm.ProviderName) Or String.IsNullOrEmpty(formVm.ProviderEin) Or String.IsNullOrEmpty(formVm.ProviderStreet) Or String.IsNullOrEmpty(formVm.ProviderCity) Or String.IsNullOrEmpty(formVm.ProviderState) Or String.IsNullOrEmpty(formVm.ProviderPostal) Or String.IsNullOrEmpty(formVm.ProviderContactName) Or String.IsNullOrEmpty(formVm.ProviderPhone) Then
                RetErrors.Add("Validation Pro", "You are using Lines 9-16 and they are all required except for Line 11a.")
            End If
        End If

        Dim zipError As String = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
        If zipError.Length > 0 Then
            ' CheckZipCode returns a message rather than a flag. Only a message beginning with
            ' "Zip" becomes an error here, so other non-empty messages are ignored.
            If zipError.Substring(0, 3) = "Zip" Then
                RetErrors.Add("Validation Zip invalid", "Line 14 ZIP or foreign postal code is invalid.")
            End If
        End If

        Dim postalError As String = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
        If postalError.Length > 0 Then
            ' Postal codes are checked a second time, and only messages beginning with "Post"
            ' count. A separate key lets a ZIP error and a postal error both be recorded.
            If postalError.Substring(0, 4) = "Post" Then
                RetErrors.Add("Validation PostalCode invalid|PostalCode", "Line 14 ZIP or foreign postal code is invalid.")
            End If
        End If
        ' Runs after both code checks, so they see the value as typed. A six-character Postal has
        ' its hyphens removed, and ProviderPostal becomes "Country|Postal". For example, "CA" and
        ' "A1B2C3" give "CA|A1B2C3". This changes the view model itself.
        If formVm.Postal.Length = 6 Then
            formVm.Postal = formVm.Postal.Replace("-", String.Empty)
            formVm.ProviderPostal = IIf(String.IsNullOrEmpty(formVm.Postal.Trim), "", formVm.Country + "|" + formVm.Postal.Trim)
        End If

        If Not formVm.IsAuthoritative Then
            If Not checkBlankPartTwo(formVm) Or Not checkBlankPartThree(formVm) Or Not checkBlankPartFour(formVm) Then
                RetErrors.Add("Validation Line 19", "Parts II, III, and IV cannot be complete unless Line 19 is checked.")
            End If
        End If

        If formVm.IsCorrected And Not formVm.IsAuthoritative Then
            RetErrors.Add("Validation Line 19corrections", "Box 19 must be checked for corrections.")
        End If
        If formVm.IsAuthoritative Then
            Dim essentialCount As Integer = 0
            For i As Integer = 0 To formVm.CheckEssentialList.Count - 1
                ' A month counts when either its Yes or its No flag is set. CheckEssentialListNo
                ' is read at the same index, so it must be as long as CheckEssentialList.
                If formVm.CheckEssentialList(i) = True Or formVm.CheckEssentialListNo(i) = True Then
                    essentialCount += 1
                End If
            Next
            ' Marking no months or all twelve is accepted. Any partial count, such as 5, is an
            ' error.
            Select Case essentialCount
                Case 0
                Case 12
                Case Else
                    RetErrors.Add("Validation line23a", " Please complete lines 23a or 24a-35a.")
            End Select
            If String.IsNullOrEmpty(formVm.TotalFormForALE) Then
                RetErrors.Add("Validation Line 20", " Line 20 is required.")
            End If
            If Not String.IsNullOrEmpty(formVm.P3AllMonthsSection4980hCount) Then
                Dim any4980h = False
                For i As Integer = 0 To formVm.Section4980HList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.Section4980HList(i)) Then any4980h = True
                Next
                If any4980h Then RetErrors.Add("Validation Section4980hCountb", " You are using line 23b and to clear 24b-35b.")
            End If
            If Not String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) Then
                Dim anyMonthlyEssent = False
                For i As Integer = 0 To formVm.TotalALEList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.TotalALEList(i)) Then anyMonthlyEssent = True
                Next
                If anyMonthlyEssent Then RetErrors.Add("Validation Section4980hCountc", " You are using line 23c and to clear 24c-35c.")
            End If
            ' When 23c is empty, a single blank monthly c entry raises the error, so all twelve
            ' months must be filled.
            If String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) And formVm.IsAuthoritative Then
                Dim noMonthlyEssent = False
                For i As Integer = 0 To formVm.TotalALEList.Count - 1
                    If String.IsNullOrEmpty(formVm.TotalALEList(i)) Then noMonthlyEssent = True
                Next
                If noMonthlyEssent Then RetErrors.Add("Validation line23c", " Please complete lines 23c or 24c-35c.")
            End If
            If formVm.Is98percent = False And String.IsNullOrEmpty(formVm.P3AllMonthsSection4980hCount) Then
                Dim any4980h = True
                For i As Integer = 0 To formVm.Section4980HList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.Section4980HList(i)) Then any4980h = False
                Next
                If any4980h Then RetErrors.Add("Validation Line 22d", "You are not using Line 22d and to complete lines 23b or 24b-35b.")
            End If
            If formVm.IsMemberALEgroup = True Then
                If formVm.P3AllMonthsAggregatedGroup = False Then
                    Dim noMonthlyALEgroup = True
                    For i As Integer = 0 To formVm.CheckGroupList.Count - 1
                        If formVm.CheckGroupList(i) Then noMonthlyALEgroup = False
                    Next
                    If noMonthlyALEgroup Then RetErrors.Add("Validation MemberALEgroup_d", "You selected Yes for Line 21 so Line 23d or at least one line from 24d-35d are required.")
                End If
            Else
                If (formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count > 0 _
                    Or formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count > 0) Then
                    RetErrors.Add("Validation MemberALEgroup", "You selected No for Line 21 so clear all Part Ⅳ")
                End If

                Dim anyMonthlyALEgroup = False
                For i As Integer = 0 To formVm.CheckGroupList.Count - 1
                    If formVm.CheckGroupList(i) Then anyMonthlyALEgroup = True
                Next
                If (anyMonthlyALEgroup) Then RetErrors.Add("Validation MemberALEgroupcleard", "You selected No for Line 21 so clear all lines 23d-35d.")
            End If

            ' A blank count is treated as 0. The test is skipped only when both boxes are
            ' blank. For example, C "10" and B "12" is an error, and C blank with B "3"
            ' compares 0 < 3. Non-numeric text is reported as an error.
            Dim lineC = If(String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount), 0, formVm.P3AllMonthsALEmemberCount)
            Dim lineB = If(String.IsNullOrEmpty(formVm.P3AllMonthsSection4980hCount), 0, formVm.P3AllMonthsSection4980hCount)
            Dim countC, countB As Integer
            ' Plain And (not AndAlso) runs both TryParse calls, so countC and countB are always
            ' assigned. A blank box becomes 0, whose text parses as 0.
            Dim numeric = Integer.TryParse(lineC.ToString(), countC) And Integer.TryParse(lineB.ToString(), countB)
            If Not numeric Then
                RetErrors.Add("Validation All Month number", "Line 23:  Part III boxes B and C must be whole numbers.")
            ElseIf Not (String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) And String.IsNullOrEmpty(formVm.P3AllMonthsSection4980hCount)) AndAlso countC < countB Then
                RetErrors.Add("Validation All Month", "Line 23:  Part III box B cannot be larger than box C.")
            End If

            For i As Integer = 0 To 11
                lineC = If(String.IsNullOrEmpty(formVm.TotalALEList(i)), 0, formVm.TotalALEList(i))
                lineB = If(String.IsNullOrEmpty(formVm.Section4980HList(i)), 0, formVm.Section4980HList(i))
                Dim monthC, monthB As Integer
                Dim monthNumeric = Integer.TryParse(lineC.ToString(), monthC) And Integer.TryParse(lineB.ToString(), monthB)
                If Not monthNumeric Then
                    RetErrors.Add("Validation " + (24 + i).ToString() + "MonthNumber", "Line " + (i + 24).ToString() + ":  Part III boxes B and C must be whole numbers.")
                ElseIf Not (String.IsNullOrEmpty(formVm.TotalALEList(i)) And String.IsNullOrEmpty(formVm.Section4980HList(i))) AndAlso monthC < monthB Then
                    RetErrors.Add("Validation " + (24 + i).ToString() + "Month", "Line " + (i + 24).ToString() + ":  Part III box B cannot be larger than box C.")
                End If
            Next
            If formVm.IsMemberALEgroup = True Then
                Dim noNameEin = True
                For i As Integer = 0 To formVm.ALENameList.Count - 1
                    If Not String.IsNullOrEmpty(formVm.ALENameList(i)) Then noNameEin = False
                    If (String.IsNullOrEmpty(formVm.ALENameList(i)) And Not String.IsNullOrEmpty(formVm.ALEEINList(i))) Or (String.IsNullOrEmpty(formVm.ALEEINList(i)) And Not String.IsNullOrEmpty(formVm.ALENameList(i))) Then
                        RetErrors.Add("Validation " + (36 + i).ToString() + "EINName", "Line " + (36 + i).ToString() + ": Both Name and EIN are required to fill out an ALE  Member.")
                    End If
                    If Not String.IsNullOrEmpty(formVm.ALEEINList(i)) AndAlso Not ValidationTaxId.isValidTaxId(formVm.ALEEINList(i), False) Then
                        RetErrors.Add("Validation " + (36 + i).ToString() + "SSN", "Line " + (36 + i).ToString() + ": EIN is invalid.")
                    End If

                Next
                If noNameEin Then RetErrors.Add("Validation Line21CheckNoName", " Line 21 is Yes and Part Ⅳ ALE Members must be filled out.")
            End If
        End If

        If String.IsNullOrEmpty(formVm.ContactTitle.Trim) Then RetErrors.Add("Validation TitleName", " The title in Part II is required.")

        Return RetErrors
    End Function

    ''' <summary>
    ''' Used for imported data: the current recipient is validated instead of the payer, then the
    ''' same form rules run.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1094CVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "1095C")
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
