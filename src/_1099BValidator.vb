' Checks one 1099-B form view model and collects errors in the inherited RetErrors dictionary,
' each keyed by a label and a field id joined with "|". Valid runs the payer, recipient and form
' checks in that order, while ValidImport skips the payer check. ValidForm first writes each box
' back through the base Check* helpers, so later rules see what those helpers return. It then
' checks the Form 8949 code against _99BCodesEnum, looks up both states with the GetState stored
' procedure, and applies cross-box rules and date format and range checks. ValidForm has no early
' return, so every rule adds its own entry.
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.TaxSoftware.Enums
Imports System.Configuration
Imports LanraNix.Utilities.DBUtils
Imports System.Data.SqlClient
Public Class _1099BValidator
    Inherits Validation.ValidatorBase
    ''' <summary>
    ''' Full check for a form entered directly: the payer (taken from the recipient's parent filer),
    ''' then the recipient, then the form fields, all filling the inherited RetErrors that is
    ''' returned.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099BVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Each box is replaced with the value its Check* helper returns, so the rules below test that
    ''' result rather than the raw input. The amount boxes here pass False as the third argument
    ''' whatever IsCorrected is.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1099BVM) As Dictionary(Of String, String)
        formVm.PropertyDescription = CheckStringField(formVm.PropertyDescription, "f1a")
        formVm.AmtProceeds = CheckAmtField(formVm.AmtProceeds, "f1d", False)
        formVm.AmtCost = CheckAmtField(formVm.AmtCost, "f1e", False)
        formVm.AmtMarketDiscount = CheckAmtField(formVm.AmtMarketDiscount, "f1f", False)
        formVm.AmtWashSales = CheckAmtField(formVm.AmtWashSales, "f1g", False)
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "f4", False)
        formVm.AmtCurrentClosedContract = CheckAmtField(formVm.AmtCurrentClosedContract, "f8", False)
        formVm.AmtPriorOpenContract = CheckAmtField(formVm.AmtPriorOpenContract, "f9", False)
        formVm.AmtCurrentOpenContract = CheckAmtField(formVm.AmtCurrentOpenContract, "f10", False)
        formVm.AmtAggregateProfit = CheckAmtField(formVm.AmtAggregateProfit, "f11", False)
        formVm.AmtBartering = CheckAmtField(formVm.AmtBartering, "f13", False)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", False)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", False)
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "f15a")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "f15b")
        ' Uppercased before the membership test so that a lowercase code can match an enum name.
        formVm.FORM8949Code = formVm.FORM8949Code.ToUpper()
        ' This suffix is appended only to the "at least one amount" message below, so a corrected
        ' form's message also mentions all-zero boxes.
        Dim isCorrectedMessage As String = String.Empty
        If formVm.IsCorrected = True Then
            isCorrectedMessage = " or all amount boxes should be zero"
        End If

        ' Builds the allowed codes from enum member names, with the member whose value is 0 stored
        ' as an empty string. A blank code therefore passes, and any other code must equal a
        ' member name after uppercasing.
        Dim enumInfo As Array = [Enum].GetValues(GetType(_99BCodesEnum))
        Dim strEnumCodes As New List(Of String)
        For Each enumValue As _99BCodesEnum In enumInfo
            If enumValue = 0 Then
                strEnumCodes.Add("")
            Else
                strEnumCodes.Add(enumValue.ToString())
            End If
        Next
        ' Any exception raised during the test is reported as the same invalid-code error instead
        ' of propagating.
        Try
            If Not strEnumCodes.Contains(formVm.FORM8949Code.ToUpper()) Then
                RetErrors.Add("Validation FORM8949Code" & "|" & "f8949", "Applicable check box on Form 8949 is invalid.")
            End If
        Catch ex As Exception
            RetErrors.Add("Validation FORM8949Code" & "|" & "f8949", "Applicable check box on Form 8949 is invalid.")
        End Try

        ' Each state code is looked up separately with GetState on the TaxSoftwareConnection
        ' connection string. An empty first result table marks that code as unknown.
        Dim prmStateArray(1) As SqlParameter
        prmStateArray(0) = New SqlParameter("@StateCode", formVm.State1.ToUpper())
        Dim DS As DataSet = ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", prmStateArray)


        Dim prmStateArray2(1) As SqlParameter
        prmStateArray2(0) = New SqlParameter("@StateCode", formVm.State2.ToUpper())
        Dim DS2 As DataSet = ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", prmStateArray2)

        ' A state is reported only when its lookup returned no rows and the state field is
        ' nonblank, so an empty State1 or State2 adds no error here. VB's And evaluates both
        ' sides.
        If Not (DS.Tables(0) Is Nothing And DS2.Tables(0) Is Nothing) Then
            If DS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State" & "|" & "f14a", "State '" & formVm.State1 & "' is invalid.")
            End If

            If DS2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State" & "|" & "f14b", "State '" & formVm.State2 & "' is invalid.")
            End If
        End If


        ' Fires only when boxes 1d, 1e, 1g and 11 are all empty and each passes isValidIrsAmount.
        ' One filled box among them suppresses the error, and box 1f plays no part in this rule.
        If ValidationList.isValidIrsAmount(formVm.AmtProceeds) = True AndAlso String.IsNullOrEmpty(formVm.AmtProceeds) = True _
            AndAlso ValidationList.isValidIrsAmount(formVm.AmtCost) = True AndAlso String.IsNullOrEmpty(formVm.AmtCost) = True _
            AndAlso ValidationList.isValidIrsAmount(formVm.AmtWashSales) = True AndAlso String.IsNullOrEmpty(formVm.AmtWashSales) = True _
            AndAlso ValidationList.isValidIrsAmount(formVm.AmtAggregateProfit) = True AndAlso String.IsNullOrEmpty(formVm.AmtAggregateProfit) = True Then
            RetErrors.Add("Validation Box ALL" & "|" & "f1a", "Boxes: 1d, 1e, 1g, 11 to provide at least one amount" + isCorrectedMessage + ".")
        End If

        ' Check flags are strings compared with the exact text "True" or "False". A blank
        ' IsLongTerm equals neither value, so Ordinary with a blank term flag skips this rule.
        If formVm.IsOrdinary = "True" And formVm.IsLongTerm = "False" And formVm.IsShortTerm = "False" Then
            RetErrors.Add("Validation Box 2" & "|" & "f2a_bit", "Ordinary must be checked with either Short-Term or Long-Term Gain or Loss.")
        End If
        If formVm.IsLongTerm = "True" And formVm.IsShortTerm = "True" Then
            RetErrors.Add("Validation Box 2 2" & "|" & "f2b_bit", "Short-term gain or loss and Long-term gain or loss are both checked - please select only one.")
        End If
        If formVm.IsGrossProceeds = "True" And formVm.IsNetProceeds = "True" Then
            RetErrors.Add("Validation Box 6" & "|" & "f6a_bit", "Gross proceeds reported to IRS and Net proceeds reported to IRS are both checked - please select only one.")
        End If
        ' Boxes 8 to 11 count as used when any of them is nonblank and passes isValidIrsAmount. In
        ' that case any date, any of the 1d, 1e, 1f or 1g amounts, or any listed check flag set to
        ' "True" adds a single error under f8.
        If (ValidationList.isValidIrsAmount(formVm.AmtCurrentClosedContract) = True AndAlso String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) = False) _
            Or (ValidationList.isValidIrsAmount(formVm.AmtPriorOpenContract) = True AndAlso String.IsNullOrEmpty(formVm.AmtPriorOpenContract) = False) _
            Or (ValidationList.isValidIrsAmount(formVm.AmtCurrentOpenContract) = True AndAlso String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) = False) _
            Or (ValidationList.isValidIrsAmount(formVm.AmtAggregateProfit) = True AndAlso String.IsNullOrEmpty(formVm.AmtAggregateProfit) = False) Then
            If (String.IsNullOrEmpty(formVm.DateAcquired) = False Or String.IsNullOrEmpty(formVm.DateSold) = False Or (ValidationList.isValidIrsAmount(formVm.AmtProceeds) = True AndAlso String.IsNullOrEmpty(formVm.AmtProceeds) = False) _
                Or (ValidationList.isValidIrsAmount(formVm.AmtCost) = True AndAlso String.IsNullOrEmpty(formVm.AmtCost) = False) Or (ValidationList.isValidIrsAmount(formVm.AmtWashSales) = True AndAlso String.IsNullOrEmpty(formVm.AmtWashSales) = False) Or (ValidationList.isValidIrsAmount(formVm.AmtMarketDiscount) = True AndAlso String.IsNullOrEmpty(formVm.AmtMarketDiscount) = False) Or (ValidationList.isValidIrsAmount(formVm.AmtMarketDiscount) = True AndAlso String.IsNullOrEmpty(formVm.AmtMarketDiscount) = False) _
                Or formVm.IsLongTerm = "True" Or formVm.IsShortTerm = "True" Or formVm.IsOrdinary = "True" Or formVm.IsNoncovered = "True" Or formVm.IsGrossProceeds = "True" Or formVm.IsNetProceeds = "True" Or formVm.IsLossNotAllowed = "True" Or formVm.IsIrsReported = "True") Then
                RetErrors.Add("Validation Box ALL" & "|" & "f8", "Boxes 8-11 are used. Boxes 1b-3 and 5-7 should not be used.")
            End If
        End If

        ' Withholding in a box 16 slot requires both the state and the payer's state number of the
        ' same slot. Whitespace counts as blank here, unlike the IsNullOrEmpty tests above.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
            RetErrors.Add("Valid not full state information" & "|" & "f16a", "Please select State and enter Payer's State No. in Box 15.")
        End If

        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
            RetErrors.Add("Valid not full state information" & "|" & "f16b", "Please select State and enter Payer's State No. in Box 15.")
        End If

        ' Val reads the leading number of each string and returns 0 for blank text, so blank boxes
        ' 8 to 10 count as zero. For example, 8 = 100, 9 = -20 and 10 = 30 need box 11 = 110, and
        ' any other value adds the error.
        If ValidationList.isValidIrsAmount(formVm.AmtAggregateProfit) = True Then
            If Convert.ToDecimal(Val(formVm.AmtAggregateProfit)) <> Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) + Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) + Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) Then
                RetErrors.Add("Validation Box 8-11" & "|" & "f8", "Box 11 must equal to the total of boxes 8, 9, 10.")
            End If
        End If

        Dim currentDate As Date
        Dim minDate As Date = Date.Parse("1900-1-1")
        If Not String.IsNullOrEmpty(formVm.DateAcquired) Then
            ' Only trimmed lengths 8, 9 and 10 may go on to parse, so "1/5/2020" (8) and
            ' "2020-01-05" (10) proceed, while "Jan 5, 2020" (11) is rejected even though it would
            ' parse. Length 0 is reached only by whitespace-only text, which then fails TryParse
            ' and is reported.
            If formVm.DateAcquired.Trim().Length = 10 Or
                formVm.DateAcquired.Trim().Length = 8 Or
                formVm.DateAcquired.Trim().Length = 9 Or
                formVm.DateAcquired.Trim().Length = 0 Then
                If Not Date.TryParse(formVm.DateAcquired, currentDate) Then
                    If Not String.IsNullOrEmpty(formVm.DateAcquired) Then
                        RetErrors.Add("Validation Box 1b format" & "|" & "f1b_date", "Invalid date format for Box 1b_date.")
                    End If
                End If
            Else
                RetErrors.Add("Validation Box 1b format" & "|" & "f1b_date", "Invalid date format for Box 1b_date.")
            End If
        End If
        ' Same format rules as Date Acquired, applied to Date Sold and reported under f1c_date.
        If Not String.IsNullOrEmpty(formVm.DateSold) Then
            If formVm.DateSold.Trim().Length = 10 Or
                formVm.DateSold.Trim().Length = 8 Or
                formVm.DateSold.Trim().Length = 9 Or
                formVm.DateSold.Trim().Length = 0 Then
                If Not Date.TryParse(formVm.DateSold, currentDate) Then
                    If Not String.IsNullOrEmpty(formVm.DateSold) Then
                        RetErrors.Add("Validation Box 1c format" & "|" & "f1c_date", "Invalid date format for Box 1c_date.")
                    End If
                End If
            Else
                RetErrors.Add("Validation Box 1c format" & "|" & "f1c_date", "Invalid date format for Box 1c_date.")
            End If
        End If

        Dim dateVal As Date
        ' Only a parsable date reaches the range checks. It gets at most one range error: either
        ' later than LastDayOfTheYear or earlier than 1900-01-01.
        If Date.TryParse(formVm.DateAcquired, dateVal) Then
            ' The range check does not depend on the length check above, so a parsable date of
            ' another length can receive both a format error and the later-than error. The bound
            ' is the base LastDayOfTheYear, converted with Convert.ToDateTime and also shown in
            ' the message.
            Dim currentDateAcquired As Date = Convert.ToDateTime(formVm.DateAcquired)
            If currentDateAcquired > Convert.ToDateTime(LastDayOfTheYear) Then
                RetErrors.Add("Validation Box 1b" & "|" & "f1b_date", "Date Acquired and Date Sold or Disposed cannot be later than " & LastDayOfTheYear & ".")
            Else
                If currentDateAcquired < minDate Then
                    RetErrors.Add("Validation Box 1b format" & "|" & "f1b_date", "Box 1b_date must be after 01/01/1900.")
                End If
            End If
        End If
        If Date.TryParse(formVm.DateSold, dateVal) Then
            ' Same range rules as Date Acquired, reported under f1c_date.
            Dim currentDateSold As Date = Convert.ToDateTime(formVm.DateSold)
            If currentDateSold > Convert.ToDateTime(LastDayOfTheYear) Then
                RetErrors.Add("Validation Box 1c" & "|" & "f1c_date", "Date Acquired and Date Sold or Disposed cannot be later than " & LastDayOfTheYear & ".")
            Else
                If currentDateSold < minDate Then
                    RetErrors.Add("Validation Box 1c format" & "|" & "f1c_date", "Box 1c_date must be after 01/01/1900.")
                End If
            End If
        End If
        Return RetErrors
    End Function

    ''' <summary>
    ''' Import path: the payer check is skipped, so only the recipient and form rules fill
    ''' RetErrors.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099BVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
