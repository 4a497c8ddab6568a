' Validates a 1099-DIV form view model and adds each failed rule to RetErrors under a 'message
' id|field key' entry. ValidForm normalizes every box through the Check helpers and writes the
' results back to the model. It then applies cross-box rules, which differ between corrected and
' uncorrected forms. Finally it looks up both state codes in SQLite through DbUtils, using the
' TaxSoftwareConnection connection string. Valid runs the payer, recipient and form checks in that
' order; ValidImport runs recipient and form only.
Imports System.Configuration
Imports System.Data.SQLite
Imports LanraNix.Utilities

Namespace Validation
Public Class Validator1099Div
Inherits ValidatorBase


#Region "Validation"

    ''' <summary>
    ''' Payer, recipient and form errors build up in one RetErrors; ValidForm is a Sub here, so this
    ''' wrapper returns the dictionary.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099DivVm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function


    Public Sub ValidForm(ByRef formVm As IrsForm1099DivVm)
        ' Each amount box is replaced by the value CheckAmtField returns for it, with the
        ' corrected flag passed in; every rule below reads these rewritten values.
        formVm.TotalDividends = CheckAmtField(formVm.TotalDividends, "f1a", formVm.IsCorrected, "")
        formVm.QualifiedDividends = CheckAmtField(formVm.QualifiedDividends, "f1b", formVm.IsCorrected, "")
        formVm.TotalCapital = CheckAmtField(formVm.TotalCapital, "f2a", formVm.IsCorrected, "")
        formVm.Sec1250Gain = CheckAmtField(formVm.Sec1250Gain, "f2b", formVm.IsCorrected, "")
        formVm.Sec1202Gain = CheckAmtField(formVm.Sec1202Gain, "f2c", formVm.IsCorrected, "")
        formVm.Collectibles = CheckAmtField(formVm.Collectibles, "f2d", formVm.IsCorrected, "")
        formVm.NonDividend = CheckAmtField(formVm.NonDividend, "f3", formVm.IsCorrected, "")
        formVm.FederalTax = CheckAmtField(formVm.FederalTax, "f4", formVm.IsCorrected, "")
        formVm.Section199A = CheckAmtField(formVm.Section199A, "f5", formVm.IsCorrected, "")
        formVm.Expenses = CheckAmtField(formVm.Expenses, "f6", formVm.IsCorrected, "")
        formVm.ForeignTax = CheckAmtField(formVm.ForeignTax, "f7", formVm.IsCorrected, "")
        ' Box 8 goes through two passes: ContainsDigit receives the value CheckW2OtherField
        ' already returned.
        formVm.CountryPossession = CheckW2OtherField(formVm.CountryPossession, "f8")
        formVm.CountryPossession = ContainsDigit(formVm.CountryPossession, "f8")
        formVm.CashLiquidation = CheckAmtField(formVm.CashLiquidation, "f9", formVm.IsCorrected, "")
        formVm.NonCashLiquidation = CheckAmtField(formVm.NonCashLiquidation, "f10", formVm.IsCorrected, "")
        formVm.ExemptInterest = CheckAmtField(formVm.ExemptInterest, "f11", formVm.IsCorrected, "")
        formVm.BondInterest = CheckAmtField(formVm.BondInterest, "f12", formVm.IsCorrected, "")
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f15a", formVm.IsCorrected, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f15b", formVm.IsCorrected, "")
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "f14a")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "f14b")

        ' And evaluates both sides; the account number is required only when the FATCA flag is set
        ' and the text is null or empty.
        If formVm.IsFatcaFilingRequirement And String.IsNullOrEmpty(formVm.AccountNumber) Then
            RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required when FATCA is selected.")
        End If
        If formVm.IsCorrected Then
            ' The correction error fires only when CheckAmtZero rejects every one of the seventeen
            ' amount boxes, so one accepted box is enough to pass. Trim is called on each value,
            ' so each must be non-null by this point.
            If Not ValidationList.CheckAmtZero(formVm.TotalDividends.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.QualifiedDividends.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.TotalCapital.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.Sec1250Gain.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.Sec1202Gain.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.Collectibles.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.NonDividend.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.FederalTax.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.Section199A.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.Expenses.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.ForeignTax.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.CashLiquidation.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.NonCashLiquidation.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.ExemptInterest.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.BondInterest.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.StateTaxWithheld1.Trim()) AndAlso Not ValidationList.CheckAmtZero(formVm.StateTaxWithheld2.Trim()) Then
                Dim errorMessage As String
                errorMessage = "Please enter an amount in corrected box. The corrected amount could be zero."
                RetErrors.Add("Validation Correction|fCorrect", errorMessage)
            End If

            ' Val reads the leading number of the text and gives 0 for blank text. In the
            ' corrected branch the test is skipped when 1a is empty or 1b is not positive.
            ' Example: 1a of 100 with 1b of 150 gives 100 < 150 and the error.
            If ValidationList.IsValidIrsAmount(formVm.TotalDividends) And ValidationList.IsValidIrsAmount(formVm.QualifiedDividends) Then
                If Not String.IsNullOrEmpty(formVm.TotalDividends) Then
                    If Val(formVm.QualifiedDividends) > 0 AndAlso Val(formVm.TotalDividends) < Val(formVm.QualifiedDividends) Then
                        RetErrors.Add("Valid box1ab |f1a", "Box 1b cannot exceed the amount in Box 1a.")
                    End If
                End If
            End If

            ' The sum of 2b, 2c and 2d may not exceed 2a; it is tested only when 2a has text and
            ' at least one part is positive. Example: 2a of 500 with 2b 200, 2c 200 and 2d 150
            ' sums to 550 and is flagged.
            If ValidationList.IsValidIrsAmount(formVm.TotalCapital) And ValidationList.IsValidIrsAmount(formVm.Sec1250Gain) And ValidationList.IsValidIrsAmount(formVm.Sec1202Gain) And ValidationList.IsValidIrsAmount(formVm.Collectibles) Then
                If Not String.IsNullOrEmpty(formVm.TotalCapital) Then
                    If Val(formVm.Sec1250Gain) > 0 OrElse Val(formVm.Sec1202Gain) > 0 OrElse Val(formVm.Collectibles) > 0 Then
                        If Val(formVm.TotalCapital) < Val(formVm.Sec1250Gain) + Val(formVm.Sec1202Gain) + Val(formVm.Collectibles) Then
                            RetErrors.Add("Valid box2 |f2a", "Amounts in box 2b+2c+2d must be less than or equal to the amount in box 2a.")
                        End If
                    End If
                End If
            End If
            ' Box 15a plus 15b must stay strictly below 1a plus 3. Example: 15a 60 and 15b 40
            ' against 1a 80 and 3 20 gives 100 >= 100, so equal totals are flagged too. In this
            ' branch both 1a and 3 must be non-empty for the test to run.
            If ValidationList.IsValidIrsAmount(formVm.TotalDividends) And ValidationList.IsValidIrsAmount(formVm.NonDividend) And ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld1) And ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld2) Then
                If Not String.IsNullOrEmpty(formVm.TotalDividends) AndAlso Not String.IsNullOrEmpty(formVm.NonDividend) Then
                    If Val(formVm.StateTaxWithheld1) > 0 OrElse Val(formVm.StateTaxWithheld2) > 0 Then
                        If (Val(formVm.StateTaxWithheld1) + Val(formVm.StateTaxWithheld2)) >= Val(formVm.TotalDividends) + Val(formVm.NonDividend) Then
                            RetErrors.Add("Valid box1a and box3|f15a", "Amounts in box 1a and 3 must be greater than the amount in box 15.")
                        End If
                    End If
                End If
            End If
            ' State tax in either slot requires both its state code (13) and its state id (14);
            ' corrected forms also require the amount to pass IsValidIrsAmount.
            If ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld1) AndAlso Not String.IsNullOrEmpty(formVm.StateTaxWithheld1) Then
                If String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                    RetErrors.Add("Valid not full state information|f13a", "Boxes 13 and 14 are required.")
                End If
            End If
            If ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld2) AndAlso Not String.IsNullOrEmpty(formVm.StateTaxWithheld2) Then
                If String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors.Add("Valid not full state information|f13b", "Boxes 13 and 14 are required.")
                End If
            End If
        End If

        ' Uncorrected forms repeat the cross-box rules without requiring the base boxes to be
        ' non-empty, so a blank base box takes part as 0 through Val.
        If Not formVm.IsCorrected Then
            ' And does not short-circuit; the error needs all six boxes 1a, 2a, 3, 9, 10 and 11 to
            ' be blank or whitespace.
            If String.IsNullOrWhiteSpace(formVm.TotalDividends) And String.IsNullOrWhiteSpace(formVm.TotalCapital) And String.IsNullOrWhiteSpace(formVm.NonDividend) And String.IsNullOrWhiteSpace(formVm.CashLiquidation) And String.IsNullOrWhiteSpace(formVm.NonCashLiquidation) And String.IsNullOrWhiteSpace(formVm.ExemptInterest) Then
                RetErrors.Add("Valid not full state information|f1a", "There must be an amount in one of these boxes: 1a, 2a, 3, 9, 10, and 11.")
            End If

            If ValidationList.IsValidIrsAmount(formVm.TotalDividends) And ValidationList.IsValidIrsAmount(formVm.QualifiedDividends) Then
                ' There is no positive-value guard here: 1b of 0 against 1a of 0 passes, but any
                ' 1b above 1a, including a blank 1a read as 0, is flagged once both pass
                ' IsValidIrsAmount.
                If Val(formVm.TotalDividends) < Val(formVm.QualifiedDividends) Then
                    RetErrors.Add("Valid box1ab |f1a", "Box 1b cannot exceed the amount in Box 1a.")
                End If
            End If
            If ValidationList.IsValidIrsAmount(formVm.TotalCapital) And ValidationList.IsValidIrsAmount(formVm.Sec1250Gain) And ValidationList.IsValidIrsAmount(formVm.Sec1202Gain) And ValidationList.IsValidIrsAmount(formVm.Collectibles) Then
                ' Example: blank 2a with 2b of 10 gives 0 < 10 and is flagged whenever all four
                ' boxes pass IsValidIrsAmount.
                If Val(formVm.TotalCapital) < Val(formVm.Sec1250Gain) + Val(formVm.Sec1202Gain) + Val(formVm.Collectibles) Then
                    RetErrors.Add("Valid box2 |f2a", "Amounts in box 2b+2c+2d must be less than or equal to the amount in box 2a.")
                End If
            End If
            If ValidationList.IsValidIrsAmount(formVm.TotalDividends) And ValidationList.IsValidIrsAmount(formVm.NonDividend) And ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld1) And ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld2) Then
                If Val(formVm.StateTaxWithheld1) > 0 OrElse Val(formVm.StateTaxWithheld2) > 0 Then
                    If (Val(formVm.StateTaxWithheld1) + Val(formVm.StateTaxWithheld2)) >= Val(formVm.TotalDividends) + Val(formVm.NonDividend) Then
                        RetErrors.Add("Valid box1a and box3|f15a", "Amounts in box 1a and 3 must be greater than the amount in box 15.")
                    End If
                End If
            End If

            ' Any non-whitespace text in 15a or 15b triggers the state requirement here, without
            ' the IsValidIrsAmount test used for corrected forms.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
                If String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                    RetErrors.Add("Valid not full state information|f13a", "Boxes 13 and 14 are required.")
                End If
            End If
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
                If String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                    RetErrors.Add("Valid not full state information|f13b", "Boxes 13 and 14 are required.")
                End If
            End If
        End If

        ' Each lookup runs QueryBuilder.GetState with the upper-cased code bound to @StateCode;
        ' ToUpper is called directly, so State1 and State2 must be non-null here.
        Dim parameters1(1) As SQLiteParameter
        parameters1(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper)
        Dim dstaxstate1 As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, parameters1)

        Dim parameters2(1) As SQLiteParameter
        parameters2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper)
        Dim dstaxstate2 As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, parameters2)
        ' The state check is skipped only when both result tables are Nothing. A code is reported
        ' when its query returns no rows, and blank codes are never reported even though they are
        ' still queried.
        If Not (dstaxstate1.Tables(0) Is Nothing And dstaxstate2.Tables(0) Is Nothing) Then
            If dstaxstate1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|f13a", "State '" + formVm.State1 + "' is invalid.")
            End If
            If dstaxstate2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|f13b", "State '" + formVm.State2 + "' is invalid.")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Runs the recipient and form checks only; ValidPayer is not called.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099DivVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
#End Region

End Class
End Namespace
