' Validates a 1099-S form view model and collects error messages in the inherited RetErrors
' dictionary. Each key is a label and a field id joined by a pipe, such as "…|f2a". Valid checks
' the payer, then the recipient, then the form; ValidImport skips the payer check. ValidForm first
' writes back the normalized values for boxes 2a-2c, 3 and 4. SharedValidations then runs
' cross-field rules on those values: closing date, proceeds totals, box 3 length, the box 6 check
' box and the digital asset boxes 8a-8d.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ImportExport
Imports LanraNix.TaxSoftware.Utilities
Imports TaxSoftware.Library

Public Class Validator1099S
	Inherits ValidatorBase

	Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Payer, recipient and form checks all write into the same RetErrors, so the returned
	''' dictionary holds messages from every stage.
	''' </summary>
	Public Function Valid(ByRef formVm As IrsForm1099Svm) As Dictionary(Of String, String)

		ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Validate the recipient form Vm
		Call ValidForm(formVm)

		Return RetErrors
	End Function
	''' <summary>
	''' Each box is replaced by what its check returns, so SharedValidations and the caller both see
	''' the normalized strings. Moving SharedValidations above these assignments would test the raw
	''' input instead.
	''' </summary>
	Public Sub ValidForm(ByRef formVm As IrsForm1099Svm)

		formVm.AmtGrossProceeds = CheckAmtField(formVm.AmtGrossProceeds, "f2a", True, "")
		formVm.AmtCashProceeds = CheckAmtField(formVm.AmtCashProceeds, "f2b", True, "")
		formVm.AmtDigitalProceeds = CheckAmtField(formVm.AmtDigitalProceeds, "f2c", True, "")
		formVm.Description1 = CheckStringField36Chars(formVm.Description1, "f3_Line1")
		formVm.Description2 = CheckStringField36Chars(formVm.Description2, "f3_Line2")
		formVm.Description3 = CheckStringField36Chars(formVm.Description3, "f3_Line3")
		formVm.AmtRealEstateTax = CheckAmtField(formVm.AmtRealEstateTax, "f4", formVm.IsCorrected, "")

		SharedValidations(formVm)

	End Sub
	''' <summary>
	''' RetErrors.Add throws if its key is already present, so Adds that share a key sit on mutually
	''' exclusive branches. Indexer assignments overwrite any earlier entry instead.
	''' </summary>
	Private Sub SharedValidations(ByRef formVm As IrsForm1099Svm)
		Dim DateSoldOK As Boolean = False
		Dim AssetDateOK As Boolean = False
		Dim dateMin As Date = Date.Parse(FirstDayOf1800)
		Dim dateMax As Date = Date.Parse(LastDayOfTaxYear)
		Const AllowCharsInBox3 As Integer = 108
		Dim DtDate As Date
		'Verify Account Number for Valid Characters (allowed Alpha Numeric Value including hyphens and spaces)
		If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
			Dim AccountValidate = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId,
												 formVm.CurrRecipientVm.TaxIdFormatted, "1099-S")
			' IsAcctNumberValid returns "Valid" or a message, and that message becomes the error
			' text.
			If AccountValidate <> "Valid" Then
				RetErrors("Valid accountNumber|raccountno") = AccountValidate
			End If
		End If

		'Box 1: Date of Closing 
		If Not String.IsNullOrEmpty(formVm.ClosingDate) Then
			' The length test rejects short forms that TryParse accepts. For example, "1/1/26" has
			' 6 characters and fails even though it parses.
			If Not Date.TryParse(formVm.ClosingDate, DtDate) OrElse formVm.ClosingDate.Length < 8 Then
				RetErrors.Add("Validation Box 1|f1_date", "Invalid date format in Box 1.")
			ElseIf DtDate > dateMax OrElse DtDate < dateMin Then
				RetErrors.Add("Validation Box 1 Date|f1_date", "Please enter a date between 1/1/1800 and 12/31/2026 in Box 1.")
			Else
				' DateSoldOK is set only for a parsed, in-range closing date, and it gates the
				' comparison with box 8d at the end.
				DateSoldOK = True
			End If
		Else
			' A blank closing date gets the same key and message as an out-of-range date.
			RetErrors.Add("Validation Box 1 Date|f1_date", "Please enter a date between 1/1/1800 and 12/31/2026 in Box 1.")
		End If

		'Box 2A: Gross Proceeds 
		If String.IsNullOrWhiteSpace(formVm.AmtGrossProceeds) Then
			If formVm.IsCorrected = False Then
				RetErrors.Add("Valid no amount Box 2a|f2a", "Box 2a is required. Zero is allowed.")
			Else
				RetErrors.Add("Valid no amount Box 2a|f2a", "Box 2a is required.")
			End If
		End If

		'Box 3: Address or Description
		If String.IsNullOrWhiteSpace(formVm.Description1) _
			AndAlso String.IsNullOrWhiteSpace(formVm.Description2) _
			AndAlso String.IsNullOrWhiteSpace(formVm.Description3) Then
			RetErrors.Add("Valid not full description Box 3|f3_Line1", "Box 3 is required.")
		End If
		' Len treats Nothing as 0, so blank lines add nothing. Lines of 36, 36 and 37 characters
		' total 109 and fail.
		If Len(formVm.Description1) + Len(formVm.Description2) + Len(formVm.Description3) > AllowCharsInBox3 Then
			RetErrors("Validation Box 3 max allowed|f3_Line2") = "The maximum characters allowed in Box 3 is 108 characters."
		End If

		'Box 6: True check box
		If (formVm.IsCorrected = False AndAlso Not String.IsNullOrWhiteSpace(formVm.AmtGrossProceeds) AndAlso
		   IsValidIrsAmount(formVm.AmtGrossProceeds, "") _
		   AndAlso Val(formVm.AmtGrossProceeds) = 0) Then
			' IsServices is a string, and only "False" or "0" count as unchecked here.
			If formVm.IsServices = "False" OrElse formVm.IsServices = "0" Then
				RetErrors.Add("Valid not services|f6_bit", "If you enter a zero in Box 2a, then Box 6 must be checked.")
			End If
		End If

		'Validations relating to Box 2, 8a, 8b, 8c and 8d
		Dim SumBox2bc As Decimal
		SumBox2bc = 0
		' AndAlso binds tighter than OrElse, so the sum is taken when either 2b or 2c is a valid
		' non-blank amount. Val turns a blank box into 0, so 2b "300" with 2c blank sums to 300.
		If Not String.IsNullOrWhiteSpace(formVm.AmtCashProceeds) AndAlso IsValidIrsAmount(formVm.AmtCashProceeds, "") OrElse
						Not String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) AndAlso IsValidIrsAmount(formVm.AmtDigitalProceeds, "") Then
			SumBox2bc = CDec(Val(formVm.AmtCashProceeds)) + CDec(Val(formVm.AmtDigitalProceeds))
		End If

		'If Box2a has a value, Box2a must be equal to the sum of Box2b + Box2c
		If Not String.IsNullOrWhiteSpace(formVm.AmtGrossProceeds) AndAlso
		   IsValidIrsAmount(formVm.AmtGrossProceeds, "") AndAlso
		   CDec(Val(formVm.AmtGrossProceeds)) <> SumBox2bc Then
			' When neither 2b nor 2c is valid, the sum stays 0. So 2a of 500 with both blank fails
			' here, while 2a of 0 passes.
			RetErrors.Add("Valid not equal proceeds|f2b", "Total of Boxes 2b + 2c must be equal to Box 2a.")
		End If

		' The flag becomes true only when 8a, 8b and 8c are all non-blank; 8d plays no part in it.
		Dim AllBox8doesHaveValues As Boolean
		AllBox8doesHaveValues = False

		'All Boxes 8 elements must be either blank or filled out regardless of whether the form is corrected
		If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetCode) AndAlso Not String.IsNullOrWhiteSpace(formVm.DigitalAssetName) AndAlso
		   Not String.IsNullOrWhiteSpace(formVm.DigitalAssetNumber) Then
			AllBox8doesHaveValues = True
		End If

		' Original forms need 8a-8c only when 2c is above zero. Corrected forms need them whenever
		' 2c is a valid amount, zero included.
		If Not String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) AndAlso IsValidIrsAmount(formVm.AmtDigitalProceeds, "") Then
			If formVm.IsCorrected = False Then
				If Val(formVm.AmtDigitalProceeds) > 0 Then
					If AllBox8doesHaveValues = False Then
						RetErrors.Add("Valid boxes 8abc are not complete|f8a", "Boxes 8a-8c must be completed when Box 2c is greater than zero.")
					End If
				End If
			ElseIf AllBox8doesHaveValues = False Then
				RetErrors.Add("Valid boxes 8abc are not complete|f8a", "Boxes 8a-8c must be completed when Box 2c has a value.")
			End If
		End If

		' On original forms, any filled box among 8a-8d requires 2c to be a positive amount. A
		' non-blank 2c that fails IsValidIrsAmount raises nothing here. Corrected forms only
		' require 2c to be non-blank.
		If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetCode) OrElse
			   Not String.IsNullOrWhiteSpace(formVm.DigitalAssetName) OrElse
			   Not String.IsNullOrWhiteSpace(formVm.DigitalAssetNumber) OrElse
			   Not String.IsNullOrWhiteSpace(formVm.DigitalAssetDate) Then

			If formVm.IsCorrected = False Then
				If String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) OrElse (IsValidIrsAmount(formVm.AmtDigitalProceeds, "") _
					AndAlso Val(formVm.AmtDigitalProceeds) = 0) Then

					RetErrors.Add("Valid box 8 are not blank|f8b", "Boxes 8a-8d must be blank when Box 2c is blank or zero.")
				End If
			Else 'Corrected Form
				If String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) Then
					RetErrors.Add("Valid box 8 are not blank|f8b", "Boxes 8a-8d must be blank when Box 2c is blank.")
				End If
			End If
		End If

		If String.IsNullOrWhiteSpace(formVm.DigitalAssetCode) OrElse
			 String.IsNullOrWhiteSpace(formVm.DigitalAssetName) OrElse
			 String.IsNullOrWhiteSpace(formVm.DigitalAssetNumber) Then

			' 8d alone, or 8d with only some of 8a-8c, fails. 8a-8c without 8d is accepted.
			If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetDate) Then
				RetErrors.Add("Valid box 8d is not blank|f8c", "Boxes 8a-8c are all required when Box 8d is not blank.")
			End If
		End If

		'Box 8a Digital Asset Code
		If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetCode) Then
			If Not CheckAlphaNumeric(formVm.DigitalAssetCode) Then
				RetErrors.Add("Validation Box 8a|f8a", "Box 8a has an invalid value.")
			ElseIf formVm.DigitalAssetCode.Length <> 9 Then

				RetErrors.Add("Validation Box 8a|f8a", "Box 8a can only be exactly 9 alphanumeric characters.")
			ElseIf System.Text.RegularExpressions.Regex.IsMatch(formVm.DigitalAssetCode, "^([a-zA-Z0-8])\1{8}$") Then

				' The pattern matches nine copies of one character from a-z, A-Z or 0-8. So
				' "AAAAAAAAA" and "000000000" fail, while "999999999" passes because 9 is outside
				' the class.
				RetErrors.Add("Validation Box 8a|f8a", "Enter a valid Code for Box 8a Digital Asset. '999999999' is accepted for a digital asset not registered with DTIF.")

			End If
		End If

		'Box 8b Digital Asset Name
		If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetName) Then
			If formVm.DigitalAssetName.Length > 35 Then
				RetErrors.Add("Validation Box 8b|f8b", "Box 8b is limited to 35 characters.")
			End If
		End If

		'Box 8c Digital Asset Number of Units
		Dim digitalAssetNumberPattern As String = "^[+]?[0-9]{0,32}([.][0-9]{0,10})?$"
		If Not String.IsNullOrWhiteSpace(formVm.DigitalAssetNumber) Then
			' IsNumeric runs first, so text gets the generic message. The pattern then allows an
			' optional plus, up to 32 integer digits and up to 10 decimals, so "-1" passes
			' IsNumeric but fails the pattern, while "12.5" passes both.
			If Not IsNumeric(formVm.DigitalAssetNumber) Then
				RetErrors.Add("Validation Box 8c|f8c", "Box 8c has an invalid value.")

			ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(formVm.DigitalAssetNumber, digitalAssetNumberPattern) Then

				RetErrors.Add("Validation Box 8c|f8c", "Box 8c cannot have more than 32 numbers before the decimal point and more than 10 decimals.")

			Else
				' This check needs 2c above zero and the corrected check below needs 2c equal to
				' zero, so at most one Add runs for the shared key.
				If Val(formVm.DigitalAssetNumber) = 0 AndAlso IsValidIrsAmount(formVm.AmtDigitalProceeds, "") _
								AndAlso Val(formVm.AmtDigitalProceeds) > 0 Then
					RetErrors.Add("Validation Box 8c|f8c", "Box 8c must be greater than zero when Box 2c has an amount greater than zero.")
				End If

				If (formVm.IsCorrected AndAlso Not String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) AndAlso IsValidIrsAmount(formVm.AmtDigitalProceeds, "")) Then
					If (Val(formVm.AmtDigitalProceeds) = 0 AndAlso Val(formVm.DigitalAssetNumber) > 0) Then
						RetErrors.Add("Validation Box 8c|f8c", "Box 8c must be zero when amount in Box 2c has a value of zero.")

					End If
				End If
			End If
		Else
			'When box 2c is zeroed out of - Box8c should be mandatory field
			If (formVm.IsCorrected AndAlso Not String.IsNullOrWhiteSpace(formVm.AmtDigitalProceeds) AndAlso IsValidIrsAmount(formVm.AmtDigitalProceeds, "")) Then
				' On a corrected form, a blank 8c with a valid zero 2c raises the same message as
				' a positive 8c. So 8c must be entered as zero.
				If (Val(formVm.AmtDigitalProceeds) = 0) Then
					RetErrors.Add("Validation Box 8c|f8c", "Box 8c must be zero when amount in Box 2c has a value of zero.")
				End If
			End If
		End If

		If Not String.IsNullOrEmpty(formVm.DigitalAssetDate) Then
			If Not Date.TryParse(formVm.DigitalAssetDate, DtDate) Then
				RetErrors.Add("Validation Box 8d Date|f8d_date", "Invalid date format in Box 8d.")
			ElseIf CDate(formVm.DigitalAssetDate).Year <> BaseVm.SoftwareTaxYear Then
				RetErrors.Add("Validation Box 8d Date|f8d_date", "If entered, Box 8d Date must be between 1/1/2026 and 12/31/2026.")
			Else
				AssetDateOK = True
			End If
		End If

		' Both flags are required, so the comparison runs only on dates that already parsed and
		' passed their own checks. A closing date earlier than the 8d date fails, and the same day
		' passes.
		If DateSoldOK = True AndAlso AssetDateOK = True Then
			If Convert.ToDateTime(formVm.ClosingDate) < Convert.ToDateTime(formVm.DigitalAssetDate) Then
				RetErrors.Add("Validation comparing Dates|f8d_date", "The date entered in Box 8d (Digital asset date) cannot be after the Date of closing in Box 1.")
			End If
		End If

	End Sub
	Private Sub OriginalValidations(ByRef formVm As IrsForm1099Svm)

		'none

	End Sub
	Private Sub CorrectedValidations(ByRef formVm As IrsForm1099Svm)

		'none

	End Sub

	''' <summary>
	''' Follows the same flow as Valid but without the payer check.
	''' </summary>
	Public Function ValidImport(ByRef formVm As IrsForm1099Svm) As Dictionary(Of String, String)

		ValidRecipient(formVm.CurrRecipientVm, Nothing)

		'Validate the recipient form Vm
		Call ValidForm(formVm)

		Return RetErrors
	End Function

End Class
