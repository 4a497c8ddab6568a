' Validates a W-3 transmittal view model and collects failures in the inherited RetErrors
' dictionary. Each key is a description, then '|', then the tag of the field the message belongs
' to. Valid checks the payer of the current recipient first and then runs ValidForm, so payer and
' form errors end up in the one dictionary it returns. ValidForm first passes every amount box
' through CheckAmtField and writes the result back. It then runs cross-field rules on those
' returned values: the CT-1 limit on boxes 3 to 7, the Box C count, the sick pay pair, the state
' code and the tax-versus-wages comparisons.
Imports LanraNix.TaxSoftware.Enums
Namespace Validation.FormValidation
Public Class W3Validator
    Inherits ValidatorBase

    ''' <summary>
    ''' The payer is taken from the parent filer of the current recipient, and no recipient check
    ''' runs for this form.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW3VM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsFormW3VM)


        'Check Amounts
        formVm.Wages = CheckAmtField(formVm.Wages, "f1", False)
        ' Each amount is replaced by what CheckAmtField returns before any rule below reads it.
        ' The tag argument matches the part after '|' in this file's error keys.
        formVm.FedIncomeTWH = CheckAmtField(formVm.FedIncomeTWH, "f2", False)
        formVm.SSWages = CheckAmtField(formVm.SSWages, "f3", False)
        formVm.SSTWH = CheckAmtField(formVm.SSTWH, "f4", False)
        formVm.MedicareWagesTips = CheckAmtField(formVm.MedicareWagesTips, "f5", False)
        formVm.MedicareTWH = CheckAmtField(formVm.MedicareTWH, "f6", False)
        formVm.SSTips = CheckAmtField(formVm.SSTips, "f7", False)
        formVm.AllocatedTips = CheckAmtField(formVm.AllocatedTips, "f8", False)
        formVm.DependentCareBenefits = CheckAmtField(formVm.DependentCareBenefits, "f10", False)
        formVm.NonqualifiedPlans = CheckAmtField(formVm.NonqualifiedPlans, "f11", False)
        formVm.LocalWages = CheckAmtField(formVm.LocalWages, "f18", False)
        formVm.LocalIncome = CheckAmtField(formVm.LocalIncome, "f19", False)
        formVm.StateWages = CheckAmtField(formVm.StateWages, "f16", False)
        formVm.StateIncome = CheckAmtField(formVm.StateIncome, "f17", False)

        ' Box 14 is read again by the sick pay check further down, which sees the value returned
        ' here.
        formVm.IncomeBySickPay = CheckAmtField(formVm.IncomeBySickPay, "f14", False)
        ' Applies only when the payer kind equals the description of the CT1 enum value. In that
        ' case any non-blank entry in boxes 3, 4, 5, 6 or 7 adds one error, and entries of only
        ' spaces count as blank.
        If Not String.IsNullOrWhiteSpace(formVm.KindOfPayer) AndAlso formVm.KindOfPayer.Equals(Utilities.EnumUtil.GetEnumDescription(KindOfPayerEnum.CT1)) AndAlso ((Not String.IsNullOrWhiteSpace(formVm.SSWages)) Or (Not String.IsNullOrWhiteSpace(formVm.SSTWH)) Or (Not String.IsNullOrWhiteSpace(formVm.MedicareWagesTips)) Or (Not String.IsNullOrWhiteSpace(formVm.MedicareTWH)) Or (Not String.IsNullOrWhiteSpace(formVm.SSTips))) Then
            RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
        End If

        ' A count of zero or less is rejected. Commas are removed before Val reads the count, so a count
        ' above 250 triggers the electronic filing message.
        If Not String.IsNullOrWhiteSpace(formVm.TotalW2) Then
            ' Example: "1,200" becomes "1200", Val gives 1200 and the electronic filing error is
            ' added. "-5" gives -5 and "abc" gives 0, so both get the first message.
            If Val(formVm.TotalW2.Replace(",", "")) <= 0 Then
                RetErrors.Add("Validation Box C|C", " Box C must be greater than 1.")
            ElseIf Val(formVm.TotalW2.Replace(",", "")) > 250 Then
                RetErrors.Add("Validation Box C>205|C", " IRS requires electronic filing for more than 250 forms.")
            End If
        End If

        ' With the sick pay flag off, Box 13 must be blank; Box 14 is not checked in that case.
        ' With the flag on, the next check requires both boxes.
        If formVm.IsThirdPartySickPay = False And Not String.IsNullOrWhiteSpace(formVm.ThirdPartySickPay) Then
            RetErrors.Add("Validation Box 13|f13", "Box 13 should be left blank unless reporting Third-Party Sick Pay.")
        End If

        If formVm.IsThirdPartySickPay And (String.IsNullOrWhiteSpace(formVm.ThirdPartySickPay) OrElse String.IsNullOrWhiteSpace(formVm.IncomeBySickPay)) Then
            RetErrors.Add("Validation Box 13 and 14|f13,f14", "Third-Party Sick Pay is checked, Box 13 and Box 14 should not be blank.")
        End If

        ' Box 15 must be blank when the state is "X".
        If "X".Equals(formVm.StateCode) And Not String.IsNullOrWhiteSpace(formVm.StateId) Then
            RetErrors.Add("Validation Box 15|f15", "Box 15 must be left blank if the state selected is""X"".")
        End If

        ' The comparison runs only when both entries pass isValidIrsAmount. Example: Box 1 500 and
        ' Box 2 500 gives 500 <= 500 with a nonzero Box 1, so the error is added. A Box 1 of 0
        ' never triggers it.
        If ValidationList.isValidIrsAmount(formVm.FedIncomeTWH) AndAlso ValidationList.isValidIrsAmount(formVm.Wages) Then
            If Val(formVm.Wages) <= Val(formVm.FedIncomeTWH) And Val(formVm.Wages) <> 0 Then
                RetErrors.Add("Valid box2 and box1|f2", "Amounts in Box 2 must be less than amounts in Box 1.")
            End If
        End If

        If ValidationList.isValidIrsAmount(formVm.SSWages) AndAlso ValidationList.isValidIrsAmount(formVm.SSTWH) AndAlso ValidationList.isValidIrsAmount(formVm.SSTips) AndAlso ValidationList.isValidIrsAmount(formVm.Wages) Then
            ' An error is added if Box 4 is at least a nonzero Box 1, or at least a nonzero sum of
            ' Box 3 and Box 7. Example: Box 1 1000, Box 3 400, Box 7 100 and Box 4 500 passes the
            ' first test but fails the second, since 500 >= 500.
            If ((Val(formVm.SSTWH) >= Val(formVm.Wages) AndAlso Val(formVm.Wages) <> 0) Or (Val(formVm.SSTWH) >= (Val(formVm.SSWages) + Val(formVm.SSTips)) AndAlso (Val(formVm.SSWages) + Val(formVm.SSTips)) <> 0)) Then
                RetErrors.Add("Validation Box 1, Box 3, Box 4 and Box 7|f1", "Amount in Box 4 must be less than amount in Box 1, or less than the amount on Box 3 plus the amount in Box 7.")
            End If

        End If


        If ValidationList.isValidIrsAmount(formVm.MedicareTWH) AndAlso ValidationList.isValidIrsAmount(formVm.MedicareWagesTips) Then
            ' Same pattern as boxes 1 and 2: Box 6 equal to or above a nonzero Box 5 is rejected,
            ' e.g. Box 5 200 with Box 6 250.
            If Val(formVm.MedicareWagesTips) <= Val(formVm.MedicareTWH) And Val(formVm.MedicareWagesTips) <> 0 Then
                RetErrors.Add("Valid box6 and box5|f6", "Amount in Box 6 must be less than amount in Box 5.")
            End If

        End If

        If ValidationList.isValidIrsAmount(formVm.LocalIncome) AndAlso ValidationList.isValidIrsAmount(formVm.LocalWages) Then
            ' Here the nonzero test is on the tax in Box 19 rather than the wages. So Box 18 of 0
            ' with Box 19 of 10 is flagged, while a Box 19 of 0 never is.
            If Val(formVm.LocalIncome) >= Val(formVm.LocalWages) And Val(formVm.LocalIncome) <> 0 Then
                RetErrors.Add("Valid box18 and box19|f18", "Amount in Box 19 must be less than amount in Box 18.")
            End If

        End If

    End Sub


End Class
End Namespace
