' Validates one 1099-B entry held in an IrsForm1099BVm and reports problems through the inherited
' RetErrors dictionary, keyed "label|fieldId" with a user message as the value. Valid checks the
' payer, then the recipient, then the form, and ValidImport does the same without the payer.
' ValidForm first writes normalized box values back onto the view model. It then checks the Form
' 8949 code, dates, the FATCA account number, conflicting box groups, Box 11 totals, state codes
' against the SQLite state table, and checkbox pairs. Corrected and original forms follow separate
' branches, with different rules for when a box counts as filled.
Imports System.Configuration
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model.Accounts
Imports LanraNix.TaxSoftware.Model.Taxpayers
Imports LanraNix.TaxSoftware.ViewModel._1099
Imports LanraNix.TaxSoftware.ViewModel.Accounts
Imports LanraNix.TaxSoftware.ViewModel.Taxpayers

Namespace Validation
''' <summary>
''' Checks only the 1099-B-specific parts itself. Payer, recipient and field-level checks, plus
''' RetErrors, come from ValidatorBase.
''' </summary>
Public Class Validator1099B : Inherits ValidatorBase

    Public Sub New()

    End Sub

#Region "Validate Form"

    ''' <summary>
    ''' Validates payer and recipient (if defined) into forms 1099-B
    ''' and form 1099-B
    ''' </summary>
    ''' <param name="formVm"></param>
    ''' <returns></returns>
    Public Function Valid(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Fills RetErrors and also changes formVm: box values are replaced with the checkers' results,
    ''' and Form8949Code is upper-cased. Form8949Code, State1, State2 and the amount fields used
    ''' with Trim must not be Nothing, because methods are called on them directly.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)

        ' Each checker's result is stored back onto the view model, so every later rule in this
        ' method sees the normalized text, not the raw input. The third CheckAmtField argument is
        ' True for 1d, 1e and 8–11, and follows IsCorrected for 1f, 1g, 4, 13, 16a and 16b.
        formVm.PropertyDescription = CheckStringField(formVm.PropertyDescription, "f1a")
        formVm.AmtProceeds = CheckAmtField(formVm.AmtProceeds, "f1d", True, "")
        formVm.AmtCost = CheckAmtField(formVm.AmtCost, "f1e", True, "")
        formVm.AmtMarketDiscount = CheckAmtField(formVm.AmtMarketDiscount, "f1f", formVm.IsCorrected, "")
        formVm.AmtWashSales = CheckAmtField(formVm.AmtWashSales, "f1g", formVm.IsCorrected, "")
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "f4", formVm.IsCorrected, "")
        formVm.AmtCurrentClosedContract = CheckAmtField(formVm.AmtCurrentClosedContract, "f8", True, "")
        formVm.AmtPriorOpenContract = CheckAmtField(formVm.AmtPriorOpenContract, "f9", True, "")
        formVm.AmtCurrentOpenContract = CheckAmtField(formVm.AmtCurrentOpenContract, "f10", True, "")
        formVm.AmtAggregateProfit = CheckAmtField(formVm.AmtAggregateProfit, "f11", True, "")
        formVm.AmtBartering = CheckAmtField(formVm.AmtBartering, "f13", formVm.IsCorrected, "")
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", formVm.IsCorrected, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", formVm.IsCorrected, "")
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "f15a")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "f15b")

        formVm.Form8949Code = formVm.Form8949Code.ToUpper()
        Dim dt As DateTime
        Dim tmp As DateTime
        ' Lower date bound. It is parsed with the current culture, the same culture TryParse and
        ' Convert.ToDateTime use below.
        Dim dtMinDate = DateTime.Parse(FirstDayOf1900)

        'Form8949Code
        Dim enumValues As Array = [Enum].GetValues(GetType(Enums._99BCodesEnum))
        ' Builds the list of accepted Form 8949 codes from the enum member names. NoValue becomes
        ' the empty string, so a blank code is accepted. The code was upper-cased above, so the
        ' match works as long as the enum names are upper case.
        Dim form8949Codes = New List(Of String)
        For Each value As Enums._99BCodesEnum In enumValues
            If value = Enums._99BCodesEnum.NoValue Then
                form8949Codes.Add("")
            Else
                form8949Codes.Add(value.ToString)
            End If
        Next
        ' Any exception during the lookup is reported as the same invalid-code error, not passed
        ' on to the caller.
        Try
            If Not (form8949Codes.Contains(formVm.Form8949Code.ToUpper)) _
                Then RetErrors.Add("Validation FORM8949Code|f8949", "Applicable check box on Form 8949 is invalid.")

        Catch ex As Exception
            RetErrors.Add("Validation FORM8949Code|f8949", "Applicable check box on Form 8949 is invalid.")
        End Try

        'Date Acquired
        If Not (String.IsNullOrEmpty(formVm.DateAcquired) OrElse formVm.DateAcquired.Trim.Length = 0) Then
            If Not DateTime.TryParse(formVm.DateAcquired, dt) Then
                If Not String.IsNullOrEmpty(formVm.DateAcquired) Then
                    RetErrors.Add("Validation Box 1b format|f1b_date", "Invalid date format for Box 1b_date.")
                End If
            End If
        End If

        'Date Sold
        If Not (String.IsNullOrEmpty(formVm.DateSold) OrElse formVm.DateSold.Trim.Length = 0) Then
            If Not DateTime.TryParse(formVm.DateSold, dt) Then
                If Not String.IsNullOrEmpty(formVm.DateSold) Then
                    RetErrors.Add("Validation Box 1c format|f1c_date", "Invalid date format for Box 1c_date.")
                End If
            End If
        End If

        ' Range checks run only when the date parses, so a date never gets both a format error and
        ' a range error. For example, "12/31/1899" parses, falls before dtMinDate, and adds the
        ' "must be after" error under the same key the format error would use.
        If DateTime.TryParse(formVm.DateAcquired, dt) Then
            Dim tdate As DateTime = Convert.ToDateTime(formVm.DateAcquired)
            If tdate > Convert.ToDateTime(LastDayOfTheYear) _
                Then RetErrors.Add("Validation Box 1b|f1b_date", "Date Acquired cannot be later than 12/31/2019.")
            If tdate < dtMinDate Then RetErrors.Add("Validation Box 1b format|f1b_date", "Box 1b_date must be after 01/01/1900.")
        End If

        If DateTime.TryParse(formVm.DateSold, dt) Then
            Dim tdate As DateTime = Convert.ToDateTime(formVm.DateSold)
            If tdate > Convert.ToDateTime(LastDayOfTheYear) _
                Then RetErrors.Add("Validation Box 1c|f1c_date", "Date Sold or Disposed cannot be later than 12/31/2019.")
            If tdate < dtMinDate Then RetErrors.Add("Validation Box 1c format|f1c_date", "Box 1c_date must be after 01/01/1900.")
        End If
        ' With FATCA flagged, an empty account number is an error. A whitespace-only account
        ' number is not treated as empty here.
        If (formVm.IsFatca) _
            And String.IsNullOrEmpty(formVm.AccountNumber) _
            Then RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required when FATCA is selected.")
        ' blnAmt8t11 records that some Box 8–11 value is nonzero. blnAmt1b3Loss5t7 records that
        ' some Box 1b–3 or 5–7 field, flag or the 8949 code is filled. Both are set only in the
        ' corrected branch, where they drive the conflict message.
        Dim blnAmt8t11 As Boolean = False
        Dim blnAmt1b3Loss5t7 As Boolean = False

        ' For a corrected form, at least one of the ten boxes must pass its check. Boxes 1d and
        ' 8–11 use CheckAmtWithSign and the others use CheckAmtZero. The error is added only when
        ' all ten fail.
        If formVm.IsCorrected Then
            'Check:
            'One Corrected (1d,1e,1f,1g,4,8,9,10,13,11)
            If Not ValidationList.CheckAmtWithSign(formVm.AmtProceeds.Trim) AndAlso
               Not ValidationList.CheckAmtZero(formVm.AmtCost.Trim) AndAlso
               Not ValidationList.CheckAmtZero(formVm.AmtMarketDiscount.Trim) AndAlso
               Not ValidationList.CheckAmtZero(formVm.AmtWashSales.Trim) AndAlso
               Not ValidationList.CheckAmtZero(formVm.AmtFederalTax.Trim) AndAlso
               Not ValidationList.CheckAmtWithSign(formVm.AmtCurrentClosedContract.Trim) AndAlso
               Not ValidationList.CheckAmtWithSign(formVm.AmtPriorOpenContract.Trim) AndAlso
               Not ValidationList.CheckAmtWithSign(formVm.AmtCurrentOpenContract.Trim) AndAlso
               Not ValidationList.CheckAmtZero(formVm.AmtBartering.Trim) AndAlso
               Not ValidationList.CheckAmtWithSign(formVm.AmtAggregateProfit.Trim) Then
                Dim strMsg As String = "Please enter an amount in corrected box. The corrected amount could be zero."
                RetErrors.Add("Validation Correction|fCorrect", strMsg)
            End If

            ' A box in 8–11 sets the flag only if its text is non-empty and nonzero. Val reads the
            ' leading number, and a Double used as a condition is True when it is not zero. For
            ' example, "0.00" in Box 8 does not set it, but "250" does.
            If (ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) _
                AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtAggregateProfit)) Then
                If Val(formVm.AmtAggregateProfit) Then blnAmt8t11 = True
                If Val(formVm.AmtCurrentClosedContract) Then blnAmt8t11 = True
                If Val(formVm.AmtPriorOpenContract) Then blnAmt8t11 = True
                If Val(formVm.AmtCurrentOpenContract) Then blnAmt8t11 = True
            End If
            ' Proceeds count when nonzero, and cost, wash sales and market discount only when
            ' above 0. Any date text counts, even one that does not parse. Checkboxes count as
            ' "1" or "True".
            If Not String.IsNullOrEmpty(formVm.DateAcquired) _
                Or Not String.IsNullOrEmpty(formVm.DateSold) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtProceeds) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtProceeds) _
                        AndAlso Val(formVm.AmtProceeds)) _
                Or (ValidationList.IsValidIrsAmount(formVm.AmtCost) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtCost) _
                        AndAlso Val(formVm.AmtCost) > 0) _
                Or (ValidationList.IsValidIrsAmount(formVm.AmtWashSales) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtWashSales) _
                        AndAlso Val(formVm.AmtWashSales) > 0) _
                Or (ValidationList.IsValidIrsAmount(formVm.AmtMarketDiscount) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtMarketDiscount) _
                        AndAlso Val(formVm.AmtMarketDiscount) > 0) _
                Or formVm.IsLongTerm = "1" Or formVm.IsLongTerm = "True" _
                Or formVm.IsShortTerm = "1" Or formVm.IsShortTerm = "True" _
                Or formVm.IsOrdinary = "1" Or formVm.IsOrdinary = "True" _
                Or formVm.IsNoncovered = "1" Or formVm.IsNoncovered = "True" _
                Or formVm.IsGrossProceeds = "1" Or formVm.IsGrossProceeds = "True" _
                Or formVm.IsNetProceeds = "1" Or formVm.IsNetProceeds = "True" _
                Or formVm.IsLossNotAllowed = "1" Or formVm.IsLossNotAllowed = "True" _
                Or formVm.IsCollectibles = "1" Or formVm.IsCollectibles = "True" _
                Or formVm.IsQof = "1" Or formVm.IsQof = "True" _
                Or Not String.IsNullOrWhiteSpace(formVm.Form8949Code) Then
                blnAmt1b3Loss5t7 = True
            End If
            ' The conflict error needs both groups. For example, Box 9 "150" with IsShortTerm "1"
            ' adds it. Box 9 "0" with IsShortTerm "1" does not, because a zero leaves blnAmt8t11
            ' False.
            If blnAmt1b3Loss5t7 Then
                If blnAmt8t11 Then
                    Dim strMsg As String =
                            "You have entered amounts in Boxes 8-11; therefore boxes 1b-3 and 5-7, and 'Applicable checkbox on Form 8949' should not be used."
                    RetErrors.Add("Validation Box ALL|f8", strMsg)
                End If
            End If
            ' Any date in Box 1c that parses requires Box 1e to pass CheckAmtZero. The
            ' original-form branch repeats the same rule, and because the two branches never both
            ' run, the key is added at most once.
            If DateTime.TryParse(formVm.DateSold, tmp) Then
                If Not ValidationList.CheckAmtZero(formVm.AmtCost.Trim) Then
                    RetErrors.Add("Validation Box 1e|f1e",
                                  "You have entered a date in Box 1c; there must be an amount in Box 1e, you can enter 0 as an amount in Box 1e if there is no cost or basis.")
                End If
            End If
            ' State withholding counts only when it is non-empty and a valid IRS amount. Then both
            ' the state and the payer state number for that slot must be present.
            If (ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld1) _
                AndAlso Not String.IsNullOrEmpty(formVm.StateTaxWithheld1)) _
                AndAlso (String.IsNullOrWhiteSpace(formVm.State1) _
                Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) _
                Then
                RetErrors.Add("Valid not full state information|f16a",
                              "Please select State and enter Payer's State Number in Box 15a.")
            End If
            If (ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld2) _
                AndAlso Not String.IsNullOrEmpty(formVm.StateTaxWithheld2)) _
                AndAlso (String.IsNullOrWhiteSpace(formVm.State2) _
                Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) _
                Then
                RetErrors.Add("Valid not full state information|f16b",
                              "Please select State and enter Payer's State Number in Box 15b.")
            End If
        End If

        ' State codes are checked for both corrected and original forms. Each code is upper-cased
        ' and looked up with the GetState query, one database call per slot, using the
        ' "TaxSoftwareConnection" connection string, which must exist in configuration.
        Dim arParms() As SQLiteParameter = New SQLiteParameter(1) {}
        arParms(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper)
        Dim ds As DataSet = Utilities.DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, Utilities.QueryBuilder.GetState, arParms)
        Dim arParms2() As SQLiteParameter = New SQLiteParameter(1) {}
        arParms2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper)
        Dim ds2 As DataSet = Utilities.DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, Utilities.QueryBuilder.GetState, arParms2)
        If Not (ds.Tables(0) Is Nothing And ds2.Tables(0) Is Nothing) Then
            ' A state is invalid only when it is non-empty and its lookup returns no row. A blank
            ' state is never reported here.
            If ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|f14a", $"State '{formVm.State1}' is invalid.")
            End If
            If ds2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|f14b", $"State '{formVm.State2}' is invalid.")
            End If
        End If
        'Check:
        'Ordinary must be checked with either short-term or long-term gain or loss.
        'Short-term gain or loss and Long-term gain or loss are both checked - please select only one.
        If (formVm.IsOrdinary = "True" OrElse formVm.IsOrdinary = "1") _
            And (formVm.IsLongTerm = "False" OrElse formVm.IsLongTerm = "0") _
            And (formVm.IsShortTerm = "False" OrElse formVm.IsShortTerm = "0") Then
            RetErrors.Add("Validation Box 2|f2a_bit",
                          "Ordinary must be checked with either Short-Term or Long-Term Gain or Loss.")
        End If
        ' Short-term and long-term must not both be checked. The same either-or rule applies to
        ' gross and net proceeds below.
        If (formVm.IsLongTerm = "True" OrElse formVm.IsLongTerm = "1") _
            And (formVm.IsShortTerm = "True" OrElse formVm.IsShortTerm = "1") Then
            RetErrors.Add("Validation Box 2 2|f2b_bit",
                          "Short-term gain or loss and Long-term gain or loss are both checked - please select only one.")
        End If
        'Gross proceeds reported to IRS and Net proceeds reported to IRS are both checked - please select only one.
        If (formVm.IsGrossProceeds = "True" OrElse formVm.IsGrossProceeds = "1") _
            And (formVm.IsNetProceeds = "True" OrElse formVm.IsNetProceeds = "1") Then
            RetErrors.Add("Validation Box 6|f6a_bit",
                          "Gross proceeds reported to IRS and Net proceeds reported to IRS are both checked - please select only one.")
        End If

        ' Rules for original, uncorrected forms. Here a box counts as filled whenever its text is
        ' non-empty, even "0", unlike the corrected branch, which needs nonzero amounts.
        If Not formVm.IsCorrected Then
            'There should be an amount in one of these Boxes: 1d, 1e, 1g, 11.
            If ValidationList.IsValid1099BAmount(formVm.AmtProceeds) _
                AndAlso String.IsNullOrEmpty(formVm.AmtProceeds) _
                AndAlso ValidationList.IsValidIrsAmount(formVm.AmtCost) _
                AndAlso String.IsNullOrEmpty(formVm.AmtCost) _
                AndAlso ValidationList.IsValidIrsAmount(formVm.AmtWashSales) _
                AndAlso String.IsNullOrEmpty(formVm.AmtWashSales) _
                AndAlso ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) _
                AndAlso String.IsNullOrEmpty(formVm.AmtAggregateProfit) Then
                Dim strMsg As String = "There should be an amount in one of these Boxes: 1d, 1e, 1g, 11."
                RetErrors.Add("Validation Box ALL|f1a", strMsg)
            End If

            If DateTime.TryParse(formVm.DateSold, tmp) Then
                If Not ValidationList.CheckAmtZero(formVm.AmtCost.Trim) Then
                    RetErrors.Add("Validation Box 1e|f1e",
                                  "You have entered a date in Box 1c; there must be an amount in Box 1e, you can enter 0 as an amount in Box 1e if there is no cost or basis.")
                End If
            End If

            ' Any non-empty Box 8–11 value, zero included, conflicts with any filled Box 1b–3 or
            ' 5–7 field, flag or 8949 code. For example, Box 9 "0" with IsShortTerm "1" adds the
            ' error here, although the corrected branch would not.
            If (ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) _
                AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract)) _
                Or (ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) _
                        AndAlso Not String.IsNullOrEmpty(formVm.AmtAggregateProfit)) _
                Then
                If Not String.IsNullOrEmpty(formVm.DateAcquired) _
                    Or Not String.IsNullOrEmpty(formVm.DateSold) _
                    Or (ValidationList.IsValid1099BAmount(formVm.AmtProceeds) _
                            AndAlso Not String.IsNullOrEmpty(formVm.AmtProceeds)) _
                    Or (ValidationList.IsValidIrsAmount(formVm.AmtCost) _
                            AndAlso Not String.IsNullOrEmpty(formVm.AmtCost)) _
                    Or (ValidationList.IsValidIrsAmount(formVm.AmtWashSales) _
                            AndAlso Not String.IsNullOrEmpty(formVm.AmtWashSales)) _
                    Or (ValidationList.IsValidIrsAmount(formVm.AmtMarketDiscount) _
                            AndAlso Not String.IsNullOrEmpty(formVm.AmtMarketDiscount)) _
                    Or (ValidationList.IsValidIrsAmount(formVm.AmtMarketDiscount) _
                            AndAlso Not String.IsNullOrEmpty(formVm.AmtMarketDiscount)) _
                    Or formVm.IsLongTerm = "1" Or formVm.IsLongTerm = "True" _
                    Or formVm.IsShortTerm = "1" Or formVm.IsShortTerm = "True" _
                    Or formVm.IsOrdinary = "1" Or formVm.IsOrdinary = "True" _
                    Or formVm.IsNoncovered = "1" Or formVm.IsNoncovered = "True" _
                    Or formVm.IsGrossProceeds = "1" Or formVm.IsGrossProceeds = "True" _
                    Or formVm.IsNetProceeds = "1" Or formVm.IsNetProceeds = "True" _
                    Or formVm.IsLossNotAllowed = "1" Or formVm.IsLossNotAllowed = "True" _
                    Or formVm.IsCollectibles = "1" Or formVm.IsCollectibles = "True" _
                    Or formVm.IsQof = "1" Or formVm.IsQof = "True" _
                    Or Not String.IsNullOrWhiteSpace(formVm.Form8949Code) Then
                    Dim strMsg As String =
                            "You have entered amounts in Boxes 8-11; therefore Boxes 1b-3 and 5-7, and 'Applicable checkbox on Form 8949' should not be used."
                    RetErrors.Add("Validation Box ALL|f8", strMsg)
                End If

            End If

            ' The Box 11 total rule runs only when all four contract boxes pass
            ' IsValid1099BAmount. The first case below covers all four being non-empty.
            If ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) _
                And ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) _
                And ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) _
                And ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) Then
                If Not String.IsNullOrEmpty(formVm.AmtAggregateProfit) _
                    AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) _
                    AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract) _
                    AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) _
                    Then
                    ' With all four nonzero, the totals are compared as Decimals parsed in the
                    ' invariant culture. For example, 11 "300" against 8 "100", 9 "50", 10 "150"
                    ' passes. Changing Box 10 to "100" gives 250 and adds the error.
                    If Val(formVm.AmtAggregateProfit) _
                        AndAlso Val(formVm.AmtCurrentClosedContract) _
                        AndAlso Val(formVm.AmtPriorOpenContract) _
                        AndAlso Val(formVm.AmtCurrentOpenContract) Then
                        If Convert.ToDecimal(formVm.AmtAggregateProfit, Globalization.CultureInfo.InvariantCulture) <>
                           Convert.ToDecimal(formVm.AmtCurrentClosedContract, Globalization.CultureInfo.InvariantCulture) +
                           Convert.ToDecimal(formVm.AmtPriorOpenContract, Globalization.CultureInfo.InvariantCulture) +
                           Convert.ToDecimal(formVm.AmtCurrentOpenContract, Globalization.CultureInfo.InvariantCulture) _
                            Then RetErrors.Add("Validation Box 8-11|f8", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                    ElseIf Val(formVm.AmtAggregateProfit) Then
                        If Val(formVm.AmtCurrentClosedContract) _
                            OrElse Val(formVm.AmtPriorOpenContract) _
                            OrElse Val(formVm.AmtCurrentOpenContract) _
                            Then
                            If Convert.ToDecimal(Val(formVm.AmtAggregateProfit)) <>
                               Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) +
                               Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) +
                               Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) _
                                Then RetErrors.Add("Validation Box 8-11|f8", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                        End If
                    End If
                    ' A nonzero Box 11 with Boxes 8–10 all zero always fails. For example, 11 "50"
                    ' with "0" in the other three adds the error.
                    If Val(formVm.AmtAggregateProfit) <> 0 _
                        AndAlso Val(formVm.AmtCurrentClosedContract) = 0 _
                        AndAlso Val(formVm.AmtPriorOpenContract) = 0 _
                        AndAlso Val(formVm.AmtCurrentOpenContract) = 0 _
                        Then RetErrors.Add("Validation Box 8-11|f8", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                Else 'one of the boxes 8-9-10 is not populated

                    ' Reached when at least one of the four boxes is empty. Val treats an empty
                    ' box as 0, so 11 "100", 8 "100" with 9 and 10 empty passes. With Box 11
                    ' non-empty, one of Boxes 8–10 must be the empty one, so the check on the next
                    ' line holds.
                    If Not String.IsNullOrEmpty(formVm.AmtAggregateProfit) Then
                        If String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) _
                            OrElse String.IsNullOrEmpty(formVm.AmtPriorOpenContract) _
                            OrElse String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) _
                            Then
                            If Val(formVm.AmtAggregateProfit) <> 0 _
                                AndAlso (Val(formVm.AmtCurrentClosedContract) <> 0 _
                                    OrElse Val(formVm.AmtPriorOpenContract) <> 0 _
                                    OrElse Val(formVm.AmtCurrentOpenContract) <> 0) _
                                Then
                                If Convert.ToDecimal(Val(formVm.AmtAggregateProfit)) <>
                                   Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) +
                                   Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) +
                                   Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) _
                                    Then RetErrors.Add("Validation Box 8-11|f8", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                            ElseIf Not (Val(formVm.AmtAggregateProfit) = 0 _
                                OrElse (Val(formVm.AmtCurrentClosedContract) <> 0 _
                                     AndAlso Val(formVm.AmtPriorOpenContract) <> 0 _
                                     AndAlso Val(formVm.AmtCurrentOpenContract) <> 0) _
                                OrElse Convert.ToDecimal(Val(formVm.AmtAggregateProfit)) =
                                       Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) +
                                       Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) +
                                       Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract))) _
                                Then
                                RetErrors.Add("Validation Box 8-11|f8", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                            End If
                        End If

                    Else
                        ' An empty Box 11 with any of Boxes 8–10 filled is an error, even when the
                        ' values sum to zero, for example 8 "0". This case is keyed to field f10,
                        ' not f8.
                        If Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) _
                            OrElse Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract) _
                            OrElse Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) _
                            Then RetErrors.Add("Validation Box 8-11|f10", "Box 11 must equal the total of Boxes 8, 9 and 10.")
                    End If
                End If
            End If

            ' Unlike the corrected branch, any non-blank withholding text here triggers the check,
            ' whether or not it is a valid amount. The keys match those used in the corrected
            ' branch, and only one branch runs.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) _
                AndAlso (String.IsNullOrWhiteSpace(formVm.State1) _
                      Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                RetErrors.Add("Valid not full state information|f16a",
                              "Please select State and enter Payer's State No. in Box 15.")
            End If
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) _
                AndAlso (String.IsNullOrWhiteSpace(formVm.State2) _
                      Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
                RetErrors.Add("Valid not full state information|f16b",
                              "Please select State and enter Payer's State No. in Box 15.")
            End If
        End If
        ' Returns the shared dictionary, which may also hold entries added before this call, such
        ' as those from the payer and recipient checks in Valid.
        Return RetErrors
    End Function

    ''' <summary>
    ''' Like Valid but skips the payer check. The recipient's entries are added to RetErrors before
    ''' the form's.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

#End Region
End Class

End Namespace
