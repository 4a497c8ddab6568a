' Validates a 1099-INT view model and records failures in RetErrors under "rule|field" keys, where
' the field part is the form's f-prefixed name. Valid checks payer, recipient and form in that
' order, and ValidImport omits the payer. ValidForm first passes each box through the field
' checkers and writes the results back. It then applies one of two mutually exclusive rule sets
' chosen by IsCorrected. The CUSIP check and the state-code lookups run last. Corrected forms
' accept a zero in Boxes 11 and 13 where original forms require a blank.
Imports System.Configuration
Imports LanraNix.TaxSoftware.Common
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.TaxSoftware.ViewModel.ImporterVm
Imports LanraNix.Web
Imports LanraNix.Utilities

Namespace Validation
    Public Class Validator1099Int
        Inherits ValidatorBase

        ''' <summary>
        ''' Returns the shared RetErrors after all three checks, so payer and recipient findings are
        ''' included.
        ''' </summary>
        Public Function Valid(ByRef formVm As IrsForm1099IntVm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        ''' <summary>
        ''' Boxes 1, 3, 8, 10, 11 and 13 always pass True as the third argument, while the other
        ''' boxes pass IsCorrected. Those six are also the boxes from which the original-form rule
        ''' below requires at least one value.
        ''' </summary>
        Public Sub ValidForm(ByRef formVm As IrsForm1099IntVm)

            ' Validate fields that do not have text descriptions in the
            '   FormVm (Numeric fields)
            formVm.InterestIncome = CheckAmtField(formVm.InterestIncome, "f1",
                True, "")
            formVm.EarlyWithdrawal = CheckAmtField(formVm.EarlyWithdrawal,
                "f2", formVm.IsCorrected, "")
            formVm.UsSavingsAndTreas = CheckAmtField(formVm.UsSavingsAndTreas,
                "f3",
                True, "")
            formVm.FederalIncome = CheckAmtField(formVm.FederalIncome,
                "f4", formVm.IsCorrected, "")
            formVm.Investment = CheckAmtField(formVm.Investment,
                "f5", formVm.IsCorrected, "")
            formVm.ForeignTax = CheckAmtField(formVm.ForeignTax,
                "f6", formVm.IsCorrected, "")
            ' Box 7 goes through ContainsDigit instead of CheckAmtField, and its result is written
            ' back like the amounts.
            formVm.ForeignOrUSpossession = ContainsDigit(formVm.ForeignOrUSpossession,
                "f7")
            formVm.TaxExempt = CheckAmtField(formVm.TaxExempt,
                "f8",
                True, "")
            formVm.SpecifiedPrivate = CheckAmtField(formVm.SpecifiedPrivate,
                "f9", formVm.IsCorrected, "")
            formVm.MarketDiscount = CheckAmtField(formVm.MarketDiscount,
                "f10",
                True, "")
            formVm.BondPremium = CheckAmtField(formVm.BondPremium,
                "f11",
                True, "")
            formVm.BondPremiumOnTreasury = CheckAmtField(formVm.BondPremiumOnTreasury,
                "f12", formVm.IsCorrected, "")
            formVm.BondPremiumOnTaxExempt = CheckAmtField(formVm.BondPremiumOnTaxExempt,
                "f13",
                True, "")
            formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1,
                "f17a", formVm.IsCorrected, "")
            formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2,
                "f17b", formVm.IsCorrected, "")

            formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1,
                "f16a")
            formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2,
                "f16b")

            ' Selecting FATCA makes the account number mandatory. The error is keyed to the
            ' raccountno field.
            If formVm.IsFatcaFilingRequirement And String.IsNullOrEmpty(formVm.AccountNumber) Then
                RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required when FATCA is selected.")
            End If

            ' Validation of interdependent fields.
            ' Form 1099-INT cannot have all amount fields empty or zero.
            Dim ruleMsg As String
            ' Every amount is trimmed here, so all fourteen must be non-Nothing on corrected
            ' forms. The error fires only when CheckAmtZero returns False for all fourteen, and it
            ' is keyed to fCorrect.
            If formVm.IsCorrected Then
                If (Not ValidationList.CheckAmtZero(formVm.InterestIncome.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.EarlyWithdrawal.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.UsSavingsAndTreas.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.FederalIncome.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.Investment.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.ForeignTax.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.TaxExempt.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.SpecifiedPrivate.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.MarketDiscount.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.BondPremium.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.BondPremiumOnTreasury.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.BondPremiumOnTaxExempt.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.StateTaxWithheld1.Trim())) AndAlso
                    (Not ValidationList.CheckAmtZero(formVm.StateTaxWithheld2.Trim())) Then

                    ruleMsg = "Please enter an amount in corrected box. The corrected amount could be zero."
                    RetErrors.Add("Validation Correction|fCorrect", ruleMsg)
                End If

                ' On corrected forms only a positive Box 6 demands Box 7. A corrected Box 6 of 0
                ' needs no entry in Box 7.
                If (Not String.IsNullOrEmpty(formVm.ForeignTax)) _
                     AndAlso (Val(formVm.ForeignTax) > 0) And String.IsNullOrEmpty(formVm.ForeignOrUSpossession) Then
                    RetErrors.Add("Valid ForeignPossession|f7",
                                   "Box 7 is required when a value is entered in Box 6.")
                End If

                ' Example: Box 8 "100" and Box 9 "150" both pass IsValidIrsAmount. Since 150 > 0
                ' and 100 < 150, the f8 error is added. A Box 9 of 0 skips the comparison.
                If (ValidationList.IsValidIrsAmount(formVm.TaxExempt) _
                    AndAlso ValidationList.IsValidIrsAmount(formVm.SpecifiedPrivate) _
                   AndAlso (Not String.IsNullOrEmpty(formVm.TaxExempt))) Then

                    If (Val(formVm.SpecifiedPrivate) > 0) Then

                        If (Val(formVm.TaxExempt) < Val(formVm.SpecifiedPrivate)) Then

                            RetErrors.Add("Valid box9 and box8 not full state information|f8",
                                          "The amount entered in Box 9 cannot be greater than the amount entered in Box 8.")
                        End If
                    End If

                End If

                ' Val reads a blank box as 0, so this test is true when Box 8 or Box 9 holds a
                ' positive number. A corrected Box 13 of "0" still passes, because only a positive
                ' value is rejected.
                If (Val(formVm.TaxExempt) > 0 OrElse Val(formVm.SpecifiedPrivate) > 0) Then
                    If (Not String.IsNullOrWhiteSpace(formVm.BondPremiumOnTaxExempt) AndAlso
                        Val(formVm.BondPremiumOnTaxExempt) > 0) Then
                        RetErrors.Add("Valid ForeignPossession|f13",
                                      "There is an amount entered in Box 8 and/or Box 9, therefore Box 13 must be blank or zero.")
                    End If
                End If

                ' Box 1 against Box 11 follows the same pattern: a zero in Box 11 is allowed on a
                ' corrected form.
                If ((Val(formVm.InterestIncome) > 0) AndAlso (Not String.IsNullOrWhiteSpace(formVm.BondPremium)) AndAlso
                    Val(formVm.BondPremium) > 0) Then
                    RetErrors.Add("Valid ForeignPossession|f11",
                                  "There is an amount entered in Box 1, therefore Box 11 must be blank or zero.")
                End If


                ' On corrected forms, CheckAmtZero returning True for the first state-tax line
                ' requires that line's state and state number. The second line below follows the
                ' same rule.
                If ((ValidationList.CheckAmtZero(formVm.StateTaxWithheld1.Trim())) AndAlso ((String.IsNullOrWhiteSpace(formVm.State1)) _
                         Or (String.IsNullOrWhiteSpace(formVm.StateIdNo1)))) Then
                    RetErrors.Add("Valid not full state information|f16a",
                                  "Please enter State in Box 15a and Payer's State Number in Box 16a.")

                End If

                If ((ValidationList.CheckAmtZero(formVm.StateTaxWithheld2.Trim())) AndAlso ((String.IsNullOrWhiteSpace(formVm.State2)) _
                        Or (String.IsNullOrWhiteSpace(formVm.StateIdNo2)))) Then
                    RetErrors.Add("Valid not full state information|f16b",
                                  "Please enter State in Box 15b and Payer's State Number in Box 16b.")

                End If


            End If


            If Not formVm.IsCorrected Then
                ' Original forms need at least one non-blank value among Boxes 1, 3, 8, 10, 11 and
                ' 13. Only whitespace is tested here, so a typed "0" counts as present.
                If (String.IsNullOrWhiteSpace(formVm.InterestIncome)) And
                   (String.IsNullOrWhiteSpace(formVm.UsSavingsAndTreas)) And
                    (String.IsNullOrWhiteSpace(formVm.TaxExempt)) And
                     (String.IsNullOrWhiteSpace(formVm.MarketDiscount)) And
                      (String.IsNullOrWhiteSpace(formVm.BondPremium)) And
                     (String.IsNullOrWhiteSpace(formVm.BondPremiumOnTaxExempt)) Then
                    RetErrors.Add("Valid not full state information|f1",
                                   "There must be an amount in one of these boxes: 1, 3, 8, 10, 11 or 13.")
                End If

                ' On original forms any non-blank Box 6 accepted by IsValidIrsAmount requires Box
                ' 7, with no test that the value is positive.
                If (Not String.IsNullOrWhiteSpace(formVm.ForeignTax) AndAlso ValidationList.IsValidIrsAmount(formVm.ForeignTax)) _
                       And String.IsNullOrEmpty(formVm.ForeignOrUSpossession) Then
                    RetErrors.Add("Valid ForeignPossession|f7",
                                   "Box 7 is required when a value is entered in Box 6.")
                End If


                ' Unlike the corrected rule, Box 9 need not be positive and Box 8 may be blank.
                ' Whenever both pass IsValidIrsAmount, a blank Box 8 is compared as 0 against Box
                ' 9.
                If (ValidationList.IsValidIrsAmount(formVm.TaxExempt) _
                    AndAlso ValidationList.IsValidIrsAmount(formVm.SpecifiedPrivate)) Then

                    If (Val(formVm.TaxExempt) < Val(formVm.SpecifiedPrivate)) Then

                        RetErrors.Add("Valid box9 and box8 not full state information|f8",
                                      "The amount entered in Box 9 cannot be greater than the amount entered in Box 8.")
                    End If

                End If

                If (Val(formVm.TaxExempt) > 0 OrElse Val(formVm.SpecifiedPrivate) > 0) Then
                    ' Once Box 8 or Box 9 is positive, original forms reject any non-blank Box 13,
                    ' including "0".
                    If (Not String.IsNullOrWhiteSpace(formVm.BondPremiumOnTaxExempt)) Then
                        RetErrors.Add("Valid ForeignPossession|f13",
                                      "There is an amount entered in Box 8 and/or Box 9, therefore Box 13 must be blank.")
                    End If
                End If

                ' Likewise, any non-blank Box 11 is rejected when Box 1 is positive.
                If ((Val(formVm.InterestIncome) > 0) AndAlso (Not String.IsNullOrWhiteSpace(formVm.BondPremium))) Then
                    RetErrors.Add("Valid ForeignPossession|f11",
                                  "There is an amount entered in Box 1, therefore Box 11 must be blank.")
                End If

                ' Any non-blank state tax on the first line of an original form needs both Box 15a
                ' and Box 16a. The b line below follows the same rule.
                If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) AndAlso ((String.IsNullOrWhiteSpace(formVm.State1)) _
                        Or (String.IsNullOrWhiteSpace(formVm.StateIdNo1))) Then
                    RetErrors.Add("Valid not full state information|f16a",
                                  "Please enter State in Box 15a and Payer's State Number in Box 16a.")

                End If

                If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2)) AndAlso ((String.IsNullOrWhiteSpace(formVm.State2)) _
                       Or (String.IsNullOrWhiteSpace(formVm.StateIdNo2))) Then
                    RetErrors.Add("Valid not full state information|f16b",
                                  "Please enter State in Box 15b and Payer's State Number in Box 16b.")
                End If
            End If


            ' IsNumeric accepts signed or decimal text such as "-1.5", so such values pass. A
            ' value like "12345678A" adds the f14 error, and an empty CUSIP is allowed.
            If (Not IsNumeric(formVm.TaxExemptAndCusipNo)) And
            (Not String.IsNullOrEmpty(formVm.TaxExemptAndCusipNo)) Then
                RetErrors.Add("Valid CusipNo|f14",
                              "CUSIP number is invalid.  Only numeric characters are allowed. ")
            End If

            Dim Params(1) As SQLite.SQLiteParameter

            ' The state lookups run after all other rules. State1 and State2 must not be Nothing
            ' because ToUpper is called on them. Empty codes are still queried but are never
            ' flagged.
            Params(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State1.ToUpper)
            Dim dsState As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString,
                                                                                        QueryBuilder.GetState, Params)

            Dim Params2(1) As SQLite.SQLiteParameter
            Params2(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State2.ToUpper)
            Dim dsState2 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString,
                                                                                        QueryBuilder.GetState, Params2)

            ' The sub ends early only when neither lookup produced a table, and then the f15a and
            ' f15b checks never run.
            If dsState.Tables(0) Is Nothing And dsState2.Tables(0) Is Nothing Then Exit Sub

            ' A code with no matching row, such as "ZZ", adds an error that quotes that code.
            If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|f15a",
                               "State '" + formVm.State1 + "' is invalid.")
            End If

            If dsState2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|f15b",
                               "State '" + formVm.State2 + "' is invalid.")
            End If

        End Sub
        ''' <summary>
        ''' Recipient and form checks only, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099IntVm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

    End Class
End Namespace
