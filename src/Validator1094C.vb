Public Class Validator1094C
	Inherits ValidatorBase
	''' <summary>
	''' Checks the payer of the current recipient's parent filer, then the form; both steps write
	''' into RetErrors, so the returned dictionary holds errors from both.
	''' </summary>
	Public Function Valid(ByRef formVm As IrsForm1094Cvm) As Dictionary(Of String, String)
		ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "1095C")
		ValidForm(formVm)
		Return RetErrors
	End Function
	Public Function CheckBlankPartTwo(ByRef formVm As IrsForm1094Cvm) As Boolean
		Dim blankPartTwo As Boolean = False
		blankPartTwo = If(Not String.IsNullOrEmpty(formVm.TotalFormForALE), False, If(formVm.IsMemberALEgroup <> True OrElse formVm.IsMemberALEgroup Is Nothing, True, False))
		blankPartTwo = If(blankPartTwo = False, False, If(formVm.IsQualifyingOffer <> True, blankPartTwo, False))
		blankPartTwo = If(blankPartTwo = False, False, If(formVm.IsSection4980H <> True, blankPartTwo, False))
		blankPartTwo = If(blankPartTwo = True, Not formVm.Is98Percent, False)
		Return blankPartTwo
	End Function
	''' <summary>
	''' Part III is blank only when row 23 (a-d and relief) is untouched and none of the 12 monthly
	''' rows has a checkbox or count. Every monthly list must hold at least 12 entries.
	''' </summary>
	Public Function CheckBlankPartThree(ByRef formVm As IrsForm1094Cvm) As Boolean
		Dim blankPartThree As Boolean = If(formVm.P3AllMonthsEssentitalOffer Is Nothing, True, False)
		blankPartThree = If(blankPartThree = False, False, If(String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = False, False, blankPartThree))
		blankPartThree = If(blankPartThree = False, False, If(String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) = False, False, blankPartThree))
		blankPartThree = If(blankPartThree = False, False, If(formVm.P3AllMonthsAggregatedGroup = False, blankPartThree, False))
		blankPartThree = If(blankPartThree = True, formVm.P3AllMonthsSection4980HRelief = False, False)
		If blankPartThree = True Then
			' Indexes 0-11 are the monthly rows 24-35; any filled cell clears the flag, and the
			' loop keeps running after that.
			For index As Integer = 0 To 11
				If formVm.CheckEssentialList(index) Or formVm.CheckEssentialListNo(index) Or Not String.IsNullOrEmpty(formVm.Section4980HList(index)) Or Not String.IsNullOrEmpty(formVm.TotalALEList(index)) Or formVm.CheckGroupList(index) = True Then
					blankPartThree = False
				End If
			Next
			Return blankPartThree
		End If
		Return blankPartThree
	End Function
	''' <summary>
	''' Returns True when every Part IV row has neither name nor EIN, including when the list is
	''' empty; ALEEINList is indexed by ALENameList's count, so it must be at least as long.
	''' </summary>
	Public Function CheckBlankPartFour(ByRef formVm As IrsForm1094Cvm) As Boolean
		Dim blankPartFour As Boolean = True
		For index As Integer = 0 To formVm.ALENameList.Count - 1
			If Not String.IsNullOrEmpty(formVm.ALENameList(index)) Or Not String.IsNullOrEmpty(formVm.ALEEINList(index)) Then
				blankPartFour = False
			End If
		Next
		Return blankPartFour
	End Function
	Private Function checkProvider(ByRef formVm As IrsForm1094Cvm) As Boolean
		Dim isProvider As Boolean = False
		If Not String.IsNullOrEmpty(formVm.ProviderName) Or Not String.IsNullOrEmpty(formVm.ProviderEin) Or Not String.IsNullOrEmpty(formVm.ProviderStreet) Or Not String.IsNullOrEmpty(formVm.ProviderCity) Or Not String.IsNullOrEmpty(formVm.ProviderState) Or Not String.IsNullOrEmpty(formVm.ProviderPostal) Or Not String.IsNullOrEmpty(formVm.ProviderContactFirstName) Or Not String.IsNullOrEmpty(formVm.ProviderContactLastName) Or Not String.IsNullOrEmpty(formVm.ProviderPhone) Then
			isProvider = True
		End If
		Return isProvider
	End Function
	''' <summary>
	''' Declared without a return type, so it returns Object; callers get the same RetErrors
	''' dictionary that Valid and ValidImport return.
	''' </summary>
	Public Function ValidForm(ByRef formVm As IrsForm1094Cvm)
		' The three branches add the same message, so any case other than both names present
		' produces a single error under one key.
		If String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) And Not String.IsNullOrEmpty(formVm.FilerContactLastName.Trim) Then
			RetErrors.Add("Validation ContactName Box7", "The Contact name in Box 7 - First Name and Last Name are required.")
		ElseIf Not String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) And String.IsNullOrEmpty(formVm.FilerContactLastName.Trim) Then
			RetErrors.Add("Validation ContactName Box7", "The Contact name in Box 7 - First Name and Last Name are required.")
		ElseIf String.IsNullOrEmpty(formVm.FilerContactFirstName.Trim) And String.IsNullOrEmpty(formVm.FilerContactLastName.Trim) Then
			RetErrors.Add("Validation ContactName Box7", "The Contact name in Box 7 - First Name and Last Name are required.")
		End If
		If checkProvider(formVm) Then
			' Once any provider field is used, every one of them must be filled; one generic error
			' covers whichever are missing.
			If String.IsNullOrEmpty(formVm.ProviderName) Or String.IsNullOrEmpty(formVm.ProviderEin) Or String.IsNullOrEmpty(formVm.ProviderStreet) Or String.IsNullOrEmpty(formVm.ProviderCity) Or String.IsNullOrEmpty(formVm.ProviderState) Or String.IsNullOrEmpty(formVm.ProviderPostal) Or String.IsNullOrEmpty(formVm.ProviderContactFirstName) Or String.IsNullOrEmpty(formVm.ProviderContactLastName) Or String.IsNullOrEmpty(formVm.ProviderPhone) Then
				RetErrors.Add("Validation Provider", "You are using Lines 9-16 and they are all required.")
			End If
		End If
		' Each pattern ends in "*", so an empty value passes; the format checks below only reject
		' characters and leave presence to the checks above.
		If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderName, "(^[a-zA-Z0-9' '\-\.\(\&\)]*$)") = False Then
			RetErrors.Add("Validation EmployerName", "Name of Designated Government Entity may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
		End If
		' The EIN is validated only when one is entered, so an empty EIN is reported only through
		' the all-or-nothing check.
		If (Not (String.IsNullOrEmpty(formVm.ProviderEin))) And Not ValidationTaxId.IsValidTaxId(formVm.ProviderEin, False, False) Then
			RetErrors.Add("Validation Provider EIN", "Line 10 EIN is invalid.")
		End If
		If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderStreet, "(^[a-zA-Z0-9 \-]*$)") = False Then
			RetErrors.Add("Validation ProviderStreet", "Street name may only contain A-Z, 0-9, and hyphens.")
		End If
		If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderCity, "(^[a-zA-Z0-9 \-]*$)") = False Then
			RetErrors.Add("Validation ProviderCity", "City name may only contain A-Z, 0-9, and hyphens.")
		End If
		If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderState, "(^[a-zA-Z \-]*$)") = False Then
			RetErrors.Add("Validation ProviderState", "State or province name may only contain A-Z and hyphens.")
		End If
		' Check Zip
		Dim errMessage As String = ExcelUtil.CheckZipCode(formVm.Country, formVm.Postal)
		If errMessage.Length > 0 AndAlso errMessage.Substring(0, 3) = "Zip" Then
			RetErrors.Add("Validation Zip invalid", "Line 14 ZIP or foreign postal code is invalid.")
		End If
		errMessage = ExcelUtil.CheckPostalCode(formVm.Country, formVm.Postal)
		If errMessage.Length > 0 AndAlso errMessage.Substring(0, 4) = "Post" Then
			RetErrors.Add("Validation PostalCode invalid|PostalCode", "Line 14 ZIP or foreign postal code is invalid.")
		End If
		' A six-character code loses its hyphen and is stored back as "Country|code"; for example
		' "123-45" becomes "12345" and ProviderPostal becomes Country & "|12345". If the trimmed
		' code is empty, ProviderPostal is set to "".
		If formVm.Postal.Length = 6 Then
			formVm.Postal = formVm.Postal.Replace("-", String.Empty)
			formVm.ProviderPostal = IIf(String.IsNullOrEmpty(formVm.Postal.Trim), "", formVm.Country + "|" + formVm.Postal.Trim)
		End If
		' Error only when exactly one of first or last name is given; when both or neither are
		' given, the character checks run, and empty names pass them.
		If (String.IsNullOrEmpty(formVm.ProviderContactFirstName.Trim) And Not String.IsNullOrEmpty(formVm.ProviderContactLastName.Trim)) OrElse (Not String.IsNullOrEmpty(formVm.ProviderContactFirstName.Trim) And String.IsNullOrEmpty(formVm.ProviderContactLastName.Trim)) Then
			RetErrors.Add("Validation ContactName Box15", "The Contact name in Box 15 - First Name and Last Name are required.")
		Else
			If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderContactFirstName, "(^[a-zA-Z0-9' '\-\(\&\)]*$)") = False Then
				RetErrors.Add("Validation contact first", "Contact first name may only contain A-Z, 0-9, hyphens, and apostrophes.")
			End If
			If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderContactMidname, "(^[a-zA-Z]*$)") = False Then
				RetErrors.Add("Validation contact middle", "Contact middle name may only contain A-Z.")
			End If
			If System.Text.RegularExpressions.Regex.IsMatch(formVm.ProviderContactLastName, "(^[a-zA-Z0-9' '\-\(\&\)]*$)") = False Then
				RetErrors.Add("Validation contact last", "Contact last name may only contain A-Z, 0-9, hyphens, and apostrophes.")
			End If
		End If
		If formVm.IsAuthoritative = False Then
			' Or evaluates all three checks; if Box 19 is unchecked, filling anything in Parts II,
			' III or IV is an error.
			If Not CheckBlankPartTwo(formVm) Or Not CheckBlankPartThree(formVm) Or Not CheckBlankPartFour(formVm) Then
				RetErrors.Add("Validation Line 19", "Parts II, III, and IV cannot be completed unless Box 19 is checked.")
			End If
		End If
		If formVm.IsCorrected = True And formVm.IsAuthoritative = False Then
			RetErrors.Add("Validation Line 19corrections", "You must check Authoritative Transmittal to file a corrected 1094-C form.")
		End If
		If formVm.IsAuthoritative = True Then
			Dim countEssential As Integer = 0
			' Counts months where either the Yes or the No box of column (a) is ticked;
			' CheckEssentialListNo must be at least as long as CheckEssentialList.
			For i As Integer = 0 To (formVm.CheckEssentialList.Count - 1)
				If formVm.CheckEssentialList(i) Or formVm.CheckEssentialListNo(i) Then
					countEssential += 1
				End If
			Next
			' Part II
			If String.IsNullOrEmpty(formVm.TotalFormForALE) Then
				RetErrors.Add("Validation Line 20", "Box 20 total number of forms 1095-C filed is required if you have checked Box 19.")
			End If
			If formVm.P3AllMonthsEssentitalOffer IsNot Nothing Then
				Select Case countEssential
					Case 0
					Case 12
					Case Else
						RetErrors.Add("Validation Line23a", "Please complete Line 23a or 24a-35a.")
				End Select
			ElseIf formVm.P3AllMonthsEssentitalOffer Is Nothing AndAlso countEssential = 0 Then
				RetErrors.Add("Validation Line23a", "Please complete Line 23a or 24a-35a.")
			End If
			If CheckBlankPartThree(formVm) Then
				RetErrors.Add("Validation Part III", "Complete either row 23 'All 12 Months' or at least one of rows 24 to 35 in Part III if you have checked Box 19.")
			End If

			' Here the flag is set when any of 24b-35b is filled, which conflicts with using 23b.
			If String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = False Then
				Dim BlankPartThree As Boolean = False
				For i As Integer = 0 To (formVm.Section4980HList.Count - 1)
					If String.IsNullOrEmpty(formVm.Section4980HList(i)) = False Then
						BlankPartThree = True
					End If
				Next
				If BlankPartThree = True Then
					RetErrors.Add("Validation Section4980hCountb", "You are using Line 23b and must clear 24b-35b.")
				End If
			End If
			If String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) = False Then
				Dim BlankPartThree As Boolean = False
				For i As Integer = 0 To (formVm.TotalALEList.Count - 1)
					If String.IsNullOrEmpty(formVm.TotalALEList(i)) = False Then
						BlankPartThree = True
					End If
				Next
				If BlankPartThree = True Then
					RetErrors.Add("Validation Section4980hCountc", "You are using Line 23c and must clear 24c-35c.")
				End If
			End If
			' With 23c empty, any empty month among 24c-35c raises the error, so all 12 monthly
			' counts are needed.
			If String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) = True And formVm.IsAuthoritative = True Then
				Dim BlankPartThree As Boolean = False
				For i As Integer = 0 To (formVm.TotalALEList.Count - 1)
					If String.IsNullOrEmpty(formVm.TotalALEList(i)) = True Then
						BlankPartThree = True
					End If
				Next
				If BlankPartThree = True Then
					RetErrors.Add("Validation line23c", "Please complete Line 23c or 24c-35c.")
				End If

			End If
			' Without the 98% method, column b needs 23b or at least one month; with it, 23b and
			' every monthly b cell must be empty.
			If formVm.Is98Percent = False Then
				If String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = True Then
					Dim BlankPartThree As Boolean = True
					For i As Integer = 0 To (formVm.Section4980HList.Count - 1)
						If Not String.IsNullOrEmpty(formVm.Section4980HList(i)) = True Then
							BlankPartThree = False
						End If
					Next
					If BlankPartThree = True Then
						RetErrors.Add("Validation Line 22d", "You are not using Line 22d. Please complete Line 23b or 24b-35b.")
					End If
				End If
			Else
				If String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = True Then
					Dim BlankPartThree As Boolean = True
					For i As Integer = 0 To (formVm.Section4980HList.Count - 1)
						If Not String.IsNullOrEmpty(formVm.Section4980HList(i)) = True Then
							BlankPartThree = False
						End If
					Next
					If BlankPartThree = False Then
						RetErrors.Add("Validation Line 22d", "You selected d (98% Offer Method) for Line 22, therefore, column b in Part III must be blank.")
					End If
				Else
					RetErrors.Add("Validation Line 22d", "You selected d (98% Offer Method) for Line 22, therefore, column b in Part III must be blank.")
				End If
			End If
			' Column (d) counts as used when 23d is checked or any monthly (d) box is ticked. Each
			' branch below writes the same key through the indexer, so a later branch overwrites
			' an earlier one instead of throwing on a duplicate key.
			If formVm.IsMemberALEgroup = True Then
				Dim isAleMemberD As Boolean = False
				If formVm.P3AllMonthsAggregatedGroup = False Then
					For i As Integer = 0 To (formVm.CheckGroupList.Count - 1)
						If formVm.CheckGroupList(i) = True Then
							isAleMemberD = True
						End If

					Next
				Else
					isAleMemberD = True
				End If
				If isAleMemberD = True Then
					' Requires at least one ALE name and at least one EIN somewhere in Part IV;
					' they need not be on the same row.
					If formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count > 0 AndAlso
							formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count > 0 Then
					Else
						RetErrors("Validation MemberALEgroup_d") = "Part III column (d) and Part IV are required when Yes is selected in Line 21."
					End If
				ElseIf isAleMemberD = False Then
					If formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count <= 0 AndAlso
							formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count <= 0 Then
					Else
						RetErrors("Validation MemberALEgroup_d") = "Part III column (d) and Part IV are required when Yes is selected in Line 21."
					End If
				End If
				If isAleMemberD = False Then
					If formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count > 0 AndAlso
						   formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count > 0 Then
					Else
						RetErrors("Validation MemberALEgroup_d") = "Part III column (d) and Part IV are required when Yes is selected in Line 21."
					End If
				End If
			ElseIf formVm.IsMemberALEgroup <> True Then
				Dim isAleMemberD As Boolean = False
				For i As Integer = 0 To (formVm.CheckGroupList.Count - 1)
					If formVm.CheckGroupList(i) = True Then
						isAleMemberD = True
					End If
				Next
				If formVm.P3AllMonthsAggregatedGroup = True Then
					isAleMemberD = True
				End If
				If isAleMemberD = True OrElse (formVm.ALENameList.Where(Function(aleName) Not String.IsNullOrEmpty(aleName)).Count > 0) Or formVm.ALEEINList.Where(Function(aleEin) Not String.IsNullOrEmpty(aleEin)).Count > 0 Then
					RetErrors.Add("Validation MemberALEgroup", "You selected No for Line 21 so clear all lines 23d-35d and Part IV.")
				End If
			Else
				If formVm.IsMemberALEgroup Is Nothing Then
					RetErrors.Add("Validation Line 21", "Line 21 is required, at least one option must be selected.")
				End If
			End If
			If formVm.Is98Percent = False Then
				' Empty counts default to 0 before parsing, so the check runs when either box
				' is filled; for example, 23c "40" and 23b "45" fails. Non-numeric text is
				' reported as an error.
				Dim aleCount As Object = If(String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) = True, 0, formVm.P3AllMonthsALEmemberCount)
				Dim empCount As Object = If(String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = True, 0, formVm.P3AllMonthsSection4980HCount)
				' countC and countB are reused by the monthly loop and overwritten on each parse;
				' "And" runs both TryParse calls even when the first fails.
				Dim countC, countB As Integer
				If (String.IsNullOrEmpty(formVm.P3AllMonthsALEmemberCount) = True And String.IsNullOrEmpty(formVm.P3AllMonthsSection4980HCount) = True) = False Then
					If Not (Int32.TryParse(aleCount.ToString(), countC) And Int32.TryParse(empCount.ToString(), countB)) Then
						RetErrors.Add("Validation All Month number", "Line 23:  Part III boxes B and C must be whole numbers.")
					ElseIf countC < countB Then
						RetErrors.Add("Validation All Month", "Line 23:  Part III box B cannot be larger than box C.")
					End If
				End If
				For index As Integer = 0 To 11
					Dim aleCountMonth As Object = If(String.IsNullOrEmpty(formVm.TotalALEList(index)) = True, 0, formVm.TotalALEList(index))
					Dim empCountMonth As Object = If(String.IsNullOrEmpty(formVm.Section4980HList(index)) = True, 0, formVm.Section4980HList(index))
					If (String.IsNullOrEmpty(formVm.TotalALEList(index)) = True And String.IsNullOrEmpty(formVm.Section4980HList(index)) = True) = False Then
						If Not (Int32.TryParse(aleCountMonth.ToString(), countC) And Int32.TryParse(empCountMonth.ToString(), countB)) Then
							RetErrors.Add("Validation " & 24 + index & "MonthNumber", "Line " & index + 24 & ":  Part III boxes B and C must be whole numbers.")
						ElseIf countC < countB Then
							RetErrors.Add("Validation " & 24 + index & "Month", "Line " & index + 24 & ":  Part III box B cannot be larger than box C.")
						End If
					End If
				Next
			End If
			If formVm.IsMemberALEgroup = True Then
				Dim blankPartFour As Boolean = True
				For index As Integer = 0 To (formVm.ALENameList.Count - 1)
					If Not String.IsNullOrEmpty(formVm.ALENameList(index)) Then
						blankPartFour = False
					End If
					If (String.IsNullOrEmpty(formVm.ALENameList(index)) = True And String.IsNullOrEmpty(formVm.ALEEINList(index)) = False) Or (String.IsNullOrEmpty(formVm.ALEEINList(index)) = True And String.IsNullOrEmpty(formVm.ALENameList(index)) = False) Then
						RetErrors.Add("Validation " & index + 36 & "EINName", "Line " & index + 36 & ":  Both Name and EIN are required to fill out an ALE Member.")
					End If
					If (Not (String.IsNullOrEmpty(formVm.ALEEINList(index)))) Then
						If Not ValidationTaxId.IsValidTaxId(formVm.ALEEINList(index), False, False) Then
							RetErrors.Add("Validation " & index + 36 & "SSN", "Line " & index + 36 & ":  EIN is invalid.")
						End If
					End If
				Next
			End If
		End If
		' The title is required whether or not Box 19 is checked.
		If (String.IsNullOrEmpty(formVm.ContactTitle.Trim)) Then
			RetErrors.Add("Validation TitleName", "The title in Part II is required.")
		End If

		Return RetErrors
	End Function
	''' <summary>
	''' Same as Valid, except the first step checks the current recipient itself rather than its
	''' parent filer's payer.
	''' </summary>
	Public Function ValidImport(ByRef formVm As IrsForm1094Cvm) As Dictionary(Of String, String)
		ValidRecipient(formVm.CurrRecipientVm, "1095C")
		ValidForm(formVm)
		Return RetErrors
	End Function
End Class
