' Validates a W-3C transmittal view model and collects messages in the inherited RetErrors. Valid
' runs the payer check on the recipient's parent filer, then ValidForm, and returns the
' collection. ValidForm first pairs each box's previously reported and corrected amounts through
' ValidPreAndCorr, then rewrites every amount through the inherited CheckAmtField. After that it
' checks the return date, payer kind, Box C count, sick-pay box and contact details, and checks
' the return date again when IsYes is set. The pairing pass reads amounts as entered, before
' CheckAmtField reassigns them.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.Text.RegularExpressions

Namespace Validation
Public Class ValidatorW3C
    Inherits ValidatorBase

    ''' <summary>
    ''' Only the payer and form checks run; no recipient check is called here.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW3CVm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)


        ValidForm(formVm)

        Return RetErrors
    End Function

    ''' <summary>
    ''' Flags a box whose previous and corrected amounts are not filled together. It adds
    ''' message1/message2 when only the corrected amount has text, and message3/message4 when only
    ''' the previous one does. Both empty or both filled pass, and the two conditions cannot both
    ''' hold, so each call adds at most one entry. For example, previous "" with corrected "100"
    ''' adds the first pair. The shared RetErrors is returned.
    ''' </summary>
    Private Function ValidPreAndCorr(pre As String, cor As String, message1 As String, message2 As String, message3 As String, message4 As String)
        If String.IsNullOrEmpty(pre) AndAlso Not String.IsNullOrEmpty(cor) Then
            RetErrors.Add(message1, message2)
        End If

        If Not String.IsNullOrEmpty(pre) AndAlso String.IsNullOrEmpty(cor) Then
            RetErrors.Add(message3, message4)
        End If

        Return RetErrors
    End Function

    ''' <summary>
    ''' Each pairing call passes a box's previous and corrected values with a key and message for
    ''' each direction; the keys end in PRE_ or CORR_ field codes.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW3CVm)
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
        ValidPreAndCorr(formVm.DeferredCompReported, formVm.DeferredCompCorrect, "Validation Box 12a PREblank|PRE_AMT12A", " When Box 12 correcting a value, the corresponding previously reported Box 12 amount must be provided.", "Validation Box 12a PREblank|CORR_AMT12A", "Do not fill in Box 12 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ' Box 14 is checked in one direction only. A corrected amount without a previous one is
        ' flagged, while a previous amount alone passes.
        If String.IsNullOrEmpty(formVm.ThirdPartyTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.ThirdPartyTaxCorrect) Then
            RetErrors.Add("Validation Box 14 PREblank|PRE_ST_WAGE", " When Box 14 correcting a value, the corresponding previously reported Box 14 amount must be provided.")
        End If
        ValidPreAndCorr(formVm.AmtStateWagesReported, formVm.AmtStateWagesCorrect, "Validation Box 16 PREblank|PRE_ST_WAGE", " When Box 16 correcting a value, the corresponding previously reported Box 16 amount must be provided.", "Validation Box 16 PREblank|CORR_ST_WAGE", "Do not fill in Box 16 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtStateTaxReported, formVm.AmtStateTaxCorrect, "Validation Box 17 PREblank|PRE_ST_TAX", " When Box 17 correcting a value, the corresponding previously reported Box 17 amount must be provided.", "Validation Box 17 PREblank|CORR_ST_TAX", "Do not fill in Box 17 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtLocalWagesReported, formVm.AmtLocalWagesCorrect, "Validation Box 18 PREblank|PRE_LC_WAGE1", " When Box 18 correcting a value, the corresponding previously reported Box 18 amount must be provided.", "Validation Box 18 PREblank|CORR_LC_WAGE1", "Do not fill in Box 18 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtLocalTaxReported, formVm.AmtLocalTaxCorrect, "Validation Box 19 PREblank|PRE_LC_TAX", " When Box 19 correcting a value, the corresponding previously reported Box 19 amount must be provided.", "Validation Box 19 PREblank|CORR_LC_TAX", "Do not fill in Box 19 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

        ' Every amount, previous and corrected, is replaced by CheckAmtField's result. All calls
        ' pass False except the Box 14 pair, which passes True.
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
        ' The Box 14 pair goes through CheckAmtField here with its box code, and again below with
        ' an empty code.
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

        Dim returnDate As Date

        ' minDate comes from the inherited FirstDayOf1900 and is the lower bound for Return Date;
        ' a parsed date earlier than it is rejected.
        Dim minDate As Date = Date.Parse(FirstDayOf1900)

        ' Return Date is parsed only when it is Nothing or, after trimming, 0, 8, 9 or 10
        ' characters long; any other length gets the format error without parsing. "1/1/2020" (8)
        ' goes on to TryParse, while a 14-character date-and-time string is rejected outright. A
        ' value made only of whitespace trims to length 0 but is not empty, so it reaches
        ' TryParse, fails, and also gets the format error.
        If formVm.ReturnDate Is Nothing OrElse (formVm.ReturnDate.Trim.Length = 10 Or formVm.ReturnDate.Trim.Length = 8 Or formVm.ReturnDate.Trim.Length = 9 Or formVm.ReturnDate.Trim.Length = 0) Then
            If Not String.IsNullOrEmpty(formVm.ReturnDate) Then
                If Date.TryParse(formVm.ReturnDate, returnDate) = False Then
                    RetErrors.Add("Validation Return Date format", "Invalid date format for Return Date.")
                Else
                    If Date.Compare(returnDate, minDate) < 0 Then
                        RetErrors.Add("Validation Return Date format", "Return Date must be after 01/01/1900.")
                    End If
                End If
            End If
        Else
            ' The three adds of this key sit in exclusive branches, so one pass adds it at most
            ' once.
            RetErrors.Add("Validation Return Date format", "Invalid date format for Return Date.")
        End If

        '3rd party sick pay
        formVm.ThirdPartyTaxReported = CheckAmtField(formVm.ThirdPartyTaxReported, "", True, "")
        formVm.ThirdPartyTaxCorrect = CheckAmtField(formVm.ThirdPartyTaxCorrect, "", True, "")

        ' The payer kind is matched against the CT-1 enum's description text from EnumUtil. Only
        ' the previously reported amounts of Boxes 3 to 7 are tested, so corrected amounts alone
        ' do not trigger the error.
        If (Not String.IsNullOrWhiteSpace(formVm.KindOfPayer)) Then
            If (formVm.KindOfPayer.Equals(EnumUtil.GetEnumDescription(KindOfPayerEnum.CT1))) Then
                If (Not String.IsNullOrWhiteSpace(formVm.SSwagesReported) Or
                                            Not String.IsNullOrWhiteSpace(formVm.SStaxReported) Or
                                            Not String.IsNullOrWhiteSpace(formVm.MedicareWagesReported) Or
                                            Not String.IsNullOrWhiteSpace(formVm.MedicareTaxReported) Or
                                            Not String.IsNullOrWhiteSpace(formVm.SStipsReported)) Then
                    RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
                End If
            End If
        End If

        'Box C
        If Not String.IsNullOrWhiteSpace(formVm.TotalFormCount) Then
            ' A count of zero or less, read through Val, is rejected here.
            If Val(formVm.TotalFormCount) <= 0 Then
                RetErrors.Add("Validation Box C|C", " Box C must be greater than 0.")
            Else
                ' No commas are removed before Val here, so "1,500" reads as 1 and raises no
                ' message. Counts above 250 show a blocking message box and add no error.
                If Val(formVm.TotalFormCount) > 250 Then
                    MsgBox("IRS requires electronic filing for more than 250 forms.", vbInformation, "W-3C")
                End If
            End If
        End If
        ' With Third-Party Sick Pay checked, only the corrected Box 14 amount must be non-blank;
        ' the previously reported one may stay empty.
        If (formVm.IsSickPay And String.IsNullOrWhiteSpace(formVm.ThirdPartyTaxCorrect)) Then
            RetErrors.Add("Validation Box 13 and 14|f14", "Third-Party Sick Pay is checked,  Box 14 correcting should not be blank.")
        End If

        ' Phone and fax must match "(ddd) ddd-dddd" exactly, with one space, for example "(123)
        ' 456-7890". Forms such as "123-456-7890" or extra spaces fail. The phone is required and
        ' the fax is optional.
        Dim strregex As String = "^(\(\d{3}\)\s\d{3}-\d{4})$"
        Dim regex As New Regex(strregex)
        ' A one-character name gets the same key and message as an empty one; the If/ElseIf keeps
        ' the key from being added twice.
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
        ' Email is optional, but a non-empty value must pass the inherited ValidateEmail.
        If Not String.IsNullOrEmpty(formVm.Email) Then
            If Not ValidateEmail(formVm.Email) Then
                RetErrors.Add("Validation_Email", "The email is not valid.")
            End If
        End If
        ' With IsYes set, Return Date must not be blank. A date made only of whitespace fails here
        ' as well as getting the format error above, under a different key.
        If formVm.IsYes Then
            If String.IsNullOrWhiteSpace(formVm.ReturnDate) Then
                RetErrors.Add("Validation_IsYes", "The return date is required when YES is selected.")
            End If
        End If
    End Sub

End Class
End Namespace
