' Validates a W-3 transmittal view model and collects messages in the inherited RetErrors. Valid
' runs the payer check on the recipient's parent filer and then ValidForm. ValidForm rewrites each
' amount through CheckAmtField first, so the payer-kind, Box C, sick-pay, state and box-comparison
' rules below read the rewritten values. Each cross-box comparison runs only when
' ValidationList.IsValidIrsAmount accepts every amount it uses.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Namespace Validation
Public Class W3Validator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsFormW3Vm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Sub ValidForm(ByRef formVm As IrsFormW3Vm)

        formVm.Wages = CheckAmtField(formVm.Wages, "f1", False, "")
        formVm.FedTax = CheckAmtField(formVm.FedTax, "f2", False, "")
        formVm.SsWages = CheckAmtField(formVm.SsWages, "f3", False, "")
        formVm.SsTax = CheckAmtField(formVm.SsTax, "f4", False, "")
        formVm.MedicareWagesTips = CheckAmtField(formVm.MedicareWagesTips, "f5", False, "")
        formVm.MedicareTax = CheckAmtField(formVm.MedicareTax, "f6", False, "")
        formVm.SsTips = CheckAmtField(formVm.SsTips, "f7", False, "")
        formVm.AllocatedTips = CheckAmtField(formVm.AllocatedTips, "f8", False, "")
        formVm.DependentCareBenefits = CheckAmtField(formVm.DependentCareBenefits, "f10", False, "")
        formVm.NonqualifiedPlans = CheckAmtField(formVm.NonqualifiedPlans, "f11", False, "")
        formVm.LocalWages = CheckAmtField(formVm.LocalWages, "f18", False, "")
        formVm.LocalIncome = CheckAmtField(formVm.LocalIncome, "f19", False, "")
        formVm.StateWages = CheckAmtField(formVm.StateWages, "f16", False, "")
        formVm.StateIncome = CheckAmtField(formVm.StateIncome, "f17", False, "")
        formVm.IncomeBySickPay = CheckAmtField(formVm.IncomeBySickPay, "f14", False, "")

        ' For a CT-1 payer kind, matched by its enum description, a non-blank amount in any of
        ' Boxes 3 to 7 is rejected.
        If (Not String.IsNullOrWhiteSpace(formVm.KindOfPayer)) Then
            If (formVm.KindOfPayer.Equals(EnumUtil.GetEnumDescription(KindOfPayerEnum.CT1))) Then
                If (Not String.IsNullOrWhiteSpace(formVm.SsWages) Or
                   Not String.IsNullOrWhiteSpace(formVm.SsTax) Or
                   Not String.IsNullOrWhiteSpace(formVm.MedicareWagesTips) Or
                   Not String.IsNullOrWhiteSpace(formVm.MedicareTax) Or
                   Not String.IsNullOrWhiteSpace(formVm.SsTips)) Then
                    RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
                End If
            End If
        End If

        ' A count of zero or less is rejected. More than 250 forms shows a message but adds no
        ' error.
        If Not String.IsNullOrWhiteSpace(formVm.TotalW2) Then
            ' Commas are stripped before Val, which stops at the first non-numeric character, so
            ' "1,200" reads as 1200 rather than 1.
            If Val(formVm.TotalW2.Replace(",", "")) <= 0 Then
                RetErrors.Add("Validation Box C|C", " Box C must be greater than 0.")
            Else
                If Val(formVm.TotalW2.Replace(",", "")) > 250 Then
                    MsgBox("IRS requires electronic filing for more than 250 forms.", vbInformation, "W-3")
                End If
            End If
        End If

        ' Box 13 must be blank unless the sick-pay flag is set, and with the flag set both Box 13
        ' and Box 14 must be filled. The flag makes these two conditions exclusive.
        If (Not formVm.IsThirdPartySickPay And Not String.IsNullOrWhiteSpace(formVm.ThirdPartySickPay)) Then
            RetErrors.Add("Validation Box 13|f13", "Box 13 should be left blank unless reporting Third-Party Sick Pay.")
        End If
        If (formVm.IsThirdPartySickPay And (String.IsNullOrWhiteSpace(formVm.ThirdPartySickPay) OrElse String.IsNullOrWhiteSpace(formVm.IncomeBySickPay))) Then
            RetErrors.Add("Validation Box 13 and 14|f13,f14", "Third-Party Sick Pay is checked, Box 13 and Box 14 should not be blank.")
        End If

        ' The comparison with "X" is exact and case-sensitive.
        If ("X".Equals(formVm.StateCode) And Not String.IsNullOrWhiteSpace(formVm.StateId)) Then
            RetErrors.Add("Validation Box 15|f15", "Box 15 must be left blank if the state selected is""X"".")
        End If

        If (ValidationList.IsValidIrsAmount(formVm.FedTax) AndAlso ValidationList.IsValidIrsAmount(formVm.Wages)) Then
            ' Equal amounts fail, so wages 1000 with federal tax 1000 is flagged. Zero wages skip
            ' the check.
            If (Val(formVm.Wages) <= Val(formVm.FedTax) And Val(formVm.Wages) <> 0) Then
                RetErrors.Add("Valid box2 and box1|f2", "Amounts in Box 2 must be less than amounts in Box 1.")
            End If
        End If

        If (ValidationList.IsValidIrsAmount(formVm.SsWages) AndAlso ValidationList.IsValidIrsAmount(formVm.SsTax) AndAlso ValidationList.IsValidIrsAmount(formVm.SsTips) AndAlso ValidationList.IsValidIrsAmount(formVm.Wages)) Then
            ' Either limit fails the box. With wages 50000, Social Security wages 40000, tips 0
            ' and tax 45000, the tax is under Box 1 but not under 40000 + 0, so the error is
            ' added. A zero Box 1, or a zero sum of Box 3 and Box 7, disables its half of the
            ' test.
            If (Val(formVm.SsTax) >= Val(formVm.Wages) AndAlso Val(formVm.Wages) <> 0) Or (Val(formVm.SsTax) >= Val(formVm.SsWages) + Val(formVm.SsTips) AndAlso Val(formVm.SsWages) + Val(formVm.SsTips) <> 0) Then
                RetErrors.Add("Validation Box 1, Box 3, Box 4 and Box 7|f1", "Amount in Box 4 must be less than amount in Box 1, or less than the amount on Box 3 plus the amount in Box 7.")
            End If
        End If

        If (ValidationList.IsValidIrsAmount(formVm.MedicareTax) AndAlso ValidationList.IsValidIrsAmount(formVm.MedicareWagesTips)) Then
            ' This follows the same rule as Box 2 against Box 1: equal amounts fail, and a zero
            ' Box 5 skips the check.
            If ((Val(formVm.MedicareWagesTips) <= Val(formVm.MedicareTax) And Val(formVm.MedicareWagesTips) <> 0)) Then
                RetErrors.Add("Valid box6 and box5|f6", "Amount in Box 6 must be less than amount in Box 5.")
            End If
        End If

        If (ValidationList.IsValidIrsAmount(formVm.LocalIncome) AndAlso ValidationList.IsValidIrsAmount(formVm.LocalWages)) Then
            ' Here the zero guard is on Box 19, not Box 18. A Box 19 of 0 never errors, while Box
            ' 18 of 0 with Box 19 of 10 does.
            If ((Val(formVm.LocalIncome) >= Val(formVm.LocalWages) And Val(formVm.LocalIncome) <> 0)) Then
                RetErrors.Add("Valid box18 and box19|f18", "Amount in Box 19 must be less than amount in Box 18.")
            End If
        End If

        ' Phone and fax must match "(ddd) ddd-dddd" exactly. The phone is required, the fax and
        ' email are optional, and a contact name needs at least two characters.
        Dim strregex As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
        Dim regex As New System.Text.RegularExpressions.Regex(strregex)
        If String.IsNullOrEmpty(formVm.ContactPerson) Then
            RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
        ElseIf formVm.ContactPerson.Length < 2 Then
            RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
        End If

        If String.IsNullOrEmpty(formVm.PhoneNum) Then
            RetErrors.Add("Validation of Number", "The phone is required.")
        ElseIf Not (regex.IsMatch(formVm.PhoneNum) Or formVm.PhoneNum.Length = 0) Then
            RetErrors.Add("Validation_Phone", "The phone is not valid.")
        End If
        If Not String.IsNullOrEmpty(formVm.FaxNum) Then
            If Not (regex.IsMatch(formVm.FaxNum) Or formVm.FaxNum.Length = 0) Then
                RetErrors.Add("Validation_Fax", "The fax number is not valid.")
            End If
        End If
        If Not String.IsNullOrEmpty(formVm.Email) Then
            If Not ValidateEmail(formVm.Email) Then
                RetErrors.Add("Validation_Email", "The email is not valid.")
            End If
        End If
    End Sub

End Class
End Namespace
