' Validates one 1099-B form view model and collects failures in RetErrors, which comes from
' ValidatorBase. Each key is a "description|fieldId" string and each value is the message shown to
' the user. ValidForm first normalizes fields through CheckStringField, CheckAmtField and
' CheckStateField and writes each result back into the view model. It then runs either the
' corrected or the original rules, then the rules shared by both, then the state rules. Checkbox
' properties are strings: "True" or "1" means checked, and "False" or "0" means unchecked. Any
' other value, such as an empty string, satisfies neither test. Because some checks use Add and
' others assign through the indexer, the order of the calls decides which message survives for a
' given key.
Imports LanraNix.Utilities

Public Class Validator1099B : Inherits ValidatorBase
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Full validation: payer, then recipient, then the form itself, all writing into the same
    ''' RetErrors collection that is returned.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)
        Me.ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        Me.ValidRecipient(formVm.CurrRecipientVm, Nothing)
        Me.ValidForm(formVm)
        Return Me.RetErrors
    End Function
    ''' <summary>
    ''' Normalizes the box values first so that every later rule sees the cleaned strings. The order
    ''' of the rule sets matters because the shared rules overwrite some keys that the original or
    ''' corrected rules may already have set.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)

        ' Validation for number fields
        formVm.PropertyDescription = Me.CheckStringField(formVm.PropertyDescription, "f1a")
        ' The third argument is fixed at True for boxes 1d, 1e and 8–11 and follows IsCorrected
        ' for the other amounts. Only 1d and 8–11 also pass "1099b".
        formVm.AmtProceeds = Me.CheckAmtField(formVm.AmtProceeds, "f1d", True, "1099b")
        formVm.AmtCost = Me.CheckAmtField(formVm.AmtCost, "f1e", True)
        formVm.AmtMarketDiscount = Me.CheckAmtField(formVm.AmtMarketDiscount, "f1f", formVm.IsCorrected)
        formVm.AmtWashSales = Me.CheckAmtField(formVm.AmtWashSales, "f1g", formVm.IsCorrected)
        formVm.AmtFederalTax = Me.CheckAmtField(formVm.AmtFederalTax, "f4", formVm.IsCorrected)
        formVm.AmtCurrentClosedContract = Me.CheckAmtField(formVm.AmtCurrentClosedContract, "f8", True, "1099b")
        formVm.AmtPriorOpenContract = Me.CheckAmtField(formVm.AmtPriorOpenContract, "f9", True, "1099b")
        formVm.AmtCurrentOpenContract = Me.CheckAmtField(formVm.AmtCurrentOpenContract, "f10", True, "1099b")
        formVm.AmtAggregateProfit = Me.CheckAmtField(formVm.AmtAggregateProfit, "f11", True, "1099b")
        formVm.AmtBartering = Me.CheckAmtField(formVm.AmtBartering, "f13", formVm.IsCorrected)

        ' Validation field for state tax withheld
        formVm.StateTaxWithheld1 = Me.CheckAmtField(formVm.StateTaxWithheld1, "f16a", formVm.IsCorrected)
        formVm.StateTaxWithheld2 = Me.CheckAmtField(formVm.StateTaxWithheld2, "f16b", formVm.IsCorrected)

        ' Validation field for State details
        formVm.StateIdNo1 = Me.CheckStateField(formVm.StateIdNo1, "f15a")
        formVm.StateIdNo2 = Me.CheckStateField(formVm.StateIdNo2, "f15b")
        ' Form8949Code must not be Nothing here because ToUpper is called on it directly.
        ' Upper-casing lets a lowercase entry match the enum names in SharedValidations.
        formVm.Form8949Code = formVm.Form8949Code.ToUpper()

        ' Exactly one of the two rule sets runs, so the "Validation Box required|f1g" key is
        ' written at most once by them. The corrected rules use Add and the original rules use the
        ' indexer.
        If formVm.IsCorrected Then
            CorrectedValidations(formVm)
        Else
            OriginalValidations(formVm)
        End If

        ' Runs for both original and corrected forms, after the branch-specific rules have filled
        ' RetErrors.
        Me.SharedValidations(formVm)
        Me.StateValidations(formVm)

        ValidForm = RetErrors
    End Function
    ''' <summary>
    ''' Rules that apply whatever the IsCorrected value: account number, the Form 8949 code, box 1a,
    ''' date formats and range, the checkbox combinations in boxes 2, 3 and 6, the box 1d
    ''' requirements, and the rule that box 11 equals boxes 8+9+10.
    ''' </summary>
    Private Sub SharedValidations(ByRef formVm As IrsForm1099BVm)
        ' Check account Number
        Dim FirstDay1800 As Date = Date.Parse(FirstDayOf1800)
        ' Both bounds come from strings parsed with Date.Parse, so an unparseable constant throws
        ' here before any rule runs.
        Dim LastDayTY As Date = Date.Parse(LastDayOfTaxYear)

        ' Uses And rather than AndAlso, so both operands are evaluated. The message is added only
        ' when FATCA is set and there is no account number.
        If formVm.IsFatca And String.IsNullOrEmpty(formVm.AccountNumber) Then
            RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required if FATCA Filing Requirement box is checked.")
        End If

        If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
            ' IsAcctNumberValid returns the literal "Valid" on success and otherwise the message
            ' to show. That message replaces any entry under the same key. It cannot collide with
            ' the FATCA message, because that one requires an empty account number.
            Dim acctNumValidationResult As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId,
                                                              formVm.CurrRecipientVm.TaxIdFormatted, "1099-B")
            If acctNumValidationResult <> "Valid" Then
                RetErrors("Valid accountNumber|raccountno") = acctNumValidationResult
            End If
        End If

        ' Form8949Code is not in the Irs 1099 B form
        Dim enumValues As Array = [Enum].GetValues(GetType(TaxSoftware.Enums._99BCodesEnum))
        ' Builds the accepted codes from the enum member names. The None member is stored as "",
        ' so an empty code passes the Contains test below.
        Dim list99BCodes As New List(Of String)()

        For Each enumValue As TaxSoftware.Enums._99BCodesEnum In enumValues
            If enumValue = TaxSoftware.Enums._99BCodesEnum.None Then
                list99BCodes.Add("")
            Else
                list99BCodes.Add(enumValue.ToString())
            End If
        Next

        ' Any exception raised while checking the code reports the same invalid-checkbox error
        ' instead of propagating.
        Try
            If Not list99BCodes.Contains(formVm.Form8949Code.ToUpper()) Then
                RetErrors.Add("Validation FORM8949Code|f8949", "Applicable checkbox on Form 8949 is invalid.")
            End If
        Catch ex As Exception
            RetErrors.Add("Validation FORM8949Code|f8949", "Applicable checkbox on Form 8949 is invalid.")
        End Try

        ' Validation for description of property
        If String.IsNullOrEmpty(formVm.PropertyDescription) Then
            RetErrors.Add("Validation Box f1a|f1a", "Box 1a (Description of property) is required.")
        End If

        ' Temp code only
        If Not IsValidIrsAmount(formVm.AmtCost, "f1e") Or
            Not IsValidIrsAmount(formVm.AmtMarketDiscount, "f1f") Or
            Not IsValidIrsAmount(formVm.AmtWashSales, "f1g") Or
            Not IsValidIrsAmount(formVm.AmtFederalTax, "f4") Or
            Not IsValidIrsAmount(formVm.AmtBartering, "f13") Or
            Not IsValidIrsAmount(formVm.StateTaxWithheld1, "f16a") Or
            Not IsValidIrsAmount(formVm.StateTaxWithheld2, "f16b") Then
        End If

        ' A single variable receives the parsed value from every TryParse below. Each range check
        ' reads it only right after its own parse succeeds.
        Dim [cDate] As Date

        ' Validate date in Box f1b_date D
        If Not String.IsNullOrEmpty(formVm.DateAcquired) Then
            ' A date must both parse and be at least 8 characters long. For example, "1/1/2024" (8
            ' characters) passes this test, while "1/1/24" (6 characters) is rejected even though
            ' it parses.
            If Not Date.TryParse(formVm.DateAcquired, [cDate]) OrElse
            formVm.DateAcquired.Length() < 8 Then
                RetErrors.Add("Validation Box 1b format|f1b_date", "Invalid date format in Box 1b.")
            ElseIf ([cDate] < FirstDay1800 OrElse [cDate] > LastDayTY) Then
                ' Reached only for a parsed date. Anything before FirstDay1800 or after LastDayTY
                ' fails.
                RetErrors.Add("Validation Box 1b format|f1b_date", "The date of Box 1b must be between 1/1/1800 and 12/31/2026.")
            End If
        End If

        ' Validate date in Box f1c_date
        If Not String.IsNullOrEmpty(formVm.DateSold) Then
            ' Same format and range rules as Box 1b, applied to the date sold.
            If Not Date.TryParse(formVm.DateSold, [cDate]) OrElse
            formVm.DateSold.Length() < 8 Then
                RetErrors.Add("Validation Box 1c format|f1c_date", "Invalid date format in Box 1c.")
            ElseIf ([cDate] < FirstDay1800 OrElse [cDate] > LastDayTY) Then
                RetErrors.Add("Validation Box 1b format|f1c_date", "The date of Box 1c must be between 1/1/1800 and 12/31/2026.")
            End If
        End If

        ' Date Sold is required when QOF is checked and Collectibles is not
        If String.IsNullOrEmpty(formVm.DateSold) Then  ' if Date Sold is empty
            ' Requires an empty date sold, QOF explicitly checked and Collectibles explicitly
            ' unchecked. An empty Collectibles value matches neither "False" nor "0", so it does
            ' not trigger the error.
            If formVm.IsQof = "True" OrElse formVm.IsQof = "1" Then ' if QOF checkbox is checked
                If formVm.IsCollectibles = "False" OrElse formVm.IsCollectibles = "0" Then ' if Collectibles check box is unchecked
                    RetErrors.Add("Validation Box 3b|f3b_bit", "Box 1c (Date sold or disposed) is required when QOF is checked in Box 3.")
                End If
            End If
        End If

        ' Collectibles (28%) with QOF checked is invalid
        If formVm.IsQof = "True" OrElse formVm.IsQof = "1" Then
            ' QOF and Collectibles both checked is rejected on its own, whether or not a date sold
            ' is present.
            If formVm.IsCollectibles = "True" OrElse formVm.IsCollectibles = "1" Then
                RetErrors.Add("Validation Box 3b|f3b_bit", """Collectibles"" and ""QOF"" in Box 3 are checked; please check only one.")
            End If
        End If

        ' Collectibles (28%) without QOF requires Proceeds.
        If formVm.IsCollectibles = "True" OrElse formVm.IsCollectibles = "1" Then
            ' Needs Collectibles checked and QOF explicitly unchecked. An empty QOF string skips
            ' the proceeds requirement.
            If formVm.IsQof = "False" OrElse formVm.IsQof = "0" Then
                If String.IsNullOrEmpty(formVm.AmtProceeds) Then
                    RetErrors.Add("Validation Box 3a|f3a_bit", "Box 1d (Proceeds) is required when ""Collectibles"" is checked in Box 3.")
                End If
            End If
        End If

        ' Both branches apply only when DateSold parses as a date and QOF is explicitly unchecked.
        ' Original forms require a positive box 1d, while corrected forms only require that 1d or
        ' 13 has some value.
        If formVm.IsCorrected = False Then

            ' Amount must be greater than zero
            If Date.TryParse(formVm.DateSold, [cDate]) Then
                If formVm.IsQof = "False" OrElse formVm.IsQof = "0" Then ' If QOF CheckBox is not Checked
                    ' AndAlso binds tighter than OrElse, so this reads as (1d empty and 13 empty)
                    ' or Val(1d) <= 0. Val("") is 0, so an empty 1d meets the second part by
                    ' itself. For example, 1d "250.00" passes, and 1d "-5" fails.
                    If String.IsNullOrEmpty(formVm.AmtProceeds) AndAlso
                    String.IsNullOrEmpty(formVm.AmtBartering) OrElse Val(formVm.AmtProceeds) <= 0 Then
                        ' Indexer assignment, so repeated validation of the same form replaces
                        ' this message instead of failing on a duplicate key.
                        RetErrors("Validation Box f1d|f1d") = "Box 1d must be greater than 0."
                    End If
                End If
            End If
        Else
            ' Corrected forms accept zero or negative proceeds. For example, 1d "0" passes,
            ' because only emptiness of both 1d and 13 is tested.
            If Date.TryParse(formVm.DateSold, [cDate]) Then
                If (formVm.IsQof = "False" OrElse formVm.IsQof = "0") Then ' If QOF CheckBox is not Checked

                    If String.IsNullOrEmpty(formVm.AmtProceeds) AndAlso
                    String.IsNullOrEmpty(formVm.AmtBartering) Then
                        RetErrors("Validation Box f1d|f1d") = "Box 1d must have a value."
                    End If
                End If
            End If
        End If

        ' If Box f7 is checked Box f1d should have an value
        If formVm.IsLossNotAllowed = "True" OrElse formVm.IsLossNotAllowed = "1" Then
            ' Box 7 checked needs a positive 1d. Val returns 0 for text it cannot read, so a
            ' non-numeric 1d also fails here.
            If String.IsNullOrEmpty(formVm.AmtProceeds) OrElse Val(formVm.AmtProceeds) <= 0 Then
                RetErrors.Add("Validation Box f7_bit|f7_bit", "An amount greater than zero in Box 1d is required if Box 7 is checked.")
            End If
        End If

        ' Box 2a, if Ordinary is checked, Short term or long term must be checked
        If (formVm.IsOrdinary = "True" OrElse formVm.IsOrdinary = "1") And (formVm.IsLongTerm = "False" OrElse formVm.IsLongTerm = "0") And (formVm.IsShortTerm = "False" OrElse formVm.IsShortTerm = "0") Then
                ' Fires only when Ordinary is checked and both terms are explicitly unchecked. If
                ' either term is empty, the rule is skipped.
                RetErrors.Add("Validation Box 2a|f2a_bit", "If 'Ordinary' in Box 2 is checked, then you must select either 'Short-term gain or loss' or 'Long-term gain or loss' but not both.")
            End If

        ' Box 2b, Long term and short term should not be checked together
        If (formVm.IsLongTerm = "True" OrElse formVm.IsLongTerm = "1") And (formVm.IsShortTerm = "True" OrElse formVm.IsShortTerm = "1") Then
            ' The two term checkboxes are mutually exclusive. The rule in the block above covers
            ' the case where neither is checked.
            RetErrors.Add("Validation Box 2b|f2b_bit", """Short-term gain or loss"" and ""Long-term gain or loss"" are checked; please check only one.")
        End If

        ' Box 6, Gross proceeds and Net proceeds can not be checked together
        If (formVm.IsGrossProceeds = "True" OrElse formVm.IsGrossProceeds = "1") And (formVm.IsNetProceeds = "True" OrElse formVm.IsNetProceeds = "1") Then
                ' Gross and net proceeds are mutually exclusive checkboxes in box 6.
                RetErrors.Add("Validation Box 6|f6a_bit", """Gross proceeds"" and ""Net proceeds"" are checked; please check only one.")
            End If

        ' Show an error if Box 5 and 12 are selected and Cost or other basis box is empty
        If (formVm.IsIrsReported = "True" OrElse formVm.IsIrsReported = "1") AndAlso (formVm.IsNoncovered = "True" OrElse formVm.IsNoncovered = "1") AndAlso String.IsNullOrEmpty(formVm.AmtCost) Then
            ' Only emptiness of 1e is tested, so a value of "0" satisfies the rule when boxes 5
            ' and 12 are both checked.
            RetErrors.Add("Validation Box 12|f12_bit", "If Box 5 and Box 12 are checked, then Box 1e must have a value of zero or greater.")
        End If

        ' Box 11 must be equal to the total of Boxes 8, 9, and 10
        If ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) _
            And ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) _
            And ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) _
            And ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) Then

            ' Reached only when all four contract amounts pass IsValid1099BAmount. This branch
            ' handles all four present, and the Else branch handles at least one of them empty.
            If Not String.IsNullOrEmpty(formVm.AmtAggregateProfit) _
                AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) _
                AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract) _
                AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) Then
                ' All four nonzero: exact decimal comparison. For example, 8=100, 9=50, 10=-30
                ' needs 11=120, and 11=125 produces the error.
                If (Val(formVm.AmtAggregateProfit)) <> 0 AndAlso (Val(formVm.AmtCurrentClosedContract)) <> 0 AndAlso (Val(formVm.AmtPriorOpenContract)) <> 0 AndAlso (Val(formVm.AmtCurrentOpenContract)) <> 0 Then
                    'Ensure that Box 11 is equal to the total of Boxes 8, 9, and 10
                    If Convert.ToDecimal(formVm.AmtAggregateProfit) <> Convert.ToDecimal(formVm.AmtCurrentClosedContract) + Convert.ToDecimal(formVm.AmtPriorOpenContract) + Convert.ToDecimal(formVm.AmtCurrentOpenContract) Then

                        RetErrors("Validation Box 8-11|f8") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                    End If
                ElseIf Val(formVm.AmtAggregateProfit) <> 0 Then
                    ' Box 11 is nonzero but at least one of 8–10 is zero. The sum is compared when
                    ' any of 8–10 is nonzero. For example, 11=100, 8=100, 9=0, 10=0 passes.
                    If (Val(formVm.AmtCurrentClosedContract)) <> 0 OrElse (Val(formVm.AmtPriorOpenContract)) <> 0 OrElse (Val(formVm.AmtCurrentOpenContract)) <> 0 Then
                        ' Val returns a Double, which is converted to Decimal before adding, and
                        ' the Double from box 11 is compared with that sum.
                        If Val(formVm.AmtAggregateProfit) <> Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) + Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) + Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) Then
                            RetErrors("Validation Box 8-11|f9") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                        End If
                    End If
                End If
                ' A nonzero box 11 with 8, 9 and 10 all zero can never match a sum of zero, so it
                ' is reported directly.
                If Val(formVm.AmtAggregateProfit) <> 0 AndAlso (Val(formVm.AmtCurrentClosedContract)) = 0 AndAlso (Val(formVm.AmtPriorOpenContract)) = 0 AndAlso (Val(formVm.AmtCurrentOpenContract)) = 0 Then
                    RetErrors("Validation Box 8-11|f10") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                End If

                ' AndAlso binds tighter than Or, so this is (11 is zero and 8 is nonzero) or 9 is
                ' nonzero or 10 is nonzero. For example, 11="0", 9="20" enters, and the comparison
                ' 0 ≠ 20 sets the error.
                If Val(formVm.AmtAggregateProfit) = 0 AndAlso (Val(formVm.AmtCurrentClosedContract) <> 0) Or (Val(formVm.AmtPriorOpenContract) <> 0) Or (Val(formVm.AmtCurrentOpenContract) <> 0) Then
                    If (Convert.ToDecimal(formVm.AmtAggregateProfit) <> Convert.ToDecimal(formVm.AmtCurrentClosedContract) + Convert.ToDecimal(formVm.AmtPriorOpenContract) + Convert.ToDecimal(formVm.AmtCurrentOpenContract)) Then
                        RetErrors("Validation Box 8-11|f8") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                        Exit Sub
                    End If

                End If
            Else

                ' At least one of boxes 8–10 is empty here. Val treats an empty box as 0 in every
                ' sum below.
                If Not String.IsNullOrEmpty(formVm.AmtAggregateProfit) Then
                    ' Check the condition for formVm.AmtAggregateProfit when others are missing
                    If String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) OrElse String.IsNullOrEmpty(formVm.AmtPriorOpenContract) OrElse String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) Then
                        ' Check the condition for formVm.AmtAggregateProfit when others are missing
                        If Val(formVm.AmtAggregateProfit) <> 0 Then
                            ' A nonzero box among 8–10 is compared against box 11. For example,
                            ' 11=150, 8=100, 9=50 with 10 empty gives 150 = 150, which passes.
                            If (Val(formVm.AmtCurrentClosedContract) <> 0) OrElse (Val(formVm.AmtPriorOpenContract) <> 0) OrElse (Val(formVm.AmtCurrentOpenContract) <> 0) Then
                                If Val(formVm.AmtAggregateProfit) <> Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) + Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) + Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) Then
                                    RetErrors("Validation Box 8-11|f11") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Check when formVm.AmtCurrentClosedContract is empty
                        If Val(formVm.AmtAggregateProfit) <> 0 Then
                            ' Because one of 8–10 is empty, this condition holds whenever 11 is
                            ' nonzero. The comparison again counts empty boxes as 0.
                            If (Val(formVm.AmtCurrentClosedContract) = 0) OrElse (Val(formVm.AmtPriorOpenContract) = 0) OrElse (Val(formVm.AmtCurrentOpenContract) = 0) Then
                                If Val(formVm.AmtAggregateProfit) <> Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) + Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) + Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) Then
                                    RetErrors("Validation Box 8-11|f11") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                                    Exit Sub
                                End If
                            End If
                        End If

                        ' Check when formVm.AmtAggregateProfit is not equal to zero
                        If Val(formVm.AmtAggregateProfit) <> 0 OrElse Val(formVm.AmtCurrentClosedContract) <> 0 AndAlso Val(formVm.AmtPriorOpenContract) <> 0 AndAlso Val(formVm.AmtCurrentOpenContract) <> 0 Then
                            ' Check the equality between formVm.AmtAggregateProfit and the sum of other variables
                            If Val(formVm.AmtAggregateProfit) <> Convert.ToDecimal(Val(formVm.AmtCurrentClosedContract)) + Convert.ToDecimal(Val(formVm.AmtPriorOpenContract)) + Convert.ToDecimal(Val(formVm.AmtCurrentOpenContract)) Then
                                ' Any of these branches that sets the error leaves the method at
                                ' once, so the later checks in this branch do not run.
                                RetErrors("Validation Box 8-11|f11") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."
                                Exit Sub
                            End If
                        End If

                    End If
                End If

                ' With box 11 empty, any filled box among 8–10 is an error even if it sums to
                ' zero. For example, 8="0" with 11 empty is reported.
                If String.IsNullOrEmpty(formVm.AmtAggregateProfit) Then 'If formVm.AmtAggregateProfit is  empty then formVm.AmtCurrentClosedContract, formVm.AmtPriorOpenContract,formVm.AmtCurrentOpenContract
                    'should be empty
                    If Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) OrElse Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract) OrElse Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) Then
                        RetErrors("Validation Box 8-11|f10") = "Box 11 must be equal to the total of Boxes 8, 9, and 10."

                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' For original forms: requires at least one amount among 1d, 1e, 1g, 11 and 13. It also
    ''' rejects a form that uses boxes 8–11 together with the other boxes.
    ''' </summary>
    Private Sub OriginalValidations(ByRef formVm As IrsForm1099BVm)
        ' Set when any of boxes 8–11 holds a valid, non-empty amount.
        Dim Boxf7abOrfh As Boolean = False
        ' Set when any date, amount, checkbox or Form 8949 code outside boxes 8–11 is in use.
        Dim Boxf8toFOrfcode As Boolean = False

        ' Empty means no text at all. A box holding "0" counts as filled here.
        If String.IsNullOrEmpty(formVm.AmtProceeds) AndAlso
            String.IsNullOrEmpty(formVm.AmtCost) AndAlso
            String.IsNullOrEmpty(formVm.AmtWashSales) AndAlso
            String.IsNullOrEmpty(formVm.AmtBartering) AndAlso
            String.IsNullOrEmpty(formVm.AmtAggregateProfit) Then

            RetErrors("Validation Box required|f1g") = "There must be an amount in one of these Boxes: 1d, 1e, 1g, 11 or 13."
        ElseIf String.IsNullOrEmpty(formVm.AmtAggregateProfit) AndAlso (ValidationList.IsValid1099BAmount(formVm.AmtProceeds) And
            (ValidationList.IsValid1099BAmount(formVm.AmtCost)) And
            (ValidationList.IsValid1099BAmount(formVm.AmtWashSales)) And
            (ValidationList.IsValid1099BAmount(formVm.AmtBartering))) AndAlso (Val(formVm.AmtProceeds) + Val(formVm.AmtCost) + Val(formVm.AmtWashSales) + Val(formVm.AmtBartering) = 0) Then
            ' Reached only when box 11 is empty and the four amounts are valid but add up to zero.
            ' For example, 1d="0" with 1e, 1g and 13 empty gives the same error as all boxes
            ' empty.
            RetErrors("Validation Box required|f1g") = "There must be an amount in one of these Boxes: 1d, 1e, 1g, 11 or 13."
        End If
        'Check categories A/B/C/D is not empty
        If ((ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract)) Or
            (ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract)) Or
            (ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract)) Or (ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) AndAlso Not String.IsNullOrEmpty(formVm.AmtAggregateProfit))) Then
            ' Or evaluates every operand, and any single filled contract box is enough. A zero
            ' amount such as "0" still counts.
            Boxf7abOrfh = True
        End If

        ' A checkbox stored as "1" or "True" counts as checked in this test and marks the other
        ' boxes as used.
        If ((Not String.IsNullOrEmpty(formVm.DateAcquired) OrElse
                Not String.IsNullOrEmpty(formVm.DateSold) OrElse
                (ValidationList.IsValid1099BAmount(formVm.AmtProceeds) AndAlso Not String.IsNullOrEmpty(formVm.AmtProceeds)) OrElse
                (IsValidIrsAmount(formVm.AmtCost) AndAlso Not String.IsNullOrEmpty(formVm.AmtCost)) OrElse
                (IsValidIrsAmount(formVm.AmtMarketDiscount) AndAlso Not String.IsNullOrEmpty(formVm.AmtMarketDiscount)) OrElse
                (IsValidIrsAmount(formVm.AmtWashSales) AndAlso Not String.IsNullOrEmpty(formVm.AmtWashSales)) OrElse (formVm.IsLongTerm = "1" OrElse formVm.IsLongTerm = "True")) Or (formVm.IsShortTerm = "1" OrElse formVm.IsShortTerm = "True") Or (formVm.IsOrdinary = "1" OrElse formVm.IsOrdinary = "True") Or (formVm.IsNoncovered = "1" OrElse formVm.IsNoncovered = "True") Or (formVm.IsGrossProceeds = "1" OrElse formVm.IsGrossProceeds = "True") Or (formVm.IsNetProceeds = "1" OrElse formVm.IsNetProceeds = "True") Or
                (formVm.IsLossNotAllowed = "1" OrElse formVm.IsLossNotAllowed = "True") Or (formVm.IsCollectibles = "1" OrElse formVm.IsCollectibles = "True") Or (formVm.IsQof = "1" OrElse formVm.IsQof = "True") Or (formVm.IsIrsReported = "1" OrElse formVm.IsIrsReported = "True") Or (IsValidIrsAmount(formVm.AmtBartering) AndAlso Not String.IsNullOrEmpty(formVm.AmtBartering)) Or
                Not String.IsNullOrWhiteSpace(formVm.Form8949Code)) Then
            ' Unlike the corrected rules, a filled amount counts here even when its value is zero.
            Boxf8toFOrfcode = True
        End If

        If Boxf8toFOrfcode Then
            ' Boxes 8-11 should not be used together with the other boxes.
            If Boxf7abOrfh Then
                ' Added with Add under the f13 field, while the corrected rule reports under f8.
                RetErrors.Add("Validation Box ALL|f13", "If Boxes 8, 9, 10, and 11 are completed, then Boxes 1b-3, 5-7, 12-13, and 'Applicable checkbox on Form 8949' should not be used.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' For corrected forms: only requires that one of 1d, 1e, 1g, 11 or 13 is non-empty. It counts
    ''' boxes as used only when they carry a nonzero or positive value.
    ''' </summary>
    Private Sub CorrectedValidations(ByRef formVm As IrsForm1099BVm)
        Dim Boxf7abOrfh As Boolean = False
        Dim Boxf8toFOrfcode As Boolean = False

        ' There is no zero-sum test here. For example, a corrected form with 1d="0" and the rest
        ' empty passes.
        If String.IsNullOrEmpty(formVm.AmtProceeds) AndAlso
            String.IsNullOrEmpty(formVm.AmtCost) AndAlso
            String.IsNullOrEmpty(formVm.AmtWashSales) AndAlso
            String.IsNullOrEmpty(formVm.AmtAggregateProfit) AndAlso String.IsNullOrEmpty(formVm.AmtBartering) Then
            RetErrors.Add("Validation Box required|f1g", "There must be a value in one of these Boxes: 1d, 1e, 1g, 11, or 13.")
        End If

        'Check categories A/B/C/D are not empty

        If (ValidationList.IsValid1099BAmount(formVm.AmtCurrentClosedContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentClosedContract) AndAlso
            ValidationList.IsValid1099BAmount(formVm.AmtPriorOpenContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtPriorOpenContract) AndAlso
            ValidationList.IsValid1099BAmount(formVm.AmtCurrentOpenContract) AndAlso Not String.IsNullOrEmpty(formVm.AmtCurrentOpenContract) AndAlso
            ValidationList.IsValid1099BAmount(formVm.AmtAggregateProfit) AndAlso Not String.IsNullOrEmpty(formVm.AmtAggregateProfit)) Then
            ' All four of boxes 8–11 must be present and valid, and at least one must be nonzero.
            ' For example, 8–11 all "0" leaves the flag False.
            If (Val(formVm.AmtAggregateProfit) <> 0 OrElse Val(formVm.AmtCurrentClosedContract) <> 0 OrElse Val(formVm.AmtPriorOpenContract) <> 0 OrElse Val(formVm.AmtCurrentOpenContract) <> 0) Then
                Boxf7abOrfh = True
            End If
        End If
        ' Amounts count as used only with a nonzero proceeds value or positive cost, wash-sale,
        ' market-discount or bartering values. Dates, checkboxes and the Form 8949 code count as
        ' they do for original forms.
        If ((Not String.IsNullOrEmpty(formVm.DateAcquired) OrElse
            Not String.IsNullOrEmpty(formVm.DateSold) OrElse
            (ValidationList.IsValid1099BAmount(formVm.AmtProceeds) AndAlso Not String.IsNullOrEmpty(formVm.AmtProceeds) AndAlso Val(formVm.AmtProceeds) <> 0) OrElse
            (IsValidIrsAmount(formVm.AmtCost) AndAlso Not String.IsNullOrEmpty(formVm.AmtCost) AndAlso Val(formVm.AmtCost) > 0) OrElse
            (IsValidIrsAmount(formVm.AmtWashSales) AndAlso Not String.IsNullOrEmpty(formVm.AmtWashSales) AndAlso Val(formVm.AmtWashSales) > 0) OrElse
            (IsValidIrsAmount(formVm.AmtMarketDiscount) AndAlso Not String.IsNullOrEmpty(formVm.AmtMarketDiscount) AndAlso Val(formVm.AmtMarketDiscount) > 0) OrElse (formVm.IsLongTerm = "1" OrElse formVm.IsLongTerm = "True")) Or
            (formVm.IsShortTerm = "1" OrElse formVm.IsShortTerm = "True") Or (formVm.IsOrdinary = "1" OrElse formVm.IsOrdinary = "True") OrElse
            (formVm.IsNoncovered = "1" OrElse formVm.IsNoncovered = "True") Or (formVm.IsGrossProceeds = "1" OrElse formVm.IsGrossProceeds = "True") Or (formVm.IsNetProceeds = "1" OrElse formVm.IsNetProceeds = "True") OrElse
            (formVm.IsLossNotAllowed = "1" OrElse formVm.IsLossNotAllowed = "True") Or (formVm.IsCollectibles = "1" OrElse formVm.IsCollectibles = "True") Or (formVm.IsQof = "1" OrElse formVm.IsQof = "True") OrElse
            (formVm.IsIrsReported = "1" OrElse formVm.IsIrsReported = "True") OrElse
            (IsValidIrsAmount(formVm.AmtBartering) AndAlso Not String.IsNullOrEmpty(formVm.AmtBartering) AndAlso Val(formVm.AmtBartering) > 0) OrElse
            Not String.IsNullOrWhiteSpace(formVm.Form8949Code)) Then
            Boxf8toFOrfcode = True
        End If

        If Boxf8toFOrfcode Then
            ' Boxes 8-11 should not be used together with the other boxes.
            If Boxf7abOrfh Then
                ' Same conflict rule as for original forms, but stricter about which values count
                ' as filled.
                RetErrors.Add("Validation Box ALL|f8", "If Boxes 8, 9, 10, and 11 are completed, then Boxes 1b-3, 5-7, 12-13, and ‘Applicable checkbox on Form 8949’ should not be used.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks each state code against the state table through a parameterized SQLite query. It then
    ''' checks that the state, state ID and state tax withheld for each of the two state sets are
    ''' filled consistently.
    ''' </summary>
    Private Sub StateValidations(ByRef formVm As IrsForm1099BVm)
        Dim dtState As DataSet
        Dim dsState As DataSet

        ' Check if terms are present in State Table or not.
        Dim params As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(1) {}
        ' State1 must not be Nothing because it is upper-cased before binding. Upper-casing means
        ' "ny" and "NY" look up the same row.
        params(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State1.ToUpper())

        ' A lookup with no rows in its first table means the code is unknown.
        dsState = ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params)

        Dim params2 As SQLite.SQLiteParameter() = New SQLite.SQLiteParameter(1) {}
        params2(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State2.ToUpper())

        dtState = ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params2)

        ' Uses And, so both Tables(0) references are evaluated. The row counts below are read
        ' unless both tables are Nothing.
        If Not (dsState.Tables(0) Is Nothing And dtState.Tables(0) Is Nothing) Then
            ' An empty state still runs the query but is never reported, because the emptiness
            ' check excludes it.
            If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|f14a", $"State '{formVm.State1}' is invalid.")
            End If

            If dtState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|f14b", $"State '{formVm.State2}' is invalid.")
            End If
        End If

        ' Validation for state information
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
            ' With no tax withheld, a state and its ID must be given together. A state alone
            ' reports the missing ID, and an ID alone reports the missing state.
            If Not String.IsNullOrWhiteSpace(formVm.State1) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                RetErrors("Valid not full state information|f15a") = "State identification no. in Box 15a is missing."
            ElseIf (String.IsNullOrWhiteSpace(formVm.State1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                RetErrors("Valid not full state information|f14a") = "State name in Box 14a is missing."
            End If
        End If

        ' A valid withheld amount needs both state and ID. For example, 16a "25.00" with a state
        ' but no 15a adds the f16a error, and the rule above is skipped because 16a is non-empty.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso
        (IsValidIrsAmount(formVm.StateTaxWithheld1)) AndAlso
        (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
            RetErrors.Add("Valid not full state information|f16a", "Box 14a and Box 15a are required if Box 16a is filled out.")
        End If

        ' Same pairing rule for the second state set.
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
            If Not String.IsNullOrWhiteSpace(formVm.State2) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                RetErrors("Valid not full state information|f15b") = "State identification no. in Box 15b is missing."
            ElseIf (String.IsNullOrWhiteSpace(formVm.State2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
                RetErrors("Valid not full state information|f14b") = "State name in Box 14b is missing."
            End If
        End If

        ' Same requirement for the second state set when box 16b holds a valid amount.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso
        (IsValidIrsAmount(formVm.StateTaxWithheld2)) AndAlso
        (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
            RetErrors.Add("Valid not full state information|f16b", "Box 14b and Box 15b are required if Box 16b is filled out.")
        End If
    End Sub
    ''' <summary>
    ''' Import path: same as Valid but without the payer check, so only recipient and form rules
    ''' fill RetErrors.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099BVm) As Dictionary(Of String, String)
        Me.ValidRecipient(formVm.CurrRecipientVm, Nothing)
        Me.ValidForm(formVm)
        Return Me.RetErrors
    End Function
End Class
