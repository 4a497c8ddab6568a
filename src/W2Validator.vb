' Checks a W-2 form view-model and collects error messages in the RetErrors collection from
' ValidatorBase, each keyed by a rule name and a field id joined with '|'. Valid runs the payer,
' recipient and form checks in that order, while ValidImport skips the payer check; both return
' that same collection. ValidForm first rewrites each amount, Box 14a text and Box 14b code
' through the base cleaners. It then applies cross-box rules (identity, territories, wage and tax
' limits, Box 12 codes, tipped-occupation codes, state and local data) to those rewritten values.
' On a Dictionary, Add throws for a key already present, so each Add key must be unique within a
' run, while indexer assignment replaces an earlier message.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Takes RetErrors, the field cleaners and the amount tests it calls from ValidatorBase or other
''' shared code; the class declares no fields of its own.
''' </summary>
Public Class W2Validator
    Inherits ValidatorBase
    ''' <summary>
    ''' Full validation for one W-2 entry: the payer that owns the current recipient is checked as
    ''' file-level data, then the recipient, then the form boxes. ValidForm writes cleaned amounts
    ''' back into formVm, so the caller's view-model object is changed as a side effect.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW2Vm) As Generic.Dictionary(Of String, String)
        'File Level Validations
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, "W2")

        'PayeeNameControl Validations
        ValidRecipient(formVm.CurrRecipientVm, "w2")

        'Form W-2 Level Validations
        ValidForm(formVm)

        ' Returns the collection the checks wrote into; an empty result means none of these checks
        ' added a message.
        Return RetErrors
    End Function

    ''' <summary>
    ''' Runs the box-level and cross-box rules in a fixed order. The first block must come first,
    ''' because each CheckAmtField, CheckW2OtherField and CheckTTOC result is stored back on formVm,
    ''' and every later comparison reads those stored values. The code, state and country strings
    ''' are dereferenced with ToUpper, ToLower or Equals, so they must be non-null, though empty is
    ''' allowed.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW2Vm)
        ' Passed only to the Michigan state ID checks for boxes 15a and 15b.
        Dim formId As String = "w2"

        'Box 1
        formVm.Wages = CheckAmtField(formVm.Wages, "f1", False, "W2")

        'Box 2
        formVm.FedTax = CheckAmtField(formVm.FedTax, "f2", False, "W2")

        'Box 3
        formVm.SsWages = CheckAmtField(formVm.SsWages, "f3", True, "W2")

        'Box 4
        formVm.SsTax = CheckAmtField(formVm.SsTax, "f4", True, "W2")

        'Box 5
        formVm.MedicareWagesTips = CheckAmtField(formVm.MedicareWagesTips, "f5", True, "W2")

        'Box 6
        formVm.MedicareTax = CheckAmtField(formVm.MedicareTax, "f6", True, "W2")

        'Box 7
        formVm.SsTips = CheckAmtField(formVm.SsTips, "f7", True, "W2")

        'Box 8
        formVm.AllocatedTips = CheckAmtField(formVm.AllocatedTips, "f8", False, "W2")

        'Box 10
        formVm.DependentCareBenefits = CheckAmtField(formVm.DependentCareBenefits, "f10", False, "W2")

        'Box 11
        formVm.NonqualifiedPlans = CheckAmtField(formVm.NonqualifiedPlans, "f11", False, "W2")

        'Box 12a
        formVm.AmtA = CheckAmtField(formVm.AmtA, "f12a2", True, "W2")

        'Box 12b
        formVm.AmtB = CheckAmtField(formVm.AmtB, "f12b2", True, "W2")

        'Box 12c
        formVm.AmtC = CheckAmtField(formVm.AmtC, "f12c2", True, "W2")

        'Box 12d
        formVm.AmtD = CheckAmtField(formVm.AmtD, "f12d2", True, "W2")

        'Box 14a Other - line 1
        formVm.OtherLine1 = CheckW2OtherField(formVm.OtherLine1, "f14a_Text1")
        ' Each Box 14a line pairs a description cleaned by CheckW2OtherField with an amount. The
        ' two are tied together further down, where a non-blank amount requires its description.
        formVm.OtherAmtLine1 = CheckAmtField(formVm.OtherAmtLine1, "f14a_Amount1", False, "W2")

        'Box 14a Other - line 2
        formVm.OtherLine2 = CheckW2OtherField(formVm.OtherLine2, "f14a_Text2")
        formVm.OtherAmtLine2 = CheckAmtField(formVm.OtherAmtLine2, "f14a_Amount2", False, "W2")

        'Box 14a Other - line 3
        formVm.OtherLine3 = CheckW2OtherField(formVm.OtherLine3, "f14a_Text3")
        formVm.OtherAmtLine3 = CheckAmtField(formVm.OtherAmtLine3, "f14a_Amount3", False, "W2")

        'Box 14b OT
        formVm.TTOC1 = CheckTTOC(formVm.TTOC1, "f14b_1")
        ' Box 14b codes are cleaned here, before the tipped-occupation rules near the end test
        ' them with ValidTippedCode.
        formVm.TTOC2 = CheckTTOC(formVm.TTOC2, "f14b_2")

        'Box 16a
        formVm.StateWages1 = CheckAmtField(formVm.StateWages1, "f16a", True, "W2")

        'Box 16b
        formVm.StateWages2 = CheckAmtField(formVm.StateWages2, "f16b", True, "W2")

        'Box 17a
        formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f17a", True, "W2")

        'Box 17b
        formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f17b", True, "W2")

        'Box 18a
        formVm.LocalWages1 = CheckAmtField(formVm.LocalWages1, "f18a", False, "W2")

        'Box 18b
        formVm.LocalWages2 = CheckAmtField(formVm.LocalWages2, "f18b", False, "W2")

        'Box 19a
        formVm.LocalIncome1 = CheckAmtField(formVm.LocalIncome1, "f19a", False, "W2")

        'Box 19b
        formVm.LocalIncome2 = CheckAmtField(formVm.LocalIncome2, "f19b", False, "W2")

        '------------------------------------------------------------------------------------

        If formVm.CurrRecipientVm.TaxId <> String.Empty Then
            ' IsValidEmployeeTaxId returns a status string. Only the results "Invalid" and "ITIN"
            ' produce a message, and any other result leaves the SSN accepted. The whole check is
            ' skipped when the recipient TaxId is empty, and both branches assign the same key, so
            ' at most one SSN message remains.
            If ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "Invalid" Then
                RetErrors("Validation EmployeeSSN|rfin") = "Employee's SSN is invalid."
            ElseIf ValidationTaxId.IsValidEmployeeTaxId(formVm.CurrRecipientVm.TaxId, True, False) = "ITIN" Then
                ' The ITIN branch points the user to Form 1042-S instead of reporting the number
                ' as malformed.
                RetErrors("Validation EmployeeSSN|rfin") = "You have entered an invalid SSN, if the number is an ITIN, go to taxfilingportal.example and fill out form 1042-S."
            End If
        End If

        'Validation 2016
        If String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast) Then
            ' Uses IsNullOrEmpty, so a last name made only of spaces passes this test.
            RetErrors("Validation Blank EmployeeLastName|LastName,LAST NAME") = "Employee's Last Name is required."
        End If

        ' Validate Kind of Employer
        If formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn = False Then
            ' Reached only for a filer whose TaxId is not flagged as an SSN. Then both Kind of
            ' Employer and Kind of Payer must be non-blank. The rule applies only when the filer
            ' country equals "US" exactly; this comparison is case-sensitive, unlike the recipient
            ' country test below, which lowercases first.
            If String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) OrElse
                String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer) Then
                If formVm.CurrRecipientVm.ParentFilerVm.CountryCode = "US" Then
                    ' Added with Add; this key is used nowhere else in the method.
                    RetErrors.Add("Validation BothKind|kind", "'Kind of Payer' and 'Kind of Employer' are required to file Form W-2.")
                End If
            End If
        End If

        ' Validate Employer business name
        If Not System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName1, "(^[a-zA-Z0-9' '\'\-\.]*$)") Or
            Not System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName2, "(^[a-zA-Z0-9' '\'\-\.]*$)") Then
            ' The pattern allows letters, digits, space, apostrophe, hyphen and period, and it is
            ' anchored at both ends; the * lets an empty name pass. Either name line failing
            ' produces the one message. Regex.IsMatch throws on a null input, so both name lines
            ' must be non-null strings.
            RetErrors.Add("Validation EmployerName Contain", "Invalid Employer Name. Employer's name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
        End If

        ' Ensure Employer TIN is not an SSN.
        If System.Text.RegularExpressions.Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}") Then
            ' The pattern is not anchored, so three digits, dash, two digits, dash, four digits
            ' anywhere in the filer TaxId will match. For example 123-45-6789 is rejected, while
            ' 12-3456789 passes this test.
            RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Employer TIN entered, an SSN cannot be used as the Employer TIN when filing a W-2 form.")
        End If

        ' Ensure Control Number is valid
        If Not String.IsNullOrEmpty(formVm.ControlNo) AndAlso Not W2ControlNumberValid(formVm.ControlNo) Then
            ' A blank Box d skips this check; otherwise W2ControlNumberValid alone decides.
            RetErrors.Add("Validation Control Number|raccountno", "Box d must contain up to 20 characters and only 'space', '-' or '/'.")
        End If

        ' stEmployer is the filer's state, stEmployee holds the recipient's country code, and
        ' stEmployeeState is the recipient's state. All three are used with Equals below, so none
        ' may be null.
        Dim stEmployer As String = formVm.CurrRecipientVm.ParentFilerVm.StateOrProvince
        Dim stEmployee As String = formVm.CurrRecipientVm.CountryCode
        Dim stEmployeeState As String = formVm.CurrRecipientVm.StateOrProvince
        Dim strUSVITextEmployee As String = "Form W-2 cannot be filed with this country: Virgin Islands British."
        ' Country code VG or VI each block the form with the same message.
        If stEmployee.Equals("VG") Or stEmployee.Equals("VI") Then
            RetErrors.Add("Validation EmployeeCountry VG and VI|rstate", strUSVITextEmployee)
        End If
        ' The territory rules run only when the recipient country is "us" in any letter case. The
        ' ElseIf chain tests the employer state first and stops at the first hit, so at most one
        ' territory message is added. When the employer and the employee are both in listed
        ' territories, only the employer key appears. Each match is exact and case-sensitive on
        ' the two-letter code.
        If formVm.CurrRecipientVm.CountryCode.ToLower() = "us" Then
            If stEmployer.Equals("GU") Then
                RetErrors.Add("Validation EmployerState GU|rstate", W2NotAvailTerritories)
            ElseIf stEmployer.Equals("PR") Then
                RetErrors.Add("Validation EmployerState PR|rstate", W2NotAvailTerritories)
            ElseIf stEmployer.Equals("MP") Then
                RetErrors.Add("Validation EmployerState MP|rstate", W2NotAvailTerritories)
            ElseIf stEmployer.Equals("VI") Then
                RetErrors.Add("Validation EmployerState VI|rstate", W2NotAvailTerritories)
            ElseIf stEmployer.Equals("AS") Then
                RetErrors.Add("Validation EmployerState AS|rstate", W2NotAvailTerritories)
            ElseIf stEmployeeState.Equals("GU") Then
                RetErrors.Add("Validation EmployeeState GU|rstate", W2NotAvailTerritories)
            ElseIf stEmployeeState.Equals("PR") Then
                RetErrors.Add("Validation EmployeeState PR|rstate", W2NotAvailTerritories)
            ElseIf stEmployeeState.Equals("MP") Then
                RetErrors.Add("Validation EmployeeState MP|rstate", W2NotAvailTerritories)
            ElseIf stEmployeeState.Equals("VI") Then
                RetErrors.Add("Validation EmployeeState VI|rstate", W2NotAvailTerritories)
            ElseIf stEmployeeState.Equals("AS") Then
                RetErrors.Add("Validation EmployeeState AS|rstate", W2NotAvailTerritories)
            End If
        End If

        ' At least 1 Amount needs to be entered in certain boxes
        If String.IsNullOrEmpty(formVm.Wages) AndAlso
            String.IsNullOrEmpty(formVm.SsWages) AndAlso
            String.IsNullOrEmpty(formVm.MedicareWagesTips) AndAlso
            String.IsNullOrEmpty(formVm.StateWages1) AndAlso
            String.IsNullOrEmpty(formVm.StateWages2) AndAlso
            String.IsNullOrEmpty(formVm.LocalWages1) AndAlso
            String.IsNullOrEmpty(formVm.LocalWages2) AndAlso
            String.IsNullOrEmpty(formVm.AmtA) AndAlso
            String.IsNullOrEmpty(formVm.OtherAmtLine1) AndAlso
            String.IsNullOrEmpty(formVm.OtherAmtLine2) AndAlso
            String.IsNullOrEmpty(formVm.OtherAmtLine3) Then
            ' Fires when all eleven listed amount boxes are empty. The ElseIf below catches
            ' entries that exist but all total zero, for example every non-blank box holding 0,
            ' provided IsValidIrsAmount accepts each listed value. Both branches use the same key
            ' but exclude each other, so Add cannot collide.
            RetErrors.Add("Validation Amounts|f1", "An amount needs to be entered in at least one of the following Boxes:" & ChrW(160) & "1, 3, 5, 12a, 14a, 16, or 18.")
        ElseIf IsValidIrsAmount(formVm.Wages, "") AndAlso
               IsValidIrsAmount(formVm.SsWages, "") AndAlso
               IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso
               IsValidIrsAmount(formVm.StateWages1, "") AndAlso
               IsValidIrsAmount(formVm.StateWages2, "") AndAlso
               IsValidIrsAmount(formVm.LocalWages1, "") AndAlso
               IsValidIrsAmount(formVm.LocalWages2, "") AndAlso
               IsValidIrsAmount(formVm.AmtA, "") AndAlso
               IsValidIrsAmount(formVm.OtherAmtLine1, "") AndAlso
               IsValidIrsAmount(formVm.OtherAmtLine2, "") AndAlso
               IsValidIrsAmount(formVm.OtherAmtLine3, "") AndAlso
               Val(formVm.Wages) + Val(formVm.SsWages) + Val(formVm.MedicareWagesTips) + Val(formVm.StateWages1) + Val(formVm.StateWages2) +
               Val(formVm.LocalWages1) + Val(formVm.LocalWages2) + Val(formVm.AmtA) + Val(formVm.OtherAmtLine1) +
               Val(formVm.OtherAmtLine2) + Val(formVm.OtherAmtLine3) = 0 Then
            ' Val reads each string as a Double, so this is a floating-point total. A single
            ' positive cent in any of these boxes avoids the message.
            RetErrors.Add("Validation Amounts|f1", "An amount needs to be entered in at least one of the following Boxes: 1, 3, 5, 12a, 14a, 16, or 18.")
        End If

        ' For household employers, a positive Social Security wages-plus-tips total below
        ' HouseHoldWageCap is rejected, while a total of zero, or one at or above the cap, passes.
        ' For example, a total of 50 is flagged whenever the cap is above 50. The message text
        ' shows HouseHoldWages for the figure.
        If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.HouseholdEmployer) AndAlso
            IsValidIrsAmount(formVm.SsWages, "") AndAlso
            IsValidIrsAmount(formVm.SsTips, "") AndAlso
            Val(formVm.SsWages) + Val(formVm.SsTips) < HouseHoldWageCap AndAlso
            Val(formVm.SsWages) + Val(formVm.SsTips) > 0 Then
            RetErrors.Add("Validation Box 3 and 7 and pk|f3", "The Social Security Wages (Box 3) and Social Security Tips (Box 7) amount entered is less than the current year minimum of " & HouseHoldWages & ". Enter zeros in Boxes 3, 4 and 7.")

        End If

        ' Applies the same household threshold to Box 5 alone: zero passes, and a positive amount
        ' below HouseHoldWageCap is flagged.
        If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.HouseholdEmployer) AndAlso
            IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso
            Val(formVm.MedicareWagesTips) > 0 AndAlso
            Val(formVm.MedicareWagesTips) < HouseHoldWageCap Then
            RetErrors.Add("Validation Box 5 pk1|f5", "The Medicare Wages (Box 5) entered is less than the current year minimum of " & HouseHoldWages & ". Enter at least " & HouseHoldWages & " or zero in Medicare Wages.")

        End If

        ' For Medicare-government or railroad payers, the f7 message is assigned if Box 3, 4 or 7
        ' is positive and valid, or if any of the three is left empty.
        If formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.MedicareGovtEmp) OrElse
            formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.CT_1_or_Railroad) Then
            If (IsValidIrsAmount(formVm.SsWages, "") AndAlso Val(formVm.SsWages) > 0) OrElse
                (IsValidIrsAmount(formVm.SsTax, "") AndAlso Val(formVm.SsTax) > 0) OrElse
                (IsValidIrsAmount(formVm.SsTips, "") AndAlso Val(formVm.SsTips) > 0) OrElse
                (String.IsNullOrEmpty(formVm.SsWages) OrElse String.IsNullOrEmpty(formVm.SsTax) OrElse String.IsNullOrEmpty(formVm.SsTips)) Then
                RetErrors("Validation Box 7|f7") = "For Kind of Payer Q-Medicare Govt Emp or X-Railroad, Social Security Wages (Box 3), Social Security Tax withheld (Box 4) and Social Security Tips (Box 7) must be zero."

            End If
        End If

        ' Railroad payers only: a valid, positive Box 5 is rejected.
        If IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso
            Val(formVm.MedicareWagesTips) > 0 AndAlso
           formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.CT_1_or_Railroad) Then
            RetErrors.Add("Validation Box 5 pk2|f5", "For Kind of Payer-Railroad, Medicare wages and tips (Box 5) must be zero or blank.")

        End If

        ' Railroad payers only: a valid, positive Box 6 is rejected.
        If IsValidIrsAmount(formVm.MedicareTax, "") AndAlso
            Val(formVm.MedicareTax) > 0 AndAlso
           formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = EnumUtil.GetEnumDescription(KindOfPayerEnum.CT_1_or_Railroad) Then
            RetErrors.Add("Validation Box 6|f6", "For Kind of Payer-Railroad, Medicare tax withheld (Box 6) must be zero or blank.")

        End If

        ' Box 4 needs a base. When Box 3 plus Box 7 reads as zero but Box 4 is positive, the
        ' message is set, except for the two payer kinds matched here by literal description text.
        ' Val is applied without IsValidIrsAmount, so text such as "12abc" is read as 12.
        If ((Val(formVm.SsWages) + Val(formVm.SsTips)) = 0 AndAlso
            Val(formVm.SsTax) > 0) AndAlso
            formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Medicare Govt. Emp." AndAlso
            formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> "Railroad (CT-1)" Then
            RetErrors("Validation Box 3 and 7 and 4|f3") = "Amount in Box 3 or 7 must be greater than zero if Box 4 is greater than zero."

        End If

        ' Running total of the three Box 14a amounts, used by the Box 2 limit. A line that
        ' IsNumeric rejects adds nothing; for example, lines "200", "" and "x" give 200.
        Dim OtherAmount14A As Double = 0

        If IsNumeric(formVm.OtherAmtLine1) Then
            OtherAmount14A = OtherAmount14A + Double.Parse(formVm.OtherAmtLine1)
        End If

        If IsNumeric(formVm.OtherAmtLine2) Then
            OtherAmount14A = OtherAmount14A + Double.Parse(formVm.OtherAmtLine2)
        End If

        If IsNumeric(formVm.OtherAmtLine3) Then
            OtherAmount14A = OtherAmount14A + Double.Parse(formVm.OtherAmtLine3)
        End If

        ' Worked case: with Wages 1000 and a Box 14a total of 200, FedTax 1300 is flagged because
        ' 1300 > 1200, while 1200 passes. Only Box 1 and Box 2 must pass IsValidIrsAmount; the Box
        ' 14a lines enter through the IsNumeric total above.
        If IsValidIrsAmount(formVm.Wages, "f1") AndAlso IsValidIrsAmount(formVm.FedTax, "f2") AndAlso
            Convert.ToDouble(Convert.ToDecimal(Val(formVm.FedTax))) > Convert.ToDouble(Convert.ToDecimal(Val(formVm.Wages))) + OtherAmount14A Then 'Box 2 must be less than or equal to Box1 + Box14(Other)
            RetErrors.Add("Validation Box 1 and Box 14 and Box 2|f2", "Box 2 amount must be less than or equal to combined value of Box 1 + Box 14a.")
        End If

        ' Box 5 must be at least Box 3 plus Box 7 when that sum is nonzero, except for
        ' Medicare-government and railroad payers. For example, Box 3 5000, Box 7 500 and Box 5
        ' 5200 is flagged because 5200 < 5500, while Box 5 5500 passes. The comparison runs on
        ' Decimal values converted from Val.
        If IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso IsValidIrsAmount(formVm.SsWages, "") AndAlso
            IsValidIrsAmount(formVm.SsTips, "") AndAlso
            Convert.ToDecimal(Val(formVm.MedicareWagesTips)) < Convert.ToDecimal(Val(formVm.SsWages)) +
            Convert.ToDecimal(Val(formVm.SsTips)) AndAlso
            Convert.ToDecimal(Val(formVm.SsWages)) + Convert.ToDecimal(Val(formVm.SsTips)) <> 0 AndAlso
            formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <>
            EnumUtil.GetEnumDescription(KindOfPayerEnum.MedicareGovtEmp) AndAlso
            formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer <> EnumUtil.GetEnumDescription(KindOfPayerEnum.CT_1_or_Railroad) Then
            RetErrors.Add("Validation Box 5, 3 and 7|f7", "Medicare wages and tips (Box 5) must be greater than or equal to the sum of Social Security Wages (Box 3) and Social Security Tips (Box 7).")
        End If

        ' Validate Sum of SS Wages and Tips
        If IsValidIrsAmount(formVm.SsWages, "") AndAlso IsValidIrsAmount(formVm.SsTips, "") AndAlso Val(formVm.SsWages) + Val(formVm.SsTips) > Convert.ToDouble(Convert.ToDecimal(SocialWagesAmount)) Then
            ' The Box 3 plus Box 7 total is compared with SocialWagesAmount, while the message
            ' shows SocialWages as text.
            RetErrors.Add("Validation Box 3 and 7|f3", "The sum of Box 3 and Box 7 must not be greater than " & SocialWages & ".")
        End If

        ' Any one of three alternatives sets the Box 4 message. First, Box 4 above
        ' SocialTaxAmount. Second, a non-empty valid Box 1 with Box 4 at least Box 3 plus Box 7
        ' and that sum nonzero. Third, a valid Box 1 that reads as zero with the same Box 4 test.
        ' For example, Box 3 1000, Box 7 0 and Box 4 1000 is flagged because 1000 >= 1000, while
        ' Box 4 62 passes when it is under the maximum.
        If (IsValidIrsAmount(formVm.SsTax, "") AndAlso Val(formVm.SsTax) > Convert.ToDouble(Convert.ToDecimal(SocialTaxAmount))) OrElse (IsValidIrsAmount(formVm.Wages, "f1") AndAlso
                                                                                                                  formVm.Wages.Length > 0 AndAlso
                                                                                                                  IsValidIrsAmount(formVm.SsWages, "") AndAlso
                                                                                                                  IsValidIrsAmount(formVm.SsTax, "") AndAlso
                                                                                                                  IsValidIrsAmount(formVm.SsTips, "") AndAlso
                                                                                                                  Val(formVm.SsTax) >= Val(formVm.SsWages) + Val(formVm.SsTips) AndAlso
                                                                                                                  (Val(formVm.SsWages) + Val(formVm.SsTips)) <> 0) OrElse
           (IsValidIrsAmount(formVm.Wages, "f1") AndAlso
             Val(formVm.Wages) = 0 AndAlso
             IsValidIrsAmount(formVm.SsWages, "") AndAlso
             IsValidIrsAmount(formVm.SsTax, "") AndAlso
             IsValidIrsAmount(formVm.SsTips, "") AndAlso
             Val(formVm.SsTax) >= Val(formVm.SsWages) + Val(formVm.SsTips) AndAlso
             (Val(formVm.SsWages) + Val(formVm.SsTips)) <> 0) Then
            ' Assigned rather than added; the text includes the software tax year and SocialTax.
            RetErrors("Validation Box 4|f4") = "Maximum amount in Box 4 cannot exceed the " & BaseVm.SoftwareTaxYear.ToString() & " allowable value of " & SocialTax & " and must be less than sum of Box 3 and Box 7."

        End If

        ' Validate box 6 <= box 5 / if box 5 has no value box 6 must also have no value
        If Not String.IsNullOrEmpty(formVm.MedicareTax) AndAlso
            IsValidIrsAmount(formVm.MedicareTax, "") AndAlso
            Val(formVm.MedicareTax) <> 0 AndAlso
            (String.IsNullOrEmpty(formVm.MedicareWagesTips) OrElse
             (IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso Val(formVm.MedicareWagesTips) > 0)) AndAlso
            Val(formVm.MedicareTax) >= Val(formVm.MedicareWagesTips) OrElse
            Not String.IsNullOrEmpty(formVm.MedicareTax) AndAlso
            IsValidIrsAmount(formVm.MedicareTax, "") AndAlso
            Val(formVm.MedicareTax) <> 0 AndAlso
            Not String.IsNullOrEmpty(formVm.MedicareWagesTips) AndAlso
            IsValidIrsAmount(formVm.MedicareWagesTips, "") AndAlso
            Val(formVm.MedicareWagesTips) = 0 Then
            ' AndAlso binds tighter than OrElse, so the condition has two alternatives. The first
            ' is a nonzero valid Box 6, with Box 5 empty or positive, and Box 6 at least Box 5:
            ' Box 6 100 against Box 5 50 fails, and so does 50 against 50. The second is a nonzero
            ' valid Box 6 while Box 5 is filled in and reads as zero, such as Box 5 "0" with Box 6
            ' 10.
            RetErrors.Add("Validation Box 5 and Box 6|f6", "Amount in Box 6 must be less than amount in Box 5; If Medicare wages and tips (Box 5) is zero, then Medicare tax withheld (Box 6) must also be zero.")

        End If

        ' Start Verify Box 12 Code entry

        'Validation Programming 2018

        Dim CodeValues As Array = [Enum].GetValues(GetType(W2Box12CodesEnum))
        ' The allowed Box 12 codes are the W2Box12CodesEnum member names. Entries are compared
        ' after ToUpper, so a code matches only if its upper-case form equals a member name
        ' exactly. Adding a member to the enum is enough to accept a new code.
        Dim allowedCodes As New List(Of String)

        For Each codeValue As W2Box12CodesEnum In CodeValues
            ' NA is stored as the empty string, which is what lets a blank Box 12 code pass the
            ' membership tests below.
            If codeValue = W2Box12CodesEnum.NA Then
                allowedCodes.Add("")
            Else
                allowedCodes.Add(codeValue.ToString())
            End If

        Next
        MyMsg.FlushMemory()

        ' Validate box 12a code is populated and is correct
        If Not allowedCodes.Contains(formVm.CodeA.ToUpper) Then
            ' Each of the four codes is tested separately under its own key.
            RetErrors.Add("Validation CodeA|f12a1", "Box 12a Code is invalid.")

        End If
        ' Validate box 12b code is correct

        If Not allowedCodes.Contains(formVm.CodeB.ToUpper) Then
            RetErrors.Add("Validation CodeB|f12b1", "Box 12b Code is invalid.")
        End If
        ' Validate box 12c code is correct
        If Not allowedCodes.Contains(formVm.CodeC.ToUpper) Then
            RetErrors.Add("Validation CodeC|f12c1", "Box 12c Code is invalid.")
        End If

        ' Validate box 12d code is correct
        If Not allowedCodes.Contains(formVm.CodeD.ToUpper) Then
            RetErrors.Add("Validation CodeD|f12d1", "Box 12d Code is invalid.")
        End If

        ' A blank code beside a non-blank amount is reported on the code field. The next test, a
        ' code with a blank amount, is reported on the amount field and fires only when
        ' IsValidIrsAmount accepts that blank value. The same pair repeats for 12b, 12c and 12d
        ' with their own keys.
        If String.IsNullOrEmpty(formVm.CodeA) AndAlso IsValidIrsAmount(formVm.AmtA, "") AndAlso Not String.IsNullOrEmpty(formVm.AmtA) Then
            RetErrors.Add("Validation Box 12aFT|f12a1", "For Box 12a both Code and amount must be entered.")
        End If
        If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso IsValidIrsAmount(formVm.AmtA, "") AndAlso String.IsNullOrEmpty(formVm.AmtA) Then
            RetErrors.Add("Validation Box 12aFT|f12a2", "A corresponding value must be entered if a code is entered in Box 12a.")
        End If

        If String.IsNullOrEmpty(formVm.CodeB) AndAlso IsValidIrsAmount(formVm.AmtB, "") AndAlso Not String.IsNullOrEmpty(formVm.AmtB) Then
            RetErrors.Add("Validation Box 12bFT|f12b1", "For Box 12b both Code and amount must be entered.")
        End If
        If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso IsValidIrsAmount(formVm.AmtB, "") AndAlso String.IsNullOrEmpty(formVm.AmtB) Then
            RetErrors.Add("Validation Box 12bFT|f12b2", "A corresponding value must be entered if a code is entered in Box 12b.")
        End If

        If String.IsNullOrEmpty(formVm.CodeC) AndAlso IsValidIrsAmount(formVm.AmtC, "") AndAlso Not String.IsNullOrEmpty(formVm.AmtC) Then
            RetErrors.Add("Validation Box 12cFT|f12c1", "For Box 12c both Code and amount must be entered.")
        End If
        If Not String.IsNullOrEmpty(formVm.CodeC) AndAlso IsValidIrsAmount(formVm.AmtC, "") AndAlso String.IsNullOrEmpty(formVm.AmtC) Then
            RetErrors.Add("Validation Box 12cFT|f12c2", "A corresponding value must be entered if a code is entered in Box 12c.")
        End If

        If String.IsNullOrEmpty(formVm.CodeD) AndAlso IsValidIrsAmount(formVm.AmtD, "") AndAlso Not String.IsNullOrEmpty(formVm.AmtD) Then
            RetErrors.Add("Validation Box 12dFT|f12d1", "For Box 12d both Code and amount must be entered.")
        End If
        If Not String.IsNullOrEmpty(formVm.CodeD) AndAlso IsValidIrsAmount(formVm.AmtD, "") AndAlso String.IsNullOrEmpty(formVm.AmtD) Then
            RetErrors.Add("Validation Box 12dFT|f12d2", "A corresponding value must be entered if a code is entered in Box 12d.")
        End If

        ' Codes must be filled in order: 12b needs 12a, 12c needs 12a and 12b, and 12d needs all
        ' three before it. Each order message has a different field suffix, so the shared prefix
        ' does not make the keys collide. Only the codes are checked here, not the amounts.
        If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso String.IsNullOrEmpty(formVm.CodeA) Then
            RetErrors.Add("Validation Box 12Code Order|f12a1", "12b cannot be filled in unless 12a is filled.")
        End If

        If Not String.IsNullOrEmpty(formVm.CodeC) Then
            If String.IsNullOrEmpty(formVm.CodeA) OrElse String.IsNullOrEmpty(formVm.CodeB) Then
                RetErrors.Add("Validation Box 12Code Order|f12b1", "12c cannot be filled in unless 12a and 12b are filled.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.CodeD) Then
            If String.IsNullOrEmpty(formVm.CodeA) OrElse String.IsNullOrEmpty(formVm.CodeB) OrElse String.IsNullOrEmpty(formVm.CodeC) Then
                RetErrors.Add("Validation Box 12Code Order|f12c1", "12d cannot be filled in unless 12a, 12b and 12c are filled.")
            End If
        End If


        ' Validate Duplicate Box 12 Codes
        If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso Not String.IsNullOrEmpty(formVm.CodeB) Then
            ' Six pairwise comparisons cover every pair of the four codes, ignoring case through
            ' ToUpper. Blanks are skipped, so two empty codes never count as duplicates.
            If formVm.CodeA.ToUpper = formVm.CodeB.ToUpper Then
                RetErrors.Add("Duplicate CodeAB|f12a1", "The Box 12a Code cannot use the same code as the Box 12b Code.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso Not String.IsNullOrEmpty(formVm.CodeC) Then
            If formVm.CodeA.ToUpper = formVm.CodeC.ToUpper Then
                RetErrors.Add("Duplicate CodeAC|f12a1", "The Box 12a Code cannot use the same code as the Box 12c Code.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CodeA) AndAlso Not String.IsNullOrEmpty(formVm.CodeD) Then
            If formVm.CodeA.ToUpper = formVm.CodeD.ToUpper Then
                RetErrors.Add("Duplicate CodeAD|f12a1", "The Box 12a Code cannot use the same code as the Box 12d Code.")
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso Not String.IsNullOrEmpty(formVm.CodeC) Then
            If formVm.CodeB.ToUpper = formVm.CodeC.ToUpper Then
                RetErrors.Add("Duplicate CodeBC|f12b1", "The Box 12b Code cannot use the same code as the Box 12c Code.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CodeB) AndAlso Not String.IsNullOrEmpty(formVm.CodeD) Then
            If formVm.CodeB.ToUpper = formVm.CodeD.ToUpper Then
                RetErrors.Add("Duplicate CodeBD|f12b1", "The Box 12b Code cannot use the same code as the Box 12d Code.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.CodeC) AndAlso Not String.IsNullOrEmpty(formVm.CodeD) Then
            If formVm.CodeC.ToUpper = formVm.CodeD.ToUpper Then
                RetErrors.Add("Duplicate CodeCD|f12c1", "The Box 12c Code cannot use the same code as the Box 12d Code.")
            End If
        End If

        ' The FF limit applies to whichever box carries code FF, in either case. One
        ' message is added, always pointing at f12a2, whichever box exceeded Code12FfAmount.
        If (formVm.CodeA.ToUpper = "FF" AndAlso IsValidIrsAmount(formVm.AmtA, "") AndAlso Val(formVm.AmtA) > Code12FfAmount) OrElse
            (formVm.CodeB.ToUpper = "FF" AndAlso IsValidIrsAmount(formVm.AmtB, "") AndAlso Val(formVm.AmtB) > Code12FfAmount) OrElse
            (formVm.CodeC.ToUpper = "FF" AndAlso IsValidIrsAmount(formVm.AmtC, "") AndAlso Val(formVm.AmtC) > Code12FfAmount) OrElse
            (formVm.CodeD.ToUpper = "FF" AndAlso IsValidIrsAmount(formVm.AmtD, "") AndAlso Val(formVm.AmtD) > Code12FfAmount) Then
            RetErrors.Add("Validation Code 12 Amount|f12a2", "The maximum amount in Box 12 cannot exceed " & Code12FFLimit & " when code FF is selected.")

        End If

        ' A Box 14a amount needs its description. For each of the three lines, the message is
        ' keyed to the amount field, not the text field.
        If String.IsNullOrEmpty(formVm.OtherLine1) AndAlso IsValidIrsAmount(formVm.OtherAmtLine1, "") AndAlso Not String.IsNullOrEmpty(formVm.OtherAmtLine1) Then
            RetErrors.Add("Validation 14a Line 1 Text|f14a_Amount1", "Box 14a Other description is required when Box 14a Other Monetary Amount is not blank.")

        End If

        If String.IsNullOrEmpty(formVm.OtherLine2) AndAlso IsValidIrsAmount(formVm.OtherAmtLine2, "") AndAlso Not String.IsNullOrEmpty(formVm.OtherAmtLine2) Then
            RetErrors.Add("Validation 14a Line 2 Text|f14a_Amount2", "Box 14a Other description is required when Box 14a Other Monetary Amount is not blank.")

        End If

        If String.IsNullOrEmpty(formVm.OtherLine3) AndAlso IsValidIrsAmount(formVm.OtherAmtLine3, "") AndAlso Not String.IsNullOrEmpty(formVm.OtherAmtLine3) Then
            RetErrors.Add("Validation 14a Line 3 Text|f14a_Amount3", "Box 14a Other description is required when Box 14a Other Monetary Amount is not blank.")

        End If

        'Validations for 14B
        Dim isTP As Boolean = False

        ' TP in any Box 12 code, in any letter case, turns on the Box 14b requirements below.
        ' Equals is called on each code, so none may be null.
        If formVm.CodeA.Equals("TP", StringComparison.CurrentCultureIgnoreCase) OrElse
            formVm.CodeB.Equals("TP", StringComparison.CurrentCultureIgnoreCase) OrElse
            formVm.CodeC.Equals("TP", StringComparison.CurrentCultureIgnoreCase) OrElse
            formVm.CodeD.Equals("TP", StringComparison.CurrentCultureIgnoreCase) Then
            isTP = True
        End If

        If Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso
            Not ValidTippedCode(formVm.TTOC1) Then
            ' Each non-blank Box 14b code must pass ValidTippedCode on its own.
            RetErrors.Add("Invalid TTOC1|f14b_1", "Box 14b Treasury Tipped Occupation Code 1 (TTOC) has an invalid code.")
        End If

        If Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso
            Not ValidTippedCode(formVm.TTOC2) Then
            RetErrors.Add("Invalid TTOC2|f14b_2", "Box 14b Treasury Tipped Occupation Code 2 (TTOC) has an invalid code.")
        End If

        ' With TP present, at least one of the two Box 14b codes must be filled. Validity is not
        ' required here, because the invalid-code messages above already cover it.
        If isTP AndAlso String.IsNullOrEmpty(formVm.TTOC1) AndAlso String.IsNullOrEmpty(formVm.TTOC2) Then
            RetErrors.Add("Missing TTOC|f14b_1", "Box 14b must have a Treasury Tipped Occupation Code (TTOC) entered when code ‘TP’ is entered in Box 12.")
        End If

        ' Without TP, any valid Box 14b code is rejected. An invalid code already has its own
        ' message and does not also trigger this one.
        If Not isTP Then
            If (Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso
                ValidTippedCode(formVm.TTOC1)) OrElse
                (Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso
                ValidTippedCode(formVm.TTOC2)) Then
                RetErrors.Add("Missing related Box 12|f14b_2", "Box 12 must have code ‘TP’ when a Treasury Tipped Occupation Code (TTOC) is entered in Box 14b.")
            End If
        End If

        ' The duplicate test runs only when both codes are non-blank and valid. It compares the
        ' strings as CheckTTOC left them.
        If Not String.IsNullOrEmpty(formVm.TTOC1) AndAlso
            Not String.IsNullOrEmpty(formVm.TTOC2) AndAlso
            ValidTippedCode(formVm.TTOC1) AndAlso
            ValidTippedCode(formVm.TTOC2) AndAlso
            formVm.TTOC1 = formVm.TTOC2 Then
            RetErrors.Add("Duplicate TTOC|f14b_1", "Box 14b cannot have the same Treasury Tipped Occupation Code (TTOC) entered in both boxes.")
        End If

        ' Validate state ID Numbers

        ' Validate state State code A
        Dim params5(1) As SQLite.SQLiteParameter
        ' The Box 15a state code is looked up with GetUSstateRecordByCode; ToUpper makes the
        ' lookup independent of the letter case typed.
        params5(0) = New SQLite.SQLiteParameter("@StateCode", formVm.StateCode1.ToUpper)

        ' The first table of this result is used below both for the row count, which tells whether
        ' the code is known, and for the state Name shown in the direct-filing message.
        Dim ds15StateId As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params5)

        Dim params6(1) As SQLite.SQLiteParameter
        params6(0) = New SQLite.SQLiteParameter("@StateCode", formVm.StateCode2.ToUpper)

        Dim ds16StateId As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetUSstateRecordByCode, params6)


        If ds15StateId.Tables(0) Is Nothing And ds16StateId.Tables(0) Is Nothing Then
        Else
            ' An unknown code is reported only when the code is non-blank, for example "State 'ZZ'
            ' is invalid." A known code with direct state filing selected is then checked with
            ' IsStateEligibleForW2, and the message names the state from the Name column of the
            ' first row.
            If ds15StateId.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(UCase(formVm.StateCode1)) Then
                RetErrors.Add("Valid State|f15a", "State '" & UCase(formVm.StateCode1) & "' is invalid.")
            ElseIf ds15StateId.Tables(0).Rows.Count > 0 And formVm.IsStateFiling1 = True And Not IsStateEligibleForW2(UCase(formVm.StateCode1)) Then
                RetErrors.Add("Valid StateDirect|f15a_bit", "Direct State Filing is not supported for the State of " &
                            ds15StateId.Tables(0).Rows(0)("Name").ToString &
                            " (" & UCase(formVm.StateCode1) & ").")
            End If

            ' The same two checks for Box 15b, under f15b keys.
            If ds16StateId.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(UCase(formVm.StateCode2)) Then
                RetErrors.Add("Valid State|f15b", "State '" & UCase(formVm.StateCode2) & "' is invalid.")
            ElseIf ds16StateId.Tables(0).Rows.Count > 0 And formVm.IsStateFiling2 = True And Not IsStateEligibleForW2(UCase(formVm.StateCode2)) Then
                RetErrors.Add("Valid StateDirect|f15b_bit", "Direct State Filing is not supported for the State of " &
                            ds16StateId.Tables(0).Rows(0)("Name").ToString &
                            " (" & UCase(formVm.StateCode2) & ").")
            End If

        End If


        ' Without direct filing, Box 15a must agree with Box 16a. When Box 16a is blank, the state
        ' code and state ID must be both blank or both filled, so exactly one of them filled is an
        ' error. When Box 16a holds a valid amount, both are required. The two branches exclude
        ' each other, so the shared f16a key is added at most once here.
        If (Not formVm.IsStateFiling1) Then
            If (String.IsNullOrWhiteSpace(formVm.StateWages1)) Then
                If (String.IsNullOrWhiteSpace(formVm.StateCode1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1)) OrElse
                    (Not String.IsNullOrWhiteSpace(formVm.StateCode1) AndAlso String.IsNullOrWhiteSpace(formVm.StateId1)) Then
                    RetErrors.Add("Valid not full state information|f16a", "Please enter State and Employer's State ID Number in Box 15a.")
                End If
            Else
                If Not String.IsNullOrWhiteSpace(formVm.StateWages1) AndAlso IsValidIrsAmount(formVm.StateWages1, "") AndAlso (String.IsNullOrWhiteSpace(formVm.StateCode1) Or String.IsNullOrWhiteSpace(formVm.StateId1)) Then
                    RetErrors.Add("Valid not full state information|f16a", "State and Employer's State ID number in Box 15a are required when there is a value in Box 16a 'State wages, tips, etc.'.")
                End If
            End If
        End If

        ' The same pairing rules for Box 15b against Box 16b.
        If (Not formVm.IsStateFiling2) Then
            If (String.IsNullOrWhiteSpace(formVm.StateWages2)) Then
                If (String.IsNullOrWhiteSpace(formVm.StateCode2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2)) OrElse
                    (Not String.IsNullOrWhiteSpace(formVm.StateCode2) AndAlso String.IsNullOrWhiteSpace(formVm.StateId2)) Then
                    RetErrors.Add("Valid not full state information|f16b", "Please enter State and Employer's State ID Number in Box 15b.")
                End If
            Else
                If Not String.IsNullOrWhiteSpace(formVm.StateWages2) AndAlso IsValidIrsAmount(formVm.StateWages2, "") AndAlso
                    (String.IsNullOrWhiteSpace(formVm.StateCode2) Or String.IsNullOrWhiteSpace(formVm.StateId2)) Then
                    RetErrors.Add("Valid not full state information|f16b", "State and Employer's State ID number in Box 15b are required when there is a value in Box 16b 'State wages, tips, etc.'.")
                End If
            End If
        End If

        'validate state id
        If formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DistrictOfColumbia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidWashingtonDcID(formVm.StateId1) Then
            ' The first state whose ID fails its own validator jumps to AddStateIdErr, so all
            ' listed states share the one message assigned there. A blank state ID skips every
            ' state's test. Iowa, Virginia and South Carolina also receive the filer TaxId, and
            ' Michigan receives formId. A code that matches no DirectStateFilingList description
            ' in this chain gets no ID format check here.
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Arkansas) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidArkansasID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Colorado) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidColoradoID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Delaware) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidDelawareID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Georgia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidGeorgiaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Iowa) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidIowaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Illinois) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidIllinoisID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Kansas) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidKansasID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Louisiana) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidLouisianaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Michigan) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidMichiganID(formVm.StateId1, formId) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Minnesota) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidMinnesotaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Missouri) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidMissouriID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Mississippi) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidMississippiID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Montana) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidMontanaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NorthCarolina) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NorthDakota) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidNorthDakotaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Nebraska) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidNebraskaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Oklahoma) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidOklahomaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Pennsylvania) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidPennsylvaniaID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RhodeIsland) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidRhodeIslandID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Utah) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidUtahID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Virginia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidVirginiaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Vermont) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidVermontID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Wisconsin) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidWisconsinID(formVm.StateId1) Then
            GoTo AddStateIdErr
        ElseIf formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SouthCarolina) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId1, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
AddStateIdErr:
            ' Assigned, not added, so this key can be written again without error; the Kentucky
            ' check just below can replace this text.
            RetErrors("Valid not full state information|f15a") = "Please enter a valid Employer’s State ID Number in Box 15a."
        End If

        ' Kentucky is handled outside the chain because its message adds the leading-zeros hint
        ' for six-digit numbers. It assigns the same f15a key, replacing any generic message.
        If formVm.StateCode1.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Kentucky) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId1) AndAlso Not ValidationStateID.ValidKentuckyID(formVm.StateId1) Then
            RetErrors("Valid not full state information|f15a") = "Please enter a valid Employer's State ID Number in Box 15a. If your number has six digits, add three leading zeros to the beginning of the Employer's State ID number."
        End If

        'validate state id
        If formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.DistrictOfColumbia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidWashingtonDcID(formVm.StateId2) Then
            ' Box 15b repeats the Box 15a chain, using StateId2 and the AddStateIdErr2 label.
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Arkansas) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidArkansasID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Colorado) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidColoradoID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Delaware) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidDelawareID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Georgia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidGeorgiaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Iowa) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidIowaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Illinois) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidIllinoisID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Kansas) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidKansasID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Louisiana) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidLouisianaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Michigan) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMichiganID(formVm.StateId2, formId) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Minnesota) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMinnesotaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Missouri) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMissouriID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Mississippi) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMississippiID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Montana) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidMontanaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NorthCarolina) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidNorthCarolinaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.NorthDakota) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidNorthDakotaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Nebraska) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidNebraskaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Oklahoma) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidOklahomaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Pennsylvania) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidPennsylvaniaID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.RhodeIsland) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidRhodeIslandID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Utah) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidUtahID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Virginia) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidVirginiaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Vermont) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidVermontID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Wisconsin) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidWisconsinID(formVm.StateId2) Then
            GoTo AddStateIdErr2
        ElseIf formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.SouthCarolina) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidSouthCarolinaID(formVm.StateId2, formVm.CurrRecipientVm.ParentFilerVm.TaxId) Then
AddStateIdErr2:
            RetErrors("Valid not full state information|f15b") = "Please enter a valid Employer’s State ID Number in Box 15b."
        End If

        'ValidKentuckyID
        If formVm.StateCode2.ToUpper() = EnumUtil.GetEnumDescription(DirectStateFilingList.Kentucky) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateId2) AndAlso Not ValidationStateID.ValidKentuckyID(formVm.StateId2) Then
            ' As with Box 15a, this Kentucky text replaces the generic f15b message under the same
            ' key.
            RetErrors("Valid not full state information|f15b") = "Please enter a valid Employer's State ID Number in Box 15b. If your number has six digits, add three leading zeros to the beginning of the Employer's State ID number."
        End If


        ' Validate State Code 1
        If Not String.IsNullOrEmpty(formVm.StateCode1) AndAlso Not W2Territory(formVm.StateCode1) Then 'states don't have Q kind of payer
            ' A non-blank code that W2Territory rejects gets its own key, separate from the
            ' unknown-state message from the database lookup.
            RetErrors("Validation StateCodeA|f15a") = "Please enter a valid State Code in Box 15a."
        End If

        ' Validate State Code 2
        If Not String.IsNullOrEmpty(formVm.StateCode2) AndAlso Not W2Territory(formVm.StateCode2) Then ' states don't have Q kind of payer
            RetErrors("Validation StateCodeB|f15b") = "Please enter a valid State Code in Box 15b."
        End If

        ' Without direct filing, a Box 17a amount requires Box 16a, the state ID and the state
        ' code. The message is assigned to the f16a key used above, so it replaces any earlier Box
        ' 15a/16a message instead of failing as a duplicate Add.
        If Not formVm.IsStateFiling1 AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIncome1) Then
            If String.IsNullOrWhiteSpace(formVm.StateWages1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateId1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateCode1) Then
                RetErrors("Valid not full state information|f16a") = "A value is required in Boxes 15a and 16a when Box 17a is filled out."
            End If
        End If

        ' The same rule for Box 17b, replacing any earlier f16b message.
        If Not formVm.IsStateFiling2 AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIncome2) Then
            If String.IsNullOrWhiteSpace(formVm.StateWages2) OrElse
                String.IsNullOrWhiteSpace(formVm.StateId2) OrElse
                String.IsNullOrWhiteSpace(formVm.StateCode2) Then
                RetErrors("Valid not full state information|f16b") = "A value is required in Boxes 15b and 16b when Box 17b is filled out."
            End If
        End If

        ' Validate Local Income and Local Wages Values
        If IsValidIrsAmount(formVm.LocalIncome1, "") AndAlso
            IsValidIrsAmount(formVm.LocalWages1, "") Then
            ' Checked only when both local amounts pass IsValidIrsAmount. A nonzero Box 19a larger
            ' than a filled Box 18a is flagged, for example 150 against 100. A nonzero Box 19a
            ' with Box 18a empty gets the other message. The two tests need Box 18a filled and
            ' empty respectively, so they never both Add the shared key.
            If Not String.IsNullOrEmpty(formVm.LocalIncome1) AndAlso
                Val(formVm.LocalIncome1) <> 0 AndAlso
                Not String.IsNullOrEmpty(formVm.LocalWages1) AndAlso
                Val(formVm.LocalIncome1) > Val(formVm.LocalWages1) Then
                RetErrors.Add("Validation Box 18a and Box 19a|f18a", "Amount in Box 19a must be less than or equal to amount in Box 18a.")
            End If

            If Not String.IsNullOrEmpty(formVm.LocalIncome1) AndAlso
                Val(formVm.LocalIncome1) <> 0 AndAlso
                String.IsNullOrEmpty(formVm.LocalWages1) Then
                RetErrors.Add("Validation Box 18a and Box 19a|f18a", "A value is required in Box 18a when Box 19a is filled out.")
            End If
        End If

        If IsValidIrsAmount(formVm.LocalIncome2, "") AndAlso
            IsValidIrsAmount(formVm.LocalWages2, "") Then
            ' The same pair of rules for Boxes 18b and 19b.
            If Not String.IsNullOrEmpty(formVm.LocalIncome2) AndAlso
                Val(formVm.LocalIncome2) <> 0 AndAlso
                Not String.IsNullOrEmpty(formVm.LocalWages2) AndAlso
                Val(formVm.LocalIncome2) > Val(formVm.LocalWages2) Then
                RetErrors.Add("Validation Box 18b and Box 19b|f18b", "Amount in Box 19b must be less than or equal to amount in Box 18b.")
            End If

            If Not String.IsNullOrEmpty(formVm.LocalIncome2) AndAlso
                Val(formVm.LocalIncome2) <> 0 AndAlso
                String.IsNullOrEmpty(formVm.LocalWages2) Then
                RetErrors.Add("Validation Box 18a and Box 19b|f18b", "A value is required in Box 18b when Box 19b is filled out.")
            End If
        End If

        ' Direct-to-State filing for Box 15a needs the state code, state ID, state income and
        ' state wages all non-blank; the message is assigned under its own key.
        If formVm.IsStateFiling1 Then
            If (String.IsNullOrWhiteSpace(formVm.StateCode1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateId1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateIncome1) OrElse
                String.IsNullOrWhiteSpace(formVm.StateWages1)) Then
                RetErrors("Valid not full state Direct File|f15a") = "State, Employer's state ID number, State wages, tips, etc., and State income tax cannot be blank when Direct-to-State filing is selected."
            End If

            ' For a VA code with a state ID, state income must also read as nonzero through Val,
            ' so "0" or "0.00" is rejected. This uses a separate f15aNum key, so both
            ' direct-filing messages can appear together.
            If formVm.StateCode1.ToUpper.Equals("VA") AndAlso
                Not String.IsNullOrWhiteSpace(formVm.StateId1) Then
                If String.IsNullOrWhiteSpace(formVm.StateIncome1) OrElse Val(formVm.StateIncome1) = 0 Then
                    RetErrors("Valid not full state Direct File|f15aNum") = "State income tax must be greater than $0 when Direct-to-State filing is selected for the state of " & EnumUtil.GetEnumDescription(UsaStateEnum.Virginia) & "."

                End If
            End If
        End If

        ' The same direct-filing rules for Box 15b, with the f15b and f15bNum keys.
        If formVm.IsStateFiling2 Then
            If (String.IsNullOrWhiteSpace(formVm.StateCode2) OrElse
                String.IsNullOrWhiteSpace(formVm.StateId2) OrElse
                String.IsNullOrWhiteSpace(formVm.StateIncome2) OrElse
                String.IsNullOrWhiteSpace(formVm.StateWages2)) Then
                RetErrors("Valid not full state Direct File|f15b") = "State, Employer's state ID number, State wages, tips, etc., and State income tax cannot be blank when Direct-to-State filing is selected."
            End If

            If formVm.StateCode2.ToUpper.Equals("VA") AndAlso
                Not String.IsNullOrWhiteSpace(formVm.StateId2) Then
                If String.IsNullOrWhiteSpace(formVm.StateIncome2) OrElse Val(formVm.StateIncome2) = 0 Then
                    RetErrors("Valid not full state Direct File|f15bNum") = "State income tax must be greater than $0 when Direct-to-State filing is selected for the state of " & EnumUtil.GetEnumDescription(UsaStateEnum.Virginia) & "."

                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Import path: runs the recipient and form checks but not ValidPayer, so the payer-level rules
    ''' are not applied by this method. Returns the same RetErrors collection as Valid.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2Vm) As Generic.Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "w2")
        ' As in Valid, ValidForm also writes the cleaned amounts back onto formVm here.
        ValidForm(formVm)

        Return RetErrors
    End Function

End Class
