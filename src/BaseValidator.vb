' Validates the view models of several IRS forms (W-3c, W-3, 1096, 1098-E and 1098-T) before they
' are saved or printed. Each validator inherits ValidatorBase and writes every problem into the
' inherited RetErrors dictionary, keyed as "description|field" so the field after the bar can
' point at the input to highlight. A typical Valid call checks the payer and, for the 1098 forms,
' the recipient through base helpers and stores them back on the view model. It then calls
' ValidForm, which rewrites each amount with the value CheckAmtField returns and adds the form's
' own rules, and finally hands back RetErrors. Entries added with Add throw if the same key is
' already in the dictionary, while indexer assignment replaces an existing entry.
Imports System.Text.RegularExpressions
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Validator for the W-3c corrected transmittal, where most boxes come as a pair of a previously
''' reported amount and a corrected amount.
''' </summary>
Public Class ValidatorW3C

   Inherits ValidatorBase

   ''' <summary>
   ''' Payer checks run before the form checks, so payer and form errors end up in the same
   ''' RetErrors that is returned. The filer is read into a local variable, passed to ValidPayer,
   ''' and then assigned back to the recipient's ParentFilerVm.
   ''' </summary>
   Public Function Valid(ByRef formVm As IrsFormW3CVm) As Dictionary(Of String, String)
      Dim thisFormPayer As FilerVm = formVm.CurrRecipientVm.ParentFilerVm
      ValidPayer(thisFormPayer, Nothing)
      formVm.CurrRecipientVm.ParentFilerVm = thisFormPayer
      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

   ''' <summary>
   ''' Enforces that a box pair is filled both or neither. For example, pre "" with cor "500" adds
   ''' the missing-pre error, pre "100" with cor "" adds the missing-cor error, and both empty or
   ''' both filled adds nothing. The test uses IsNullOrEmpty, so a value of only spaces counts as
   ''' filled. Callers ignore the returned dictionary because the errors are already in RetErrors.
   ''' </summary>
   Private Function ValidPreAndCorr(pre As String, cor As String, missingPreKey As String, missingPreMessage As String, missingCorKey As String, missingCorMessage As String)
      If String.IsNullOrEmpty(pre) AndAlso Not String.IsNullOrEmpty(cor) Then
         RetErrors.Add(missingPreKey, missingPreMessage)
      End If
      If Not String.IsNullOrEmpty(pre) AndAlso String.IsNullOrEmpty(cor) Then
         RetErrors.Add(missingCorKey, missingCorMessage)
      End If
      Return RetErrors
   End Function

   ''' <summary>
   ''' Every check here adds to RetErrors and nothing is returned, so the caller must read
   ''' RetErrors afterwards. PhoneNum and the other strings are used directly and
   ''' must not be Nothing where Trim or Length is called on them.
   ''' </summary>
   Public Sub ValidForm(ByRef formVm As IrsFormW3CVm)

      ' The pair checks run on the raw text, before CheckAmtField rewrites the amounts further
      ' down, so they see exactly what the user typed.
      ValidPreAndCorr(formVm.WagesReported, formVm.WagesCorrect, "Validation Box 1 PREblank|PRE_BOX1", " When Box 1 correcting a value, the corresponding previously reported Box 1 amount must be provided.", "Validation Box 1 PREblank|CORR_BOX1", "Do not fill in Box 1 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.FederalTaxReported, formVm.FederalTaxCorrect, "Validation Box 2 PREblank|PRE_BOX2", " When Box 2 correcting a value, the corresponding previously reported Box 2 amount must be provided.", "Validation Box 2 PREblank|CORR_BOX2", "Do not fill in Box 2 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.SSwagesReported, formVm.SSwagesCorrect, "Validation Box 3 PREblank|PRE_BOX3", " When Box 3 correcting a value, the corresponding previously reported Box 3 amount must be provided.", "Validation Box 3 PREblank|CORR_BOX3", "Do not fill in Box 3 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.SStaxReported, formVm.SStaxCorrect, "Validation Box 4 PREblank|PRE_BOX4", " When Box 4 correcting a value, the corresponding previously reported Box 4 amount must be provided.", "Validation Box 4 PREblank|CORR_BOX4", "Do not fill in Box 4 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.MedicareWagesReported, formVm.MedicareWagesCorrect, "Validation Box 5 PREblank|PRE_BOX5", " When Box 5 correcting a value, the corresponding previously reported Box 5 amount must be provided.", "Validation Box 5 PREblank|CORR_BOX5", "Do not fill in Box 5 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.MedicareTaxReported, formVm.MedicareTaxCorrect, "Validation Box 6 PREblank|PRE_BOX6", " When Box 6 correcting a value, the corresponding previously reported Box 6 amount must be provided.", "Validation Box 6 PREblank|CORR_BOX6", "Do not fill in Box 6 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.SStipsReported, formVm.SStipsCorrect, "Validation Box 7 PREblank|PRE_BOX7", " When Box 7 correcting a value, the corresponding previously reported Box 7 amount must be provided.", "Validation Box 7 PREblank|CORR_BOX7", "Do not fill in Box 7 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.AllocatedTipsReported, formVm.AllocatedTipsCorrect, "Validation Box 8 PREblank|PRE_BOX8", " When Box 8 correcting a value, the corresponding previously reported Box 8 amount must be provided.", "Validation Box 8 PREblank|CORR_BOX8", "Do not fill in Box 8 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.DependentCareReported, formVm.DependentCareCorrect, "Validation Box 10 PREblank|PRE_BOX10", " When Box 10 correcting a value, the corresponding previously reported Box 10 amount must be provided.", "Validation Box 10 PREblank|CORR_BOX10", "Do not fill in Box 10 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.NonqualifiedPlansReported, formVm.NonqualifiedPlansCorrect, "Validation Box 11 PREblank|PRE_BOX11", " When Box 11 correcting a value, the corresponding previously reported Box 11 amount must be provided.", "Validation Box 11 PREblank|CORR_BOX11", "Do not fill in Box 11 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ' Box 12 is checked under the 12a keys (PRE_AMT12A and CORR_AMT12A), unlike the plain BOXn
      ' keys used for the other boxes.
      ValidPreAndCorr(formVm.DeferredCompReported, formVm.DeferredCompCorrect, "Validation Box 12a PREblank|PRE_AMT12A", " When Box 12 correcting a value, the corresponding previously reported Box 12 amount must be provided.", "Validation Box 12a PREblank|CORR_AMT12A", "Do not fill in Box 12 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.AmtStateWagesReported, formVm.AmtStateWagesCorrect, "Validation Box 16 PREblank|PRE_ST_WAGE", " When Box 16 correcting a value, the corresponding previously reported Box 16 amount must be provided.", "Validation Box 16 PREblank|CORR_ST_WAGE", "Do not fill in Box 16 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.AmtStateTaxReported, formVm.AmtStateTaxCorrect, "Validation Box 17 PREblank|PRE_ST_TAX", " When Box 17 correcting a value, the corresponding previously reported Box 17 amount must be provided.", "Validation Box 17 PREblank|CORR_ST_TAX", "Do not fill in Box 17 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.AmtLocalWagesReported, formVm.AmtLocalWagesCorrect, "Validation Box 18 PREblank|PRE_LC_WAGE1", " When Box 18 correcting a value, the corresponding previously reported Box 18 amount must be provided.", "Validation Box 18 PREblank|CORR_LC_WAGE1", "Do not fill in Box 18 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ValidPreAndCorr(formVm.AmtLocalTaxReported, formVm.AmtLocalTaxCorrect, "Validation Box 19 PREblank|PRE_LC_TAX", " When Box 19 correcting a value, the corresponding previously reported Box 19 amount must be provided.", "Validation Box 19 PREblank|CORR_LC_TAX", "Do not fill in Box 19 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

      ' Each amount is replaced with the value CheckAmtField returns, and the field name tells it
      ' which input any error belongs to. Box 14, the only box later compared against the sick-pay
      ' flag, is the only one passed True as the third argument here.
      formVm.WagesReported = CheckAmtField(formVm.WagesReported, "BOX1", False, "")
      formVm.WagesCorrect = CheckAmtField(formVm.WagesCorrect, "BOX1", False, "")

      formVm.FederalTaxReported = CheckAmtField(formVm.FederalTaxReported, "BOX2", False, "")
      formVm.FederalTaxCorrect = CheckAmtField(formVm.FederalTaxCorrect, "BOX2", False, "")

      formVm.SSwagesReported = CheckAmtField(formVm.SSwagesReported, "BOX3", False, "")
      formVm.SSwagesCorrect = CheckAmtField(formVm.SSwagesCorrect, "BOX3", False, "")

      formVm.SStaxReported = CheckAmtField(formVm.SStaxReported, "BOX4", False, "")
      formVm.SStaxCorrect = CheckAmtField(formVm.SStaxCorrect, "BOX4", False, "")

      formVm.MedicareWagesReported = CheckAmtField(formVm.MedicareWagesReported, "BOX5", False, "")
      formVm.MedicareWagesCorrect = CheckAmtField(formVm.MedicareWagesCorrect, "BOX5", False, "")

      formVm.MedicareTaxReported = CheckAmtField(formVm.MedicareTaxReported, "BOX6", False, "")
      formVm.MedicareTaxCorrect = CheckAmtField(formVm.MedicareTaxCorrect, "BOX6", False, "")

      formVm.SStipsReported = CheckAmtField(formVm.SStipsReported, "BOX7", False, "")
      formVm.SStipsCorrect = CheckAmtField(formVm.SStipsCorrect, "BOX7", False, "")

      formVm.AllocatedTipsReported = CheckAmtField(formVm.AllocatedTipsReported, "BOX8", False, "")
      formVm.AllocatedTipsCorrect = CheckAmtField(formVm.AllocatedTipsCorrect, "BOX8", False, "")

      formVm.DependentCareCorrect = CheckAmtField(formVm.DependentCareCorrect, "BOX10", False, "")
      formVm.DependentCareReported = CheckAmtField(formVm.DependentCareReported, "BOX10", False, "")

      formVm.NonqualifiedPlansReported = CheckAmtField(formVm.NonqualifiedPlansReported, "BOX11", False, "")
      formVm.NonqualifiedPlansCorrect = CheckAmtField(formVm.NonqualifiedPlansCorrect, "BOX11", False, "")

      formVm.DeferredCompReported = CheckAmtField(formVm.DeferredCompReported, "BOX12", False, "")
      formVm.DeferredCompCorrect = CheckAmtField(formVm.DeferredCompCorrect, "BOX12", False, "")

      formVm.ThirdPartyTaxReported = CheckAmtField(formVm.ThirdPartyTaxReported, "BOX14", True, "")
      formVm.ThirdPartyTaxCorrect = CheckAmtField(formVm.ThirdPartyTaxCorrect, "BOX14", True, "")

      formVm.AmtStateWagesReported = CheckAmtField(formVm.AmtStateWagesReported, "BOX16", False, "")
      formVm.AmtStateWagesCorrect = CheckAmtField(formVm.AmtStateWagesCorrect, "BOX16", False, "")

      formVm.AmtStateTaxReported = CheckAmtField(formVm.AmtStateTaxReported, "BOX17", False, "")
      formVm.AmtStateTaxCorrect = CheckAmtField(formVm.AmtStateTaxCorrect, "BOX17", False, "")

      formVm.AmtLocalWagesReported = CheckAmtField(formVm.AmtLocalWagesReported, "BOX18", False, "")
      formVm.AmtLocalWagesCorrect = CheckAmtField(formVm.AmtLocalWagesCorrect, "BOX18", False, "")

      formVm.AmtLocalTaxReported = CheckAmtField(formVm.AmtLocalTaxReported, "BOX19", False, "")
      formVm.AmtLocalTaxCorrect = CheckAmtField(formVm.AmtLocalTaxCorrect, "BOX19", False, "")

      Dim validDate As DateTime
      ' FirstDayOf1900 comes from the base class and is parsed with DateTime.Parse, which throws
      ' instead of returning False if the text cannot be read as a date.
      Dim firstDayOf1900Date As DateTime = DateTime.Parse(FirstDayOf1900)
      ' A return date is accepted for parsing only when it is Nothing or its trimmed length is 0,
      ' 8, 9 or 10, which covers forms like "1/1/2020" (8) and "12/31/2020" (10). A value like
      ' "1/1/20" (6) goes straight to the invalid-date error. Both branches use the same key, so
      ' only one of them can add it.
      If formVm.ReturnDate Is Nothing OrElse (formVm.ReturnDate.Trim.Length = 10 Or formVm.ReturnDate.Trim.Length = 8 Or formVm.ReturnDate.Trim.Length = 9 Or formVm.ReturnDate.Trim.Length = 0) Then
         ' A whitespace-only date passes the length test (trimmed length 0) but is not empty here.
         ' It therefore reaches TryParse, fails, and is reported as invalid.
         If Not String.IsNullOrEmpty(formVm.ReturnDate) Then
            If Not DateTime.TryParse(formVm.ReturnDate, validDate) Then
               RetErrors.Add("Validation Return Date format", "The Return Date is invalid.")
            ElseIf DateTime.Compare(validDate, firstDayOf1900Date) < 0 Then
               RetErrors.Add("Validation Return Date format", "Return Date must be after 1/1/1900.")
            End If
         End If
      Else
         RetErrors.Add("Validation Return Date format", "The Return Date is invalid.")
      End If


      formVm.ThirdPartyTaxReported = CheckAmtField(formVm.ThirdPartyTaxReported, "", True, "")
      formVm.ThirdPartyTaxCorrect = CheckAmtField(formVm.ThirdPartyTaxCorrect, "", True, "")


      ' When the payer kind is the CT-1 description, any previously reported Box 3 to 7 amount is
      ' an error. Only the Reported fields are tested here, not the Corrected ones. A Nothing
      ' KindOfPayer is screened out before Equals is called on it.
      If Not String.IsNullOrWhiteSpace(formVm.KindOfPayer) AndAlso formVm.KindOfPayer.Equals(EnumUtil.GetEnumDescription(KindOfPayerEnum.Type941_MilitaryCT1)) AndAlso (Not String.IsNullOrWhiteSpace(formVm.SSwagesReported) Or
         Not String.IsNullOrWhiteSpace(formVm.SStaxReported) Or Not String.IsNullOrWhiteSpace(formVm.MedicareWagesReported) Or Not String.IsNullOrWhiteSpace(formVm.MedicareTaxReported) Or Not String.IsNullOrWhiteSpace(formVm.SStipsReported)) Then
         RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
      End If
      ' A count of zero or less, read through Val, is rejected, so "00" and "-1" are too.
      If Not String.IsNullOrWhiteSpace(formVm.TotalFormCount) AndAlso Val(formVm.TotalFormCount) <= 0 Then
         RetErrors.Add("Validation Box C|C", " Box C must be greater than 0.")
      End If

      If formVm.IsSickPay Then
         ' Sick pay needs both Box 14 amounts. The corrected value is tested with
         ' IsNullOrWhiteSpace but the reported one with IsNullOrEmpty, so a reported value of only
         ' spaces passes this check.
         If String.IsNullOrWhiteSpace(formVm.ThirdPartyTaxCorrect) OrElse String.IsNullOrEmpty(formVm.ThirdPartyTaxReported) Then
            RetErrors.Add("Validation Box 14|f14", "Third-Party Sick Pay is checked, Box 14 should not be blank.")
         End If
      End If

      ' Without sick pay both Box 14 amounts must be empty, and a value of spaces counts as
      ' filled. This branch and the one above are exclusive, so at most one of their two keys is
      ' added.
      If Not formVm.IsSickPay Then
         If Not String.IsNullOrEmpty(formVm.ThirdPartyTaxCorrect) OrElse Not String.IsNullOrEmpty(formVm.ThirdPartyTaxReported) Then
            RetErrors.Add("Validation Box 14 and Checkbox|f14", "Third-Party Sick Pay is not checked, Box 14 should be blank.")
         End If
      End If


      If formVm.IsSickPay Then
         If Not String.IsNullOrWhiteSpace(formVm.ThirdPartyTaxCorrect) AndAlso IsNumeric(formVm.ThirdPartyTaxReported) AndAlso IsNumeric(formVm.ThirdPartyTaxCorrect) Then
            ' Values are compared through Val, so "100" and "100.00" are equal and raise the
            ' error. The indexer assignment means a second run against the same RetErrors replaces
            ' this entry instead of throwing.
            If Val(formVm.ThirdPartyTaxReported) = Val(formVm.ThirdPartyTaxCorrect) AndAlso Not String.IsNullOrEmpty(formVm.ThirdPartyTaxReported) Then
               RetErrors("Validation Box 14 equal|f14") = "Box 14: The corrected amount cannot be equal to the previously reported value."
            End If
         End If
      End If

      ' Phone and fax must match exactly the shape "(000) 000-0000": three digits in parentheses,
      ' one whitespace character, three digits, a hyphen and four digits. "000-000-0000" or a
      ' number with an extension fails.
      Dim pattern As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
      Dim regexPhone As Regex = New Regex(pattern)

      ' A contact name of one character gets the same message as a missing one, so the name must
      ' be at least two characters long.
      If String.IsNullOrEmpty(formVm.ContactPerson) Then
         RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
      ElseIf formVm.ContactPerson.Length < 2 Then
         RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
      End If


      ' Phone is required, and an empty value gets its own key, separate from the format error.
      If String.IsNullOrEmpty(formVm.PhoneNum) Then
         RetErrors.Add("Validation of Number", "The phone is required.")
      Else
         If Not (regexPhone.IsMatch(formVm.PhoneNum) Or formVm.PhoneNum.Length = 0) Then
            RetErrors.Add("Validation_Phone", "The phone is not valid.")
         End If
      End If


      ' Fax is optional and is only format-checked when something was entered.
      If Not String.IsNullOrEmpty(formVm.FaxNum) Then
         If Not (regexPhone.IsMatch(formVm.FaxNum) Or formVm.FaxNum.Length = 0) Then
            RetErrors.Add("Validation_Fax", "The fax number is not valid.")
         End If

      End If

      ' Email is optional, and a filled value is judged by the base class's ValidateEmail.
      If Not String.IsNullOrEmpty(formVm.Email) Then
         If Not ValidateEmail(formVm.Email) Then
            RetErrors.Add("Validation_Email", "The email is not valid.")
         End If
      End If

      ' Answering Yes requires a filing date. A whitespace-only date fails here and is also
      ' reported under the date-format key above, since the keys differ.
      If formVm.IsYes AndAlso String.IsNullOrWhiteSpace(formVm.ReturnDate) Then RetErrors.Add("Validation_IsYes", "The date when the return was filed is required when YES is selected.")

   End Sub
End Class

''' <summary>
''' Validator for the W-3 transmittal, where each box holds a single amount and the "fN" field names
''' point at the matching input.
''' </summary>
Public Class W3Validator

   Inherits ValidatorBase

   ''' <summary>
   ''' Validation order is the same as in ValidatorW3C: the payer is checked and stored back on the
   ''' recipient, then the form rules run, and RetErrors is returned with both sets of errors.
   ''' </summary>
   Public Function Valid(ByRef formVm As IrsFormW3Vm) As Dictionary(Of String, String)
      Dim thisFormPayer As FilerVm = formVm.CurrRecipientVm.ParentFilerVm
      ValidPayer(thisFormPayer, Nothing)
      formVm.CurrRecipientVm.ParentFilerVm = thisFormPayer


      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

   Public Sub ValidForm(ByRef formVm As IrsFormW3Vm)


      ' All fifteen amounts are rewritten through CheckAmtField before any comparison below, so
      ' the later Val and IsValidIrsAmount checks work on the returned values. Box 14 is passed
      ' False here, unlike on the W-3c.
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

      ' This is the same CT-1 rule as on the W-3c, applied to the single Box 3 to 7 amounts.
      If Not String.IsNullOrWhiteSpace(formVm.KindOfPayer) AndAlso formVm.KindOfPayer.Equals(EnumUtil.GetEnumDescription(KindOfPayerEnum.Type941_MilitaryCT1)) AndAlso (Not String.IsNullOrWhiteSpace(formVm.SsWages) Or
                 Not String.IsNullOrWhiteSpace(formVm.SsTax) Or Not String.IsNullOrWhiteSpace(formVm.MedicareWagesTips) Or Not String.IsNullOrWhiteSpace(formVm.MedicareTax) Or Not String.IsNullOrWhiteSpace(formVm.SsTips)) Then

         RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
      End If
      ' Commas are removed before Val reads the number, so "1,000" counts as 1000 and "250" counts as 250.
      If Not String.IsNullOrWhiteSpace(formVm.TotalW2) Then
         ' A count of zero or less is an error. Without removing commas, Val would stop at the
         ' comma and read "1,000" as 1.
         If Val(formVm.TotalW2.Replace(",", "")) <= 0 Then
            RetErrors.Add("Validation Box C|C", " Box C must be greater than 0.")
         ElseIf Val(formVm.TotalW2.Replace(",", "")) > 249 Then
            ' This is only a modal warning shown to the user and adds nothing to RetErrors, so a
            ' count of 250 or more still validates. The box blocks until the user dismisses it.
            MsgBox("You have a value of 250 or greater in Box C; the IRS requires that you electronically file.", MsgBoxStyle.Exclamation, "W-3")
         End If
      End If

      ' The sick-pay flag and Box 14 must agree: an amount without the flag, or the flag without
      ' an amount, each gets its own message under the same key. The two branches are exclusive.
      If formVm.IsThirdPartySickPay = False And Not String.IsNullOrWhiteSpace(formVm.IncomeBySickPay) Then
         RetErrors.Add("Validation Box 14|f14", "Third Party Sick Pay must be selected if there is an amount in Box 14.")
      ElseIf formVm.IsThirdPartySickPay = True And String.IsNullOrWhiteSpace(formVm.IncomeBySickPay) Then
         RetErrors.Add("Validation Box 14|f14", "You must enter an amount in Box 14 if Third Party Sick Pay is selected.")
      End If


      ' Calling Equals on the literal means a Nothing StateCode simply does not match instead of
      ' throwing.
      If "X".Equals(formVm.StateCode) And Not String.IsNullOrWhiteSpace(formVm.StateId) Then
         RetErrors.Add("Validation Box 15|f15", "Box 15 must be left blank if the state selected is""X"".")
      End If

      'Validation when the variables are numeric because if they aren't it crash
      If IsValidIrsAmount(formVm.FedTax, "") AndAlso IsValidIrsAmount(formVm.Wages, "") Then
         ' Box 2 must be strictly below Box 1 unless Box 1 reads as zero. For example, wages 1000
         ' with tax 1000 is an error, wages 1000 with tax 200 passes, and wages 0 skips the check.
         If Val(formVm.Wages) <= Val(formVm.FedTax) And Val(formVm.Wages) <> 0 Then
            RetErrors.Add("Valid box2 and box1|f2", "Amounts in Box 2 must be less than amounts in Box 1.")
         End If
      End If

      If IsValidIrsAmount(formVm.MedicareTax, "") AndAlso IsValidIrsAmount(formVm.MedicareWagesTips, "") Then
         ' This is the same strict less-than rule for Box 6 against Box 5, again skipped when Box
         ' 5 reads as zero.
         If Val(formVm.MedicareWagesTips) <= Val(formVm.MedicareTax) And Val(formVm.MedicareWagesTips) <> 0 Then
            RetErrors.Add("Valid box6 and box5|f6", "Amount in Box 6 must be less than amount in Box 5.")
         End If
      End If

      If IsValidIrsAmount(formVm.LocalIncome, "") AndAlso IsValidIrsAmount(formVm.LocalWages, "") Then
         ' The comparison is written from the Box 19 side but keeps the same rule. For example,
         ' Box 19 = 500 with Box 18 = 400 is an error, and Box 19 = 0 skips it. The error key
         ' points at f18 even though the message is about Box 19.
         If Val(formVm.LocalIncome) >= Val(formVm.LocalWages) AndAlso Val(formVm.LocalIncome) <> 0 Then
            RetErrors.Add("Valid box18 and box19|f18", "Amount in Box 19 must be less than amount in Box 18.")
         End If
      End If

      ' The contact, phone, fax and email checks that follow match the ones in ValidatorW3C, using
      ' the same keys and the same phone pattern.
      Dim pattern As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
      Dim regexPhone As Regex = New Regex(pattern)

      If String.IsNullOrEmpty(formVm.ContactPerson) Then
         RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
      ElseIf formVm.ContactPerson.Length < 2 Then
         RetErrors.Add("Validation of ContactPerson", "The contact name is required.")
      End If


      If String.IsNullOrEmpty(formVm.PhoneNum) Then
         RetErrors.Add("Validation of Number", "The phone is required.")
      Else
         If Not (regexPhone.IsMatch(formVm.PhoneNum) Or formVm.PhoneNum.Length = 0) Then
            RetErrors.Add("Validation_Phone", "The phone is not valid.")
         End If
      End If


      If Not String.IsNullOrEmpty(formVm.FaxNum) Then
         If Not (regexPhone.IsMatch(formVm.FaxNum) Or formVm.FaxNum.Length = 0) Then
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

''' <summary>
''' Validator for the 1096 summary, which checks only its two amounts and the contact details, with
''' no payer or recipient validation.
''' </summary>
Public Class Validator1096
   Inherits ValidatorBase

   ''' <summary>
   ''' This is the only entry point for the 1096 and returns RetErrors directly. Its error keys
   ''' match the W-3 and W-3c contact keys even though the fields here are named ContactName,
   ''' ContactNum, ContactFaxNum and ContactEmail.
   ''' </summary>
   Public Function ValidForm(ByRef formVm As IrsForm1096Vm) As Dictionary(Of String, String)

      formVm.Federal = CheckAmtField(formVm.Federal, "f1", False, "")
      formVm.TotalAmout = CheckAmtField(formVm.TotalAmout, "f2", False, "")
      Dim pattern As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
      Dim regexPhone As Regex = New Regex(pattern)

      ' As on the W-3 forms, a one-character name is treated as missing. Only the wording of the
      ' message differs from those forms.
      If String.IsNullOrEmpty(formVm.ContactName) Then
         RetErrors.Add("Validation of ContactPerson", "Name of Person to Contact is required.")
      ElseIf formVm.ContactName.Length < 2 Then
         RetErrors.Add("Validation of ContactPerson", "Name of Person to Contact is required.")
      End If


      ' The phone is required and must match the same parenthesised pattern. The fax and email
      ' below are optional.
      If String.IsNullOrEmpty(formVm.ContactNum) Then
         RetErrors.Add("Validation of Number", "The phone is required.")
      Else
         If Not (regexPhone.IsMatch(formVm.ContactNum) Or formVm.ContactNum.Length = 0) Then
            RetErrors.Add("Validation_Phone", "The phone is not valid.")
         End If
      End If


      If Not String.IsNullOrEmpty(formVm.ContactFaxNum) Then
         If Not (regexPhone.IsMatch(formVm.ContactFaxNum) Or formVm.ContactFaxNum.Length = 0) Then
            RetErrors.Add("Validation_Fax", "The fax number is not valid.")
         End If

      End If

      If Not String.IsNullOrEmpty(formVm.ContactEmail) Then
         If Not ValidateEmail(formVm.ContactEmail) Then
            RetErrors.Add("Validation_Email", "The email is not valid.")
         End If
      End If

      Return RetErrors
   End Function

End Class
''' <summary>
''' Validator for the 1098-E, which checks the payer, the recipient and the Box 1 interest amount.
''' </summary>
Public Class Validator1098E
   Inherits ValidatorBase

   ''' <summary>
   ''' Runs ValidPayer, then ValidRecipient with Nothing as its second argument, writing each result
   ''' back to the view model. ValidForm then reads those stored objects when it checks the account
   ''' number.
   ''' </summary>
   Public Function Valid(ByRef formVm As IrsForm1098Evm) As Dictionary(Of String, String)
      Dim thisFormPayer As FilerVm = formVm.CurrRecipientVm.ParentFilerVm
      ValidPayer(thisFormPayer, Nothing)
      formVm.CurrRecipientVm.ParentFilerVm = thisFormPayer

      Dim thisRecipient As RecipientVm = formVm.CurrRecipientVm
      ValidRecipient(thisRecipient, Nothing)
      formVm.CurrRecipientVm = thisRecipient
      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

   ''' <summary>
   ''' The Box 1 amount is passed through CheckAmtField with the form's corrected flag before the
   ''' emptiness test below, so that test sees the returned value.
   ''' </summary>
   Public Sub ValidForm(ByRef formVm As IrsForm1098Evm)

      formVm.AmtLoanInterest = CheckAmtField(formVm.AmtLoanInterest, "BOX1", formVm.IsCorrected, "")

      If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
         ' The account number is checked only when one is present, against the payer's TaxId and
         ' the recipient's formatted TIN, so CurrRecipientVm and its ParentFilerVm must be set.
         ' The literal string "Valid" means success, and any other returned text is the message
         ' stored under the account key.
         Dim acctNumMsg As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "")
         If Not acctNumMsg = "Valid" Then
            RetErrors("Valid accountNumber|ACCOUNT_NO") = acctNumMsg
         End If
      End If


      ' An empty Box 1 is always an error. Only the wording changes with the corrected flag: an
      ' original asks for an amount above zero, while a corrected form states that zero is
      ' accepted.
      If String.IsNullOrEmpty(formVm.AmtLoanInterest) Then
         If formVm.IsCorrected = False Then
            RetErrors.Add("Validation Box 1|BOX1", "An amount greater than 0 is required in Box 1.")
         Else
            RetErrors.Add("Validation Box 1|BOX1", "An amount is required in Box 1. Zero is accepted.")
         End If
      End If
   End Sub
   ''' <summary>
   ''' The import path skips ValidPayer and checks only the recipient and the form. The
   ''' account-number check in ValidForm still reads the payer's TaxId from ParentFilerVm.
   ''' </summary>
   Public Function ValidImport(ByRef formVm As IrsForm1098Evm) As Dictionary(Of String, String)
      Dim thisRecipient As RecipientVm = formVm.CurrRecipientVm
      ValidRecipient(thisRecipient, Nothing)
      formVm.CurrRecipientVm = thisRecipient
      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

End Class
''' <summary>
''' Validator for the 1098-T, which passes "1098t" to ValidRecipient so the base class can apply
''' recipient checks specific to this form.
''' </summary>
Public Class Validator1098T
   Inherits ValidatorBase

   ''' <summary>
   ''' Runs the payer check, then the recipient check, writing each back to the view model, then the
   ''' form rules. RetErrors is returned holding all three sets of errors.
   ''' </summary>
   Public Function Valid(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)
      Dim thisFormPayer As FilerVm = formVm.CurrRecipientVm.ParentFilerVm
      ValidPayer(thisFormPayer, Nothing)
      formVm.CurrRecipientVm.ParentFilerVm = thisFormPayer

      Dim thisRecipient As RecipientVm = formVm.CurrRecipientVm
      ValidRecipient(thisRecipient, "1098t")
      formVm.CurrRecipientVm = thisRecipient
      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

   Public Function ValidForm(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)

      ' All five amounts are rewritten through CheckAmtField with True as the third argument,
      ' regardless of whether the form is corrected.
      formVm.AmtQualifiledReceived = CheckAmtField(formVm.AmtQualifiledReceived, "f1", True, "")
      formVm.AmtAdjustmentsYear = CheckAmtField(formVm.AmtAdjustmentsYear, "f4", True, "")
      formVm.AmtScholarships = CheckAmtField(formVm.AmtScholarships, "f5", True, "")
      formVm.AmtAdjustCsholarships = CheckAmtField(formVm.AmtAdjustCsholarships, "f6", True, "")
      formVm.AmtInsrefund = CheckAmtField(formVm.AmtInsrefund, "f10", True, "")
      SharedValidations(formVm)
      If formVm.IsCorrected Then
         CorrectedValidations(formVm)
      Else
         OriginalValidations(formVm)
      End If
      Return RetErrors
   End Function

   Private Sub SharedValidations(ByRef formVm As IrsForm1098Tvm)


      ' This is the same account-number check as on the 1098-E, keyed to the "raccountno" field,
      ' so the recipient and its ParentFilerVm must be set whenever an account number is given.
      If Not String.IsNullOrEmpty(formVm.AccountNumber) Then
         Dim acctNumMsg As String = IsAcctNumberValid(formVm.AccountNumber, formVm.CurrRecipientVm.ParentFilerVm.TaxId, formVm.CurrRecipientVm.TaxIdFormatted, "")
         If Not acctNumMsg = "Valid" Then
            RetErrors("Valid accountNumber|raccountno") = acctNumMsg
         End If
      End If

      If Not IsValidIrsAmount(formVm.AmtQualifiledReceived, "f1") Or
         Not IsValidIrsAmount(formVm.AmtAdjustmentsYear, "f4") Or
         Not IsValidIrsAmount(formVm.AmtScholarships, "f5") Or
         Not IsValidIrsAmount(formVm.AmtAdjustCsholarships, "f6") Or
         Not IsValidIrsAmount(formVm.AmtInsrefund, "f10") Then

      End If

      ' At least one of Boxes 1, 4, 5, 6 and 10 must hold a value after CheckAmtField. When all
      ' five are empty, the single error is attached to the f1 input.
      If String.IsNullOrEmpty(formVm.AmtQualifiledReceived) AndAlso
               String.IsNullOrEmpty(formVm.AmtAdjustmentsYear) AndAlso
               String.IsNullOrEmpty(formVm.AmtScholarships) AndAlso
               String.IsNullOrEmpty(formVm.AmtInsrefund) AndAlso
               String.IsNullOrEmpty(formVm.AmtAdjustCsholarships) Then
         RetErrors.Add("Validation Box ALL|f1", "A value is required in at least one of Boxes 1, 4, 5, 6, or 10.")
      End If

      ' The Box 7 flag is held as text and counts as set only for "True" or "1". Nothing, an empty
      ' string or any other text leaves Box 1 optional.
      If formVm.IsBegininJanuary = "True" OrElse formVm.IsBegininJanuary = "1" Then
         If String.IsNullOrEmpty(formVm.AmtQualifiledReceived) Then
            RetErrors.Add("Validation Box 7|f7_bit", "Box 1 is required if Box 7 is checked.")
         End If
      End If
   End Sub
   Private Sub OriginalValidations(ByRef formVm As IrsForm1098Tvm)

   End Sub

   Private Sub CorrectedValidations(ByRef formVm As IrsForm1098Tvm)

   End Sub
   ''' <summary>
   ''' The import path validates the recipient with the same "1098t" argument but skips the payer.
   ''' ValidForm still reads the payer's TaxId when an account number is present.
   ''' </summary>
   Public Function ValidImport(ByRef formVm As IrsForm1098Tvm) As Dictionary(Of String, String)
      Dim thisRecipient As RecipientVm = formVm.CurrRecipientVm
      ValidRecipient(thisRecipient, "1098t")
      formVm.CurrRecipientVm = thisRecipient
      'CAll validationn shared betwenn both forms

      ValidForm(formVm)

      Return RetErrors
   End Function

End Class
