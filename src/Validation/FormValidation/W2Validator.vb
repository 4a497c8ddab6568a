Imports System.Text.RegularExpressions
Imports System.Configuration
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Namespace Validation.FormValidation
''' <summary>
''' Checks one W-2 and collects the problems it finds as key/message pairs in RetErrors.
''' </summary>
Public Class W2Validator
    Inherits ValidatorBase
    ''' <summary>
    ''' The constructor does no setup of its own; RetErrors, which every check here writes to, is
    ''' not declared in this class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Payer, recipient and form checks all add to the same RetErrors, in that order.
    ''' Dictionary.Add throws on a duplicate key, so each error key may be added only once per run.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW2VM) As Dictionary(Of String, String)
        ' The payer check runs on the filer that owns the current recipient, so a W-2 is always
        ' checked against the employer attached to its recipient. Nothing is passed as the second
        ' argument to both this call and the recipient check.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ' ValidForm runs after the payer and recipient checks and adds to the same dictionary. Any
        ' key it shares with those checks would make Dictionary.Add throw.
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' ValidForm works in two phases. First, each amount field is sent through CheckAmtField or
    ''' CheckW2OtherField and the returned value is written back onto formVm. Second, it runs
    ''' field-level and cross-field rules on those rewritten values, mostly through Val. Val reads
    ''' only a leading number, so an empty field counts as 0 and "12abc" counts as 12. Each failing
    ''' rule adds one key/message pair.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW2VM)
        'Check W-2 form 2016 number
        formVm.Wages = CheckAmtField(formVm.Wages, "f1", False)
            ' The text after "|" in each error key matches the field key passed here, such as f4
            ' for SSTWH. Later rules read the values that CheckAmtField returns, not the raw
            ' input.
            formVm.FedIncomeTWH = CheckAmtField(formVm.FedIncomeTWH, "f2", False)
            formVm.SSWages = CheckAmtField(formVm.SSWages, "f3", False)
            formVm.SSTWH = CheckAmtField(formVm.SSTWH, "f4", False)
            formVm.MedicareWagesTips = CheckAmtField(formVm.MedicareWagesTips, "f5", False)
            formVm.MedicareTWH = CheckAmtField(formVm.MedicareTWH, "f6", False)
            formVm.SSTips = CheckAmtField(formVm.SSTips, "f7", False)
            formVm.AllocatedTips = CheckAmtField(formVm.AllocatedTips, "f8", False)
            ' Box 9 is skipped in this list. It is the verification code, and a regex checks it
            ' further down.
            formVm.DependentCareBenefits = CheckAmtField(formVm.DependentCareBenefits, "f10", False)
            formVm.NonqualifiedPlans = CheckAmtField(formVm.NonqualifiedPlans, "f11", False)

            ' Box 12 amounts use the keys f12a2 to f12d2, while their codes are reported under
            ' f12a1 to f12d1 in the code lookup below.
            formVm.AmtA = CheckAmtField(formVm.AmtA, "f12a2", False)
            formVm.AmtB = CheckAmtField(formVm.AmtB, "f12b2", False)
            formVm.AmtC = CheckAmtField(formVm.AmtC, "f12c2", False)
            formVm.AmtD = CheckAmtField(formVm.AmtD, "f12d2", False)
            ' Box 14 lines go through CheckW2OtherField instead of CheckAmtField. They may hold
            ' free text, and only lines that read as numbers are later summed into otherAmount.
            formVm.OtherLine1 = CheckW2OtherField(formVm.OtherLine1, "f14a")
            formVm.OtherLine2 = CheckW2OtherField(formVm.OtherLine2, "f14b")
            formVm.OtherLine3 = CheckW2OtherField(formVm.OtherLine3, "f14c")
            formVm.OtherLine4 = CheckW2OtherField(formVm.OtherLine4, "f14d")
            formVm.StateWages1 = CheckAmtField(formVm.StateWages1, "f16a", False)
            formVm.StateWages2 = CheckAmtField(formVm.StateWages2, "f16b", False)
            formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f17a", False)
            formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f17b", False)

            formVm.LocalWages1 = CheckAmtField(formVm.LocalWages1, "f18a", False)
            formVm.LocalWages2 = CheckAmtField(formVm.LocalWages2, "f18b", False)
            formVm.LocalIncome1 = CheckAmtField(formVm.LocalIncome1, "f19a", False)
            formVm.LocalIncome2 = CheckAmtField(formVm.LocalIncome2, "f19b", False)

            'Check employee SSN
            If (Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}") AndAlso formVm.CurrRecipientVm.TaxId.StartsWith("9") AndAlso formVm.CurrRecipientVm.TaxId <> "000-00-0000") Then
                RetErrors.Add("Validation EmployerSSN|rfin", "Recipient's SSN is invalid")
            End If
            'Check employee last name
            If (String.IsNullOrEmpty(formVm.CurrRecipientVm.PersonNameLast)) Then
                ' Only Nothing or the empty string fails here. A last name made only of spaces
                ' passes.
                RetErrors.Add("Validation EmployeeLastName|LastName", "Recipient's Last Name is required.")
            End If
            ' Each state code is looked up separately with the GetState stored procedure, after
            ' being upper-cased. Both lookups run on every call, even when a code is blank.
            Dim sqlParamsState(1) As SqlParameter
            sqlParamsState(0) = New SqlParameter("@StateCode", formVm.StateCode1.ToUpper)
            ' Judged by the Rows.Count test below, a known code is expected to return at least one
            ' row in the first table of the DataSet.
            Dim stateDS = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, CommandType.StoredProcedure, "GetState", sqlParamsState)
            Dim sqlParamsState1(1) As SqlParameter
            sqlParamsState1(0) = New SqlParameter("@StateCode", formVm.StateCode2.ToUpper)
            Dim state1DS = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, CommandType.StoredProcedure, "GetState", sqlParamsState1)
            ' The lookup runs even for an empty code, but an error is raised only when a code was
            ' entered. StateCode1 and StateCode2 must not be Nothing, or ToUpper throws before the
            ' lookup.
            If Not (stateDS.Tables(0) Is Nothing And state1DS.Tables(0) Is Nothing) Then
                ' A code counts as invalid when its lookup returns no rows. For example,
                ' StateCode1 "zz" is looked up as "ZZ"; if no row comes back, the error quotes the
                ' code exactly as typed, "zz".
                If (stateDS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode1)) Then
                    RetErrors.Add("Valid State|state1", "State '" & formVm.StateCode1 & "' is invalid.")
                End If

                If (state1DS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateCode2)) Then
                    RetErrors.Add("Valid State|state2", "State '" & formVm.StateCode2 & "' is invalid.")
                End If
            End If

            'Check Kind of Payer and Kind of Employer
            If Not formVm.CurrRecipientVm.ParentFilerVm.IsTaxIdSsn Then
                ' These checks apply only when the filer's tax ID is not an SSN. If both kinds are
                ' blank, one combined error is added. Otherwise each blank kind gets its own key,
                ' so the three keys never collide. Whitespace-only values count as blank.
                If (String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer) AndAlso String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer)) Then
                    RetErrors.Add("Validation BothKind|kind", "Kind of Payer and Kind of Employer are required.")
                Else
                    ' This branch runs only when at least one kind is filled in, so at most one of
                    ' the two errors below can fire.
                    If (String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer)) Then
                        RetErrors.Add("Validation EmployerKind|kind", "'Kind of Payer' is required.")
                    End If
                    If (String.IsNullOrWhiteSpace(formVm.CurrRecipientVm.ParentFilerVm.KindOfEmployer)) Then
                        RetErrors.Add("Validation EmployeeKind|kind", "'Kind of Employer' is required.")
                    End If
                End If
            End If

            'Check for invalid employer name
            If (Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName1, "(^[a-zA-Z0-9' '\'\-\.]*$)") Or Not Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.EntityName2, "(^[a-zA-Z0-9' '\'\-\.]*$)")) Then
                RetErrors.Add("Validation EmployerName Contain", "Invalid Payer Name. Payer's Name may only contain A-Z, 0-9, hyphens, periods and apostrophes.")
            End If

            ' The pattern has no anchors, so any payer TIN that contains the SSN layout
            ' NNN-NN-NNNN anywhere is rejected.
            If (Regex.IsMatch(formVm.CurrRecipientVm.ParentFilerVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
                RetErrors.Add("Validation EmployerSSN same as TIN|rfin", "Invalid Payer TIN entered, an SSN cannot be used as the Payer TIN when filing a W-2 form.")
            End If
            'At least enter one of the sub amount
            If (String.IsNullOrEmpty(formVm.Wages) AndAlso String.IsNullOrEmpty(formVm.FedIncomeTWH) AndAlso String.IsNullOrEmpty(formVm.SSWages) AndAlso String.IsNullOrEmpty(formVm.SSTWH) AndAlso
            String.IsNullOrEmpty(formVm.MedicareWagesTips) AndAlso String.IsNullOrEmpty(formVm.MedicareTWH) AndAlso String.IsNullOrEmpty(formVm.SSTips) AndAlso
            String.IsNullOrEmpty(formVm.AllocatedTips) AndAlso String.IsNullOrEmpty(formVm.DependentCareBenefits) AndAlso String.IsNullOrEmpty(formVm.NonqualifiedPlans) AndAlso String.IsNullOrEmpty(formVm.StateWages1) AndAlso String.IsNullOrEmpty(formVm.StateWages2)) Then
                ' Only these twelve fields count toward "at least one amount". Box 12, 14, 17, 18
                ' and 19 amounts do not satisfy it.
                RetErrors.Add("Validation Amounts|f1", "Please enter at least one amount.")
            Else
                ' Amounts that are entered but add up to zero also fail. For example, Wages "0.00"
                ' with everything else empty gives a total of 0. Since only one branch of this If
                ' runs, the shared key is added at most once here.
                If (Val(formVm.Wages) + Val(formVm.FedIncomeTWH) + Val(formVm.SSWages) + Val(formVm.SSTWH) + Val(formVm.MedicareWagesTips) + Val(formVm.MedicareTWH) + Val(formVm.SSTips) +
            Val(formVm.AllocatedTips) + Val(formVm.DependentCareBenefits) + Val(formVm.NonqualifiedPlans) + Val(formVm.StateWages1) + Val(formVm.StateWages2) = 0) Then
                    RetErrors.Add("Validation Amounts|f1", "Please enter at least one amount.")
                End If
            End If

        ' The employer's state and the employee's country and state are captured once and used by
        ' the territory checks below.
        Dim EmployerState As String = formVm.CurrRecipientVm.ParentFilerVm.EntityAddress.StateOrProvince
        Dim EmployeeCountry As String = formVm.CurrRecipientVm.EntityAddress.CountryCode
        Dim EmployeeState As String = formVm.CurrRecipientVm.EntityAddress.StateOrProvince
        ' EmployeeCountry must not be Nothing, or Equals throws.
        If (EmployeeCountry.Equals("VG") Or EmployeeCountry.Equals("VI")) Then
            ' Equals is case-sensitive, so only the upper-case codes "VG" and "VI" are caught.
            RetErrors.Add("Validation EmployeeCountry VG and VI|rstate", "Form W-2 cannot be filed with these countries: Virgin Islands British.")
        End If
        'IRS does not allow W-2s to accept addresses in these locations.
        If formVm.CurrRecipientVm.EntityAddress.CountryCode.ToLower = "us" Then
            ' This applies only when the employee's country is "us" in any case. Because the
            ' checks form an ElseIf chain, the employer state is tested first and at most one
            ' error is added. A GU employer with a PR employee reports only the employer.
            ' Lower-case state codes do not match.
            If EmployerState.Equals("GU") Then
                RetErrors.Add("Validation EmployerState GU|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployerState.Equals("PR") Then
                RetErrors.Add("Validation EmployerState PR|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployerState.Equals("MP") Then
                RetErrors.Add("Validation EmployerState MP|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployerState.Equals("VI") Then
                RetErrors.Add("Validation EmployerState VI|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployerState.Equals("AS") Then
                RetErrors.Add("Validation EmployerState AS|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployeeState.Equals("GU") Then
                RetErrors.Add("Validation EmployeeState GU|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployeeState.Equals("PR") Then
                RetErrors.Add("Validation EmployeeState PR|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployeeState.Equals("MP") Then
                RetErrors.Add("Validation EmployeeState MP|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployeeState.Equals("VI") Then
                RetErrors.Add("Validation EmployeeState VI|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            ElseIf EmployeeState.Equals("AS") Then
                RetErrors.Add("Validation EmployeeState AS|rstate", "Form W-2 cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            End If
        End If

        'Ceiling Validation for W-2
        If (Val(formVm.SSWages) + Val(formVm.SSTips) > Convert.ToDecimal(127200)) Then
            ' Box 3 plus Box 7 is capped. For example, 120000 + 8000 = 128000 fails, while exactly
            ' 127200 passes.
            RetErrors.Add("Validation Box 3 and 7|f3", "Social Security Wage (Box 3) + Social Security Tips (Box 7) must not be more than $127,200.00.")
        End If
        If (Val(formVm.SSTWH) > Convert.ToDecimal(7886.4)) Then
            ' Box 4 above 7886.40 fails; an amount exactly equal to 7886.40 passes.
            RetErrors.Add("Validation Box 4|f4", "Social Security Tax withheld (Box 4) cannot exceed $7,886.40.")
        End If
        'Verification Code Validation
        If Not Regex.IsMatch(formVm.VerificationCode, "(^$|^([0-9a-zA-Z]{4}-){3}([0-9a-zA-Z]{4})$)") Then
            ' The "^$" alternative lets an empty code pass. Any other value must be four groups of
            ' four letters or digits joined by hyphens, for example "AB12-CD34-EF56-GH78".
            RetErrors.Add("Validation Box 9|f9", "Box 9 - Please enter the required 16 alphanumeric characters in format XXXX-XXXX-XXXX-XXXX.")
        End If
        'Check for missing state information
        If (Not String.IsNullOrWhiteSpace(formVm.StateWages1) AndAlso (String.IsNullOrWhiteSpace(formVm.StateCode1) Or String.IsNullOrWhiteSpace(formVm.StateId1))) Then
            ' Any Box 16a wage requires both the state code and the payer's state ID. A value made
            ' only of spaces counts as missing, so either blank field triggers the error.
            RetErrors.Add("Valid not full state information|f16a", "Please enter State and Payer's State No. in Box 15a.")
        End If
        If (Not String.IsNullOrWhiteSpace(formVm.StateWages2) AndAlso (String.IsNullOrWhiteSpace(formVm.StateCode2) Or String.IsNullOrWhiteSpace(formVm.StateId2))) Then
            RetErrors.Add("Valid not full state information|f16b", "Please enter State and Payer's State No. in Box 15b.")
        End If

        'Check for SS plus SS tips minimum 2000
        If (Val(formVm.SSWages) + Val(formVm.SSTips) < 2000 AndAlso Val(formVm.SSWages) + Val(formVm.SSTips) > 0 AndAlso formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer") Then
            ' This applies only when KindOfPayer is exactly "Household Employer". The sum must lie
            ' strictly between 0 and 2000 to fail, so 1500 fails while 0 and 2000 both pass.
            RetErrors.Add("Validation Box 3 and 7 and pk|f3", "The Social Security Wages and Social Security Tips amount entered is less than the current year minimum of $2,000.  Enter zeros in Social Security Wages, Social Security Tips and Social Security Tax withheld.")
        End If

        'Check for wage minimum 2000
        If (Val(formVm.Wages) < 2000 AndAlso Val(formVm.Wages) > 0 AndAlso formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer") Then
            ' The Box 1 rule uses the same open range as the Box 3 + Box 7 rule: wages of 0 or
            ' 2000 pass, and 1999.99 fails.
            RetErrors.Add("Validation Box 1|f1", "Wages, tips, other compensation (Box 1) amount entered is less than the current year minimum of $2000.")
        End If

        'Check for medicare wages minimum 2000
        If (Val(formVm.MedicareWagesTips) > 0 AndAlso Val(formVm.MedicareWagesTips) < 2000 AndAlso formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Household Employer") Then
            ' This is the same household-employer range check, applied to Box 5 on its own.
            RetErrors.Add("Validation Box 5 pk1|f5", "The Medicare Wages entered is less than the current year minimum of $2,000.")
        End If

        'Check for medicare wages and tips
        If (Val(formVm.MedicareWagesTips) < Math.Round(Val(formVm.SSWages) + Val(formVm.SSTips), 2) AndAlso Val(formVm.SSWages) + Val(formVm.SSTips) <> 0 AndAlso Not formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." AndAlso Not formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
            ' Box 5 must be at least Box 3 + Box 7, rounded to cents, so equal amounts pass. For
            ' example, 1000 + 200.004 rounds to 1200.00, and a Box 5 of 1200 passes. The rule is
            ' skipped when Box 3 + Box 7 is zero and for the two payer kinds named.
            RetErrors.Add("Validation Box 5, 3 and 7|f7", "Medicare wages and tips (Box 5) must be greater than Social Security Wage (Box 3) and Social Security Tips (Box 7).")
        End If

        'Check for ss wages when kind of payer is Medicare Govt. Emp or Railroad
        If (Val(formVm.SSWages) > 0 AndAlso (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." Or formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
            ' For "Medicare Govt. Emp." and "Railroad (CT-1)" filers, any positive Box 3 fails.
            ' The next rule does the same for Box 7.
            RetErrors.Add("Validation Box 3|f3", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Wages (Box 3) must be zero.")
        End If

        'Check for tips
        If (Val(formVm.SSTips) > 0 AndAlso (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." Or formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
            RetErrors.Add("Validation Box 7|f7", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Tips (Box 7) must be zero.")
        End If

        'Check for withheld
        If (Val(formVm.SSWages) + Val(formVm.SSTips) < Convert.ToDouble(Convert.ToDecimal(0.01)) AndAlso Val(formVm.SSTWH) > 0 AndAlso Not formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." AndAlso Not formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
            ' A Box 3 + Box 7 total below 0.01 counts as no Social Security wages. This rule
            ' excludes the two payer kinds, and the next rule covers only them, so a positive Box
            ' 4 raises at most one of these two keys.
            RetErrors.Add("Validation Box 3 and 7 and 4|f3", "If Social Security withheld (Box 4) is greater than 0 then Social Security Wage (Box 3) and/or Social Security Tips (Box 7) must be greater than zero.")
        End If

        If (Val(formVm.SSTWH) > 0) Then
            If (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Medicare Govt. Emp." OrElse formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)") Then
                ' For these two payer kinds, any positive Box 4 is an error, whatever Box 3 and
                ' Box 7 hold.
                RetErrors.Add("Validation Box 4 pk|f4", "For Employment Type Q-Medicare Govt Emp or X-Railroad Social Security Tax withheld (Box 4) must be zero.")
            End If
        End If

        'Check for railroad-medicare wages and tips
        If (Val(formVm.MedicareWagesTips) > 0 AndAlso (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
            ' These two Medicare rules apply only to "Railroad (CT-1)". Medicare government
            ' employees may still report Box 5 and Box 6.
            RetErrors.Add("Validation Box 5 pk2|f5", "For Employment Type X-Railroad Medicare wages and tips (Box 5) must be zero.")
        End If

        'Check for railroad-medicare withheld
        If (Val(formVm.MedicareTWH) > 0 AndAlso (formVm.CurrRecipientVm.ParentFilerVm.KindOfPayer = "Railroad (CT-1)")) Then
            RetErrors.Add("Validation Box 6|f6", "For Employment Type X-Railroad Medicare tax withheld (Box 6) must be zero.")
        End If

        If (Val(formVm.MedicareWagesTips) < Val(formVm.MedicareTWH)) Then
            ' A Box 6 above Box 5 also trips the later Box 5/Box 6 rule, so both f6 errors are
            ' reported. When Box 6 equals Box 5 and is non-zero, only the later rule fires.
            RetErrors.Add("Validation Box 5 and 6 ceiling|f6", "Medicare tax withheld (Box 6) must be less than Medicare wages and tips (Box 5).")
        End If

        ' A code needs an amount and an amount needs a code, in each of rows a to d. A single key
        ' covers all four rows, so at most one error is added.
        If ((Not String.IsNullOrEmpty(formVm.CodeA) AndAlso ValidationList.isValidIrsAmount(formVm.AmtA) AndAlso String.IsNullOrEmpty(formVm.AmtA)) Or (Not String.IsNullOrEmpty(formVm.CodeB) AndAlso ValidationList.isValidIrsAmount(formVm.AmtB) AndAlso String.IsNullOrEmpty(formVm.AmtB)) Or
            (Not String.IsNullOrEmpty(formVm.CodeC) AndAlso ValidationList.isValidIrsAmount(formVm.AmtC) AndAlso String.IsNullOrEmpty(formVm.AmtC)) Or (Not String.IsNullOrEmpty(formVm.CodeD) AndAlso ValidationList.isValidIrsAmount(formVm.AmtD) AndAlso String.IsNullOrEmpty(formVm.AmtD)) Or
            (String.IsNullOrEmpty(formVm.CodeA) AndAlso ValidationList.isValidIrsAmount(formVm.AmtA) AndAlso Not String.IsNullOrEmpty(formVm.AmtA)) Or (String.IsNullOrEmpty(formVm.CodeB) AndAlso ValidationList.isValidIrsAmount(formVm.AmtB) AndAlso Not String.IsNullOrEmpty(formVm.AmtB)) Or
            (String.IsNullOrEmpty(formVm.CodeC) AndAlso ValidationList.isValidIrsAmount(formVm.AmtC) AndAlso Not String.IsNullOrEmpty(formVm.AmtC)) Or (String.IsNullOrEmpty(formVm.CodeD) AndAlso ValidationList.isValidIrsAmount(formVm.AmtD) AndAlso Not String.IsNullOrEmpty(formVm.AmtD))
           ) Then
            ' The key names row a even when the incomplete pair is in row b, c or d.
            RetErrors.Add("Validation Box 12aFT|f12a2", "Box 12 code and amount must be complete.")
        End If

        ' Box 12 codes are the names of W2Box12CodesEnum members. Nothing1 becomes the empty
        ' string, so a blank code passes. Codes are upper-cased before lookup, so member names
        ' must be the upper-case codes. CodeA to CodeD must not be Nothing, or ToUpper throws.
        Dim W2Box12CodesEnumArr = System.Enum.GetValues(GetType(W2Box12CodesEnum))
        ' The list of allowed codes is rebuilt from the enum on every call.
        Dim W2Coes As New List(Of String)
        For Each coe As W2Box12CodesEnum In W2Box12CodesEnumArr
            If coe = W2Box12CodesEnum.Nothing1 Then
                W2Coes.Add("")
            Else
                W2Coes.Add(coe.ToString)
            End If
        Next
        ' Input is upper-cased before the lookup, so a lower-case entry such as "x" is compared as
        ' "X". Each row a to d has its own key, so several invalid codes are all reported.
        If Not W2Coes.Contains(formVm.CodeA.ToUpper) Then
            RetErrors.Add("Validation CodeA|f12a1", "Box 12a Code is invalid.")
        End If
        If Not W2Coes.Contains(formVm.CodeB.ToUpper) Then
            RetErrors.Add("Validation CodeB|f12b1", "Box 12b Code is invalid.")
        End If
        If Not W2Coes.Contains(formVm.CodeC.ToUpper) Then
            RetErrors.Add("Validation CodeC|f12c1", "Box 12c Code is invalid.")
        End If
        If Not W2Coes.Contains(formVm.CodeD.ToUpper) Then
            RetErrors.Add("Validation CodeD|f12d1", "Box 12d Code is invalid.")
        End If

        ' The 16-character limit is checked on the values CheckW2OtherField returned, not on the
        ' raw input.
        If Not String.IsNullOrEmpty(formVm.OtherLine1) AndAlso formVm.OtherLine1.Length > 16 Then
            RetErrors.Add("Validation 14 Other Line 1|f14a", "Box 14 Other Line 1 must not longer than 16 characters.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherLine2) AndAlso formVm.OtherLine2.Length > 16 Then
            RetErrors.Add("Validation 14 Other Line 2|f14b", "Box 14 Other Line 2 must not longer than 16 characters.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherLine3) AndAlso formVm.OtherLine3.Length > 16 Then
            RetErrors.Add("Validation 14 Other Line 3|f14c", "Box 14 Other Line 3 must not longer than 16 characters.")
        End If
        If Not String.IsNullOrEmpty(formVm.OtherLine4) AndAlso formVm.OtherLine4.Length > 16 Then
            RetErrors.Add("Validation 14 Other Line 4|f14d", "Box 14 Other Line 4 must not longer than 16 characters.")
        End If
        ' Only Box 14 lines that read as numbers count, with "$" removed before parsing. For
        ' example, "45.50" adds 45.5, while "SDI 120" is not numeric and adds 0. This total widens
        ' the Box 2 and Box 17 limits below.
        Dim otherAmount As Double = 0
        ' IsNumeric decides which lines count at all. Double.Parse then reads the line with "$"
        ' removed, and the result is added to otherAmount.
        If (IsNumeric(formVm.OtherLine1)) Then
            otherAmount += Double.Parse(formVm.OtherLine1.Replace("$", ""))
        End If
        If (IsNumeric(formVm.OtherLine2)) Then
            otherAmount += Double.Parse(formVm.OtherLine2.Replace("$", ""))
        End If
        If (IsNumeric(formVm.OtherLine3)) Then
            otherAmount += Double.Parse(formVm.OtherLine3.Replace("$", ""))
        End If
        If (IsNumeric(formVm.OtherLine4)) Then
            otherAmount += Double.Parse(formVm.OtherLine4.Replace("$", ""))
        End If
        'IRS Edit W-2-t3 amount should be less than or equal to amount in W2-44
        If ((Not String.IsNullOrEmpty(formVm.FedIncomeTWH) And Not String.IsNullOrEmpty(formVm.Wages) AndAlso Not String.IsNullOrEmpty(formVm.FedIncomeTWH)) AndAlso (Val(formVm.FedIncomeTWH) <> 0) AndAlso Double.Parse(formVm.FedIncomeTWH) > Double.Parse(formVm.Wages) + otherAmount) Then
            RetErrors.Add("Validation Box 1 and Box 2|f2", "Amounts in Box 2  must be less than or equal to Box 1 + Box 14.")
        End If
        'IRS Edit W-2-t6 amount should be less than W2-46
        If ((Not String.IsNullOrEmpty(formVm.MedicareTWH)) AndAlso Val(formVm.MedicareTWH) <> 0 AndAlso Val(formVm.MedicareTWH) >= Val(formVm.MedicareWagesTips)) Then
            ' Unlike the Box 5/Box 6 check above, equal amounts fail here. A Box 5 and Box 6 of
            ' 500 each adds this error, while an empty or zero Box 6 never does.
            RetErrors.Add("Validation Box 5 and Box 6|f6", "Amount in Box 6 must be less than amount in Box 5.")
        End If

        'IRS Edit W-2-t17 amount should be less than or equal to amount in W2-16
        If ((Not String.IsNullOrEmpty(formVm.StateIncome1) AndAlso Val(formVm.StateIncome1) <> 0) AndAlso Val(formVm.StateIncome1) > Val(formVm.StateWages1) + otherAmount) Then
            ' The same Box 14 total raises the limit for both state rows. For example, with Box
            ' 16a empty and a Box 14 line "45", a Box 17a of 30 passes because 30 is not more than
            ' 0 + 45.
            RetErrors.Add("Validation Box 16a and Box 17a|f16a", "Amounts in Box 17a must be less than or equal to Box 16a + Box 14.")
        End If
        'IRS Edit W-2-t17 amount should be less than or equal to amount in W2-16
        If ((Not String.IsNullOrEmpty(formVm.StateIncome2) AndAlso Val(formVm.StateIncome2) <> 0) AndAlso Val(formVm.StateIncome2) > Val(formVm.StateWages2) + otherAmount) Then
            ' Row b mirrors row a, using StateWages2 plus the same otherAmount.
            RetErrors.Add("Validation Box 16b and Box 17b|f16b", "Amounts in Box 17b must be less than or equal to Box 16b + Box 14.")
        End If
        ' Box 19 may not exceed Box 18; equal amounts pass. A zero or empty Box 19 is never flagged.
        If ((Not String.IsNullOrEmpty(formVm.LocalIncome1)) AndAlso Val(formVm.LocalIncome1) <> 0 AndAlso Val(formVm.LocalIncome1) > Val(formVm.LocalWages1)) Then
            RetErrors.Add("Validation Box 18a and Box 19a|f18a", "Amount in Box 19a must be less than or equal to amount in Box 18a.")
        End If
        If ((Not String.IsNullOrEmpty(formVm.LocalIncome2)) AndAlso Val(formVm.LocalIncome2) <> 0 AndAlso Val(formVm.LocalIncome2) > Val(formVm.LocalWages2)) Then
            RetErrors.Add("Validation Box 18b and Box 19b|f18b", "Amount in Box 19b must be less than or equal to amount in Box 18b.")
        End If

        'IRS Edit W-2-t7 amount should be less than or equal to amount in W2-44
        If ((ValidationList.isValidIrsAmount(formVm.SSWages)) AndAlso
             (ValidationList.isValidIrsAmount(formVm.SSTWH)) AndAlso
             (ValidationList.isValidIrsAmount(formVm.SSTips)) AndAlso
             (ValidationList.isValidIrsAmount(formVm.Wages))) Then
            ' AndAlso binds tighter than Or. The error fires if Box 4 >= Box 1 while Box 1 is
            ' non-zero, or if Box 4 >= Box 3 + Box 7 while that sum is non-zero. Equal amounts
            ' fail.
            If ((Val(formVm.SSTWH) >= Val(formVm.Wages)) AndAlso (Val(formVm.Wages) <> 0) Or
                 ((Val(formVm.SSTWH) >= Val(formVm.SSWages) + Val(formVm.SSTips)) AndAlso (Val(formVm.SSWages) + Val(formVm.SSTips)) <> 0)) Then
                ' This rule runs only when all four amounts pass isValidIrsAmount. For example,
                ' Wages 1000 with Box 4 at 1000 fails on the first clause. Empty wages with Box 3
                ' at 500, Box 7 at 0 and Box 4 at 600 fail on the second clause.
                RetErrors.Add("Validation Box 1, Box 3, Box 4 and Box 7|f1", "Amount in Box 4 must be less than amount in Box 1, or less than the amount on Box 3 plus the amount in Box 7.")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Import skips the payer check and runs only the recipient and form checks.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2VM) As Dictionary(Of String, String)
        ' The recipient and form checks run in the same order as in Valid, and their results go
        ' into the same RetErrors.
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
End Namespace
