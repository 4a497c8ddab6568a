' Validates a 1099-R form model into the inherited RetErrors dictionary; Valid checks payer,
' recipient and form, and ValidImport skips the payer. ValidForm normalises the amount fields
' through CheckAmtField, then checks several things in turn: the payment date range, the FATCA
' account number, state codes against the SQLite state table and the Box 7 code against a fixed
' list. It then applies required-amount rules that differ for corrected and original forms,
' followed by arithmetic limits between boxes. Here ValidForm is a function that also returns
' RetErrors, which both callers ignore in favour of their own return.
Imports System.Configuration
Imports LanraNix.Utilities
Imports System.Data.SQLite

Namespace Validation
    Public Class Validator1099R
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099Rvm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        Public Function ValidForm(ByRef formVm As IrsForm1099Rvm) As Dictionary(Of String, String)
            ' These are the allowed Box 7 entries. Contains below compares strings exactly,
            ' including letter case, so '7D' passes while '7d' fails.
            Dim codeArray = New String() {"1", "18", "1B", "1D", "1K", "1L", "1M", "1P", "2", "28", "2B", "2D", "2K", "2L", "2M", "2P", "3", "3D", "4", "48", "4A", "4B", "4D", "4G", "4H", "4K", "4L", "4M", "4P", "5", "6", "6W", "7", "7A", "7B", "7D", "7K", "7L", "7M", "8", "81", "82", "84", "8B", "8J", "8K", "9", "A4", "A", "A7", "B", "B1", "B2", "B4", "B7", "B8", "BG", "BL", "BM", "BP", "BU", "C", "CD", "D", "DC", "D1", "D2", "D3", "D4", "D7", "E", "F", "G", "G4", "GB", "GK", "H", "H4", "J", "J8", "JP", "K", "K1", "K2", "K4", "K7", "K8", "KG", "L", "L1", "L2", "L4", "L7", "LB", "M", "M1", "M2", "M4", "M7", "MB", "N", "P", "P1", "P2", "P4", "PB", "PJ", "Q", "R", "S", "T", "U", "UB", "W", "W6"}
            ' Boxes 1, 2a and 5 pass True as the third argument whatever IsCorrected is, and Boxes
            ' 8a and 10 pass False; the other amounts forward IsCorrected.
            formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "f1", True, "")
            formVm.AmtTaxable = CheckAmtField(formVm.AmtTaxable, "f2a", True, "")
            formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "f4", formVm.IsCorrected, "")
            formVm.AmtCapitalGain = CheckAmtField(formVm.AmtCapitalGain, "f3", formVm.IsCorrected, "")
            formVm.AmtInsurance = CheckAmtField(formVm.AmtInsurance, "f5", True, "")
            formVm.AmtSecurities = CheckAmtField(formVm.AmtSecurities, "f6", formVm.IsCorrected, "")
            formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f12a", formVm.IsCorrected, "")
            formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f12b", formVm.IsCorrected, "")
            formVm.AmtOther = CheckAmtField(formVm.AmtOther, "f8a", False, "")
            formVm.AmtTotalContribution = CheckAmtField(formVm.AmtTotalContribution, "f9b", formVm.IsCorrected, "")
            formVm.AmtToIrr = CheckAmtField(formVm.AmtToIrr, "f10", False, "")
            formVm.StateDistribution1 = CheckAmtField(formVm.StateDistribution1, "f14a", formVm.IsCorrected, "")
            formVm.StateDistribution2 = CheckAmtField(formVm.StateDistribution2, "f14b", formVm.IsCorrected, "")
            formVm.LocalTaxWithheld1 = CheckAmtField(formVm.LocalTaxWithheld1, "f15a", formVm.IsCorrected, "")
            formVm.LocalTaxWithheld2 = CheckAmtField(formVm.LocalTaxWithheld2, "f15b", formVm.IsCorrected, "")
            formVm.LocalDistribution1 = CheckAmtField(formVm.LocalDistribution1, "f17a", formVm.IsCorrected, "")
            formVm.LocalDistribution2 = CheckAmtField(formVm.LocalDistribution2, "f17b", formVm.IsCorrected, "")
            formVm.Local1 = CheckStateField(formVm.Local1, "f16a")
            formVm.Local2 = CheckStateField(formVm.Local2, "f16b")
            Dim paymentDate As DateTime

            ' Both bounds come from ValidatorBase as strings and are parsed here. Date.Parse
            ' throws if either one is not a readable date.
            Dim firstDayDate As DateTime = Date.Parse(FirstDayOf1900)
            Dim lastDayDate As DateTime = Date.Parse(LastDayOfTheYear)
            ' Only a non-blank date that fails to parse reports a format error. An empty or
            ' whitespace-only date produces no date error at all.
            If Not String.IsNullOrEmpty(formVm.PaymentDate) AndAlso
                formVm.PaymentDate.Trim().Length > 0 AndAlso
                    DateTime.TryParse(formVm.PaymentDate, paymentDate) = False AndAlso
                String.IsNullOrEmpty(formVm.PaymentDate) = False Then
                RetErrors.Add("Validation Date format|rpaymentdate", "Invalid date format in Date of payment.")
            End If
            ' A parsed date after the upper bound or before the lower bound is rejected. A date
            ' equal to either bound passes, because Compare must be strictly positive or strictly
            ' negative to trigger an error.
            If DateTime.TryParse(formVm.PaymentDate, paymentDate) Then
                If DateTime.Compare(paymentDate, lastDayDate) > 0 Then
                    RetErrors.Add("Validation Date Max|rpaymentdate", "Date of payment has to be on or before 12/31/2019.")
                Else
                    If DateTime.Compare(paymentDate, firstDayDate) < 0 Then
                        RetErrors.Add("Validation Date format|rpaymentdate", "Date of payment must be after 01/01/1900.")
                    End If
                End If

            End If


            If (formVm.IsFatca And String.IsNullOrEmpty(formVm.AccountNumber)) Then
                RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required when FATCA is selected.")
            End If

            ' This suffix is appended to the required-amount message below, and only for corrected
            ' forms.
            Dim correctedOptionalStr = String.Empty
            If formVm.IsCorrected Then
                correctedOptionalStr = " or corrected amount could be zero"
            End If

            'US State
            Dim paramsValidState() As SQLiteParameter = New SQLiteParameter(1) {}
            ' This is the same state lookup as on the other forms: the upper-cased code is sent to
            ' the GetState query. State1 and State2 must not be Nothing because ToUpper is called
            ' on them.
            paramsValidState(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper())
            Dim validState1 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, paramsValidState)

            Dim paramsValidState2() As SQLiteParameter = New SQLiteParameter(1) {}
            paramsValidState2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper())
            Dim validState2 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, paramsValidState2)
            If Not (validState1.Tables(0) Is Nothing And validState2.Tables(0) Is Nothing) Then
                ' Only non-empty codes with no matching row are reported, under the f14a and f14b
                ' keys.
                If validState1.Tables(0).Rows.Count < 1 And (Not String.IsNullOrEmpty(formVm.State1)) Then
                    RetErrors.Add("Valid State|f14a", "State '" & formVm.State1 & "' is invalid.")
                End If
                If validState2.Tables(0).Rows.Count < 1 And (Not String.IsNullOrEmpty(formVm.State2)) Then
                    RetErrors.Add("Valid State|f14b", "State '" & formVm.State2 & "' is invalid.")
                End If
            End If


            If Not String.IsNullOrEmpty(formVm.DistributionCode) Then
                If codeArray.Contains(formVm.DistributionCode) = False Then
                    ' The indexer assignment replaces any existing value under this key instead of
                    ' throwing as Add would.
                    RetErrors("Valid State Box7include|f7a") = "Box 7 is invalid."
                End If
            End If

            ' A corrected form with every amount field empty fails. A single field holding '0'
            ' satisfies the rule, which the appended suffix tells the user.
            If (formVm.IsCorrected AndAlso (String.IsNullOrEmpty(formVm.AmtGrossDistribution) AndAlso
                    String.IsNullOrEmpty(formVm.AmtTaxable) AndAlso
                    String.IsNullOrEmpty(formVm.AmtFederalTax) AndAlso
                    String.IsNullOrEmpty(formVm.AmtCapitalGain) AndAlso
                    String.IsNullOrEmpty(formVm.AmtInsurance) AndAlso
                    String.IsNullOrEmpty(formVm.AmtSecurities) AndAlso
                    String.IsNullOrEmpty(formVm.AmtOther) AndAlso
                    String.IsNullOrEmpty(formVm.AmtTotalContribution) AndAlso
                    String.IsNullOrEmpty(formVm.AmtToIrr) AndAlso
                    String.IsNullOrEmpty(formVm.StateTaxWithheld1) AndAlso
                    String.IsNullOrEmpty(formVm.StateTaxWithheld2) AndAlso
                    String.IsNullOrEmpty(formVm.StateDistribution1) AndAlso
                    String.IsNullOrEmpty(formVm.StateDistribution2) AndAlso
                    String.IsNullOrEmpty(formVm.LocalTaxWithheld1) AndAlso
                    String.IsNullOrEmpty(formVm.LocalTaxWithheld2) AndAlso
                    String.IsNullOrEmpty(formVm.LocalDistribution1) AndAlso
                    String.IsNullOrEmpty(formVm.LocalDistribution2))) Then
                RetErrors("Validation Box 1|f1") = "At least an amount is required" & correctedOptionalStr & "."
            End If


            ' These rules apply to original forms only. A Box 7 code with no real Box 1 amount and
            ' with Boxes 2a and 5 empty is rejected; for example, Box 1 '0' with code '7' and 2a
            ' and 5 blank. A non-empty Box 1 without a code is also rejected. The shared f1 key
            ' cannot collide with the corrected-form entry because the two branches exclude each
            ' other.
            If formVm.IsCorrected = False Then
                If String.IsNullOrEmpty(formVm.AmtGrossDistribution) OrElse Val(formVm.AmtGrossDistribution) = 0 Then
                    If String.IsNullOrEmpty(formVm.AmtTaxable) AndAlso String.IsNullOrEmpty(formVm.AmtInsurance) AndAlso Not String.IsNullOrEmpty(formVm.DistributionCode) Then
                        RetErrors("Validation Box 1|f1") = "You have selected a code in Box 7; you must enter an amount in Box 1."
                    End If
                End If
                If Not (String.IsNullOrEmpty(formVm.AmtGrossDistribution)) AndAlso String.IsNullOrEmpty(formVm.DistributionCode) Then
                    RetErrors("Validation Box 7|f7a") = "You must select a Distribution Code in Box 7."
                End If
            End If


            ' Taxable amount not check boxes
            If Convert.ToDecimal(Val(formVm.AmtTaxable)) > Convert.ToDecimal(Val(formVm.AmtGrossDistribution)) Then
                ' Val reads empty text as 0 and stops at the first non-numeric character. So a 2a
                ' of '500' against a Box 1 of '400' errors, and an empty Box 1 makes any positive
                ' 2a an error.
                RetErrors.Add("Validation Box 2a|f2a", "Box 2a cannot be more than box 1.")
            End If
            ' Box 2a may be left empty only when Taxable amount not determined is checked.
            If formVm.IsNotDetermined = False AndAlso String.IsNullOrEmpty(formVm.AmtTaxable) Then
                RetErrors.Add("Validation Box 2b|f2b1_bit", "You must either enter an amount in Box 2a or check Box 2b Taxable Amount not determined.")
            End If
            ' With not determined checked, Total distribution must not also be checked. Otherwise,
            ' unless IRA/SEP/SIMPLE is checked, Box 2a must be zero or empty, so a 2a of '100'
            ' errors while '0' passes.
            If formVm.IsNotDetermined = True Then
                If formVm.IsTotalDistribution = True Then
                    RetErrors.Add("Validation Box 2b|f2b2_bit", "Only one checkbox in Box 2b is allowed.")
                Else
                    If formVm.IsIraSepSimple = False AndAlso Convert.ToDecimal(Val(formVm.AmtTaxable)) > 0 Then
                        RetErrors.Add("Validation Box 7b|f7b_bit", "You have checked Taxable amount not determined Box 2b, however the IRA/SEP/SIMPLE box is not checked, the taxable amount Box 2a must be zero.")
                    End If
                End If
            End If
            ' Capital gain can not larger than box1
            If Convert.ToDecimal(Val(formVm.AmtCapitalGain)) > Convert.ToDecimal(Val(formVm.AmtGrossDistribution)) Then
                ' This uses the same Val-based comparison as Box 2a: a Box 3 of '250' with a Box 1
                ' of '200' errors.
                RetErrors.Add("Validation Box 3|f3", "Box 3 cannot be greater than box 1.")
            End If
            ' Federal income tax withheld should less than sum of box 1, 3, 5, 6
            If Convert.ToDecimal(Val(formVm.AmtFederalTax)) >
                Convert.ToDecimal(Val(formVm.AmtGrossDistribution)) +
                Convert.ToDecimal(Val(formVm.AmtCapitalGain)) +
                Convert.ToDecimal(Val(formVm.AmtInsurance)) +
                Convert.ToDecimal(Val(formVm.AmtSecurities)) Then
                ' Empty boxes count as zero in the sum. For example, Box 4 '300' with Box 1 '200',
                ' Box 3 '50' and Boxes 5 and 6 empty gives 300 > 250 and errors, while a Box 4 of
                ' '250' would pass.
                RetErrors.Add("Validation Box 4|f4", "Federal income tax withheld box 4 cannot be more the sum of amounts in box 1, 3, 5 and 6.")
            End If
            ' A non-empty Box 11 year must be a number from BeginningYear to SoftwareTaxYear,
            ' inclusive. Text such as "20.5" or "$2025" is reported as incorrect.
            If Not String.IsNullOrEmpty(formVm.FirstYearOfRoth) AndAlso (Not IsNumeric(formVm.FirstYearOfRoth) OrElse Val(formVm.FirstYearOfRoth) > BaseVm.SoftwareTaxYear Or Val(formVm.FirstYearOfRoth) < BeginningYear) Then
                RetErrors.Add("Validation Box 11|f11", "The year in Box 11 is incorrect.")
            End If


            ' Withholding in 12a or 12b needs both the state and the payer's state number in the
            ' same slot. Whitespace-only values count as missing.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                RetErrors.Add("Valid not full state information|f12a", "Please select State and enter Payer's State No. in Box 13.")
            End If
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
                RetErrors.Add("Valid not full state information|f12b", "Please select State and enter Payer's State No. in Box 13.")
            End If

            ' Returns the shared RetErrors, the same object that Valid and ValidImport return.
            Return RetErrors
        End Function

        ''' <summary>
        ''' This is the import path without payer validation. The dictionary returned by ValidForm
        ''' is the same RetErrors object returned here.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099Rvm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
