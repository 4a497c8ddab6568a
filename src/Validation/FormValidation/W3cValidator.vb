' Validates a W-3c correction view model, where most boxes hold a previously reported amount and a
' corrected amount. Valid checks the payer of the current recipient and then runs ValidForm; both
' add to the inherited RetErrors dictionary that it returns. ValidForm first flags one-sided pairs
' through ValidPreAndCorr on the raw entries, then replaces every amount with what CheckAmtField
' returns. Only after that does it check the return date, the CT-1 limit on boxes 3 to 7, the form
' count and the sick pay rule, so these read the returned values. Error keys carry the field tag
' after '|'.
Imports LanraNix.TaxSoftware.Enums
Namespace Validation.FormValidation
Public Class W3cValidator
    Inherits ValidatorBase

    ''' <summary>
    ''' As in the W-3 validator, no recipient check runs here, and payer errors are added before
    ''' form errors.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsFormW3cVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Flags a box pair that is filled on one side only. missingPreKey and missingCorKey are the error keys;
    ''' missingPreMessage and missingCorMessage are their texts. IsNullOrEmpty is used, so a value of spaces counts as
    ''' filled. Always returns Nothing.
    ''' </summary>
    Private Function ValidPreAndCorr(ByVal Pre As String, ByVal Cor As String, ByVal missingPreKey As String,
                                     ByVal missingPreMessage As String, ByVal missingCorKey As String, ByVal missingCorMessage As String)
        'If (Pre is nothing and Cor is something) add missingPreKey
        'If (Pre is something and Cor is nothing) add missingCorKey
        If String.IsNullOrEmpty(Pre) AndAlso Not String.IsNullOrEmpty(Cor) Then
            ' Fires when only the corrected side is filled, e.g. Pre "" with Cor "100".
            RetErrors.Add(missingPreKey, missingPreMessage)
        End If
        ' Fires when only the previously reported side is filled, e.g. Pre "100" with Cor Nothing.
        ' At most one of the two checks fires for a pair; both filled or both empty adds nothing.
        If Not String.IsNullOrEmpty(Pre) AndAlso String.IsNullOrEmpty(Cor) Then
            RetErrors.Add(missingCorKey, missingCorMessage)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The full error keys passed to the pair checks differ from call to call, so Dictionary.Add
    ''' never meets a repeated key from these checks.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW3cVM)


        'Check Amounts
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
        ' Box 12 is checked through the deferred compensation pair, under the AMT12A tags.
        ValidPreAndCorr(formVm.DeferredCompReported, formVm.DeferredCompCorrect, "Validation Box 12a PREblank|PRE_AMT12A", " When Box 12 correcting a value, the corresponding previously reported Box 12 amount must be provided.", "Validation Box 12a PREblank|CORR_AMT12A", "Do not fill in Box 12 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")


        ' Box 14 is checked on one side only. A corrected amount without a previously reported one
        ' is flagged, but a previously reported amount with a blank corrected side adds nothing
        ' here. The sick pay rule at the end covers a blank corrected Box 14 when the flag is set.
        If String.IsNullOrEmpty(formVm.ThirdPartyTaxReported) AndAlso Not String.IsNullOrEmpty(formVm.ThirdPartyTaxCorrect) Then
            RetErrors.Add("Validation Box 14 PREblank|PRE_ST_WAGE", " When Box 14 correcting a value, the corresponding previously reported Box 14 amount must be provided.")
        End If
        ValidPreAndCorr(formVm.AmtStateWagesReported, formVm.AmtStateWagesCorrect, "Validation Box 16 PREblank|PRE_ST_WAGE", " When Box 16 correcting a value, the corresponding previously reported Box 16 amount must be provided.", "Validation Box 16 PREblank|CORR_ST_WAGE", "Do not fill in Box 16 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtStateTaxReported, formVm.AmtStateTaxCorrect, "Validation Box 17 PREblank|PRE_ST_TAX", " When Box 17 correcting a value, the corresponding previously reported Box 17 amount must be provided.", "Validation Box 17 PREblank|CORR_ST_TAX", "Do not fill in Box 17 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtLocalWagesReported, formVm.AmtLocalWagesCorrect, "Validation Box 18 PREblank|PRE_LC_WAGE1", " When Box 18 correcting a value, the corresponding previously reported Box 18 amount must be provided.", "Validation Box 18 PREblank|CORR_LC_WAGE1", "Do not fill in Box 18 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")
        ValidPreAndCorr(formVm.AmtLocalTaxReported, formVm.AmtLocalTaxCorrect, "Validation Box 19 PREblank|PRE_LC_TAX", " When Box 19 correcting a value, the corresponding previously reported Box 19 amount must be provided.", "Validation Box 19 PREblank|CORR_LC_TAX", "Do not fill in Box 19 Total of amounts previously reported unless reporting a change. If reporting a change because a value was incorrect, enter a '0' (zero) in the Corrected amounts box.")

        ' Both halves of each pair go through CheckAmtField under the same box tag, e.g. BOX1 for
        ' reported and corrected wages. The returned text replaces the view model value, and
        ' because formVm is ByRef the caller's model sees it.
        formVm.WagesReported = CheckAmtField(formVm.WagesReported, "BOX1", False)
        formVm.WagesCorrect = CheckAmtField(formVm.WagesCorrect, "BOX1", False)
        formVm.FederalTaxReported = CheckAmtField(formVm.FederalTaxReported, "BOX2", False)
        formVm.FederalTaxCorrect = CheckAmtField(formVm.FederalTaxCorrect, "BOX2", False)
        formVm.SSwagesReported = CheckAmtField(formVm.SSwagesReported, "BOX3", False)
        formVm.SSwagesCorrect = CheckAmtField(formVm.SSwagesCorrect, "BOX3", False)
        formVm.SStaxReported = CheckAmtField(formVm.SStaxReported, "BOX4", False)
        formVm.SStaxCorrect = CheckAmtField(formVm.SStaxCorrect, "BOX4", False)

        formVm.MedicareWagesReported = CheckAmtField(formVm.MedicareWagesReported, "BOX5", False)
        formVm.MedicareWagesCorrect = CheckAmtField(formVm.MedicareWagesCorrect, "BOX5", False)
        formVm.MedicareTaxReported = CheckAmtField(formVm.MedicareTaxReported, "BOX6", False)
        formVm.MedicareTaxCorrect = CheckAmtField(formVm.MedicareTaxCorrect, "BOX6", False)

        formVm.SStipsReported = CheckAmtField(formVm.SStipsReported, "BOX7", False)
        formVm.SStipsCorrect = CheckAmtField(formVm.SStipsCorrect, "BOX7", False)
        formVm.AllocatedTipsReported = CheckAmtField(formVm.AllocatedTipsReported, "BOX8", False)
        formVm.AllocatedTipsCorrect = CheckAmtField(formVm.AllocatedTipsCorrect, "BOX8", False)

        formVm.DependentCareCorrect = CheckAmtField(formVm.DependentCareCorrect, "BOX10", False)
        formVm.DependentCareReported = CheckAmtField(formVm.DependentCareReported, "BOX10", False)

        formVm.NonqualifiedPlansReported = CheckAmtField(formVm.NonqualifiedPlansReported, "BOX11", False)
        formVm.NonqualifiedPlansCorrect = CheckAmtField(formVm.NonqualifiedPlansCorrect, "BOX11", False)
        formVm.DeferredCompReported = CheckAmtField(formVm.DeferredCompReported, "BOX12", False)
        formVm.DeferredCompCorrect = CheckAmtField(formVm.DeferredCompCorrect, "BOX12", False)

        formVm.ThirdPartyTaxReported = CheckAmtField(formVm.ThirdPartyTaxReported, "BOX14", False)
        formVm.ThirdPartyTaxCorrect = CheckAmtField(formVm.ThirdPartyTaxCorrect, "BOX14", False)
        formVm.AmtStateWagesReported = CheckAmtField(formVm.AmtStateWagesReported, "BOX16", False)
        formVm.AmtStateWagesCorrect = CheckAmtField(formVm.AmtStateWagesCorrect, "BOX16", False)
        formVm.AmtStateTaxReported = CheckAmtField(formVm.AmtStateTaxReported, "BOX17", False)
        formVm.AmtStateTaxCorrect = CheckAmtField(formVm.AmtStateTaxCorrect, "BOX17", False)
        formVm.AmtLocalWagesReported = CheckAmtField(formVm.AmtLocalWagesReported, "BOX18", False)
        formVm.AmtLocalWagesCorrect = CheckAmtField(formVm.AmtLocalWagesCorrect, "BOX18", False)
        formVm.AmtLocalTaxReported = CheckAmtField(formVm.AmtLocalTaxReported, "BOX19", False)
        formVm.AmtLocalTaxCorrect = CheckAmtField(formVm.AmtLocalTaxCorrect, "BOX19", False)

        'Validate Return-Date
        Dim returnDTChk As Date
        ' Date.Parse on this fixed year-month-day text gives the earliest accepted return date.
        Dim earliestReturnDate As Date = Date.Parse("1900-1-1")
        ' Length gate before parsing. After trimming, 8 to 10 characters covers forms such as
        ' "1/1/2000" (8) through "12/31/2000" (10); 0 means left blank, which is allowed.
        ' A ReturnDate never set (Nothing) counts as blank. A value of only spaces
        ' passes this gate but then fails TryParse.
        If formVm.ReturnDate Is Nothing OrElse ((formVm.ReturnDate.Trim.Length = 10) Or (formVm.ReturnDate.Trim.Length = 8) Or (formVm.ReturnDate.Trim.Length = 9) Or (formVm.ReturnDate.Trim.Length = 0)) Then
            If Not String.IsNullOrEmpty(formVm.ReturnDate) Then
                ' Date.TryParse follows the current culture, so whether a day-first text such as
                ' "31/12/2000" parses depends on it.
                If Not Date.TryParse(formVm.ReturnDate, returnDTChk) Then
                    RetErrors.Add("Validation Return Date format", "Invalid date format for Return Date.")
                ElseIf Date.Compare(returnDTChk, earliestReturnDate) < 0 Then
                    RetErrors.Add("Validation Return Date format", "Return Date must be after 01/01/1900.")
                End If
            End If
        Else
            ' Reached for trimmed lengths other than 0 and 8 to 10, e.g. "January 1, 2000" with 15
            ' characters, without trying to parse. This reuses the key added above, but only one
            ' branch runs per call.
            RetErrors.Add("Validation Return Date format", "Invalid date format for Return Date.")
        End If

        formVm.ThirdPartyTaxReported = CheckAmtField(formVm.ThirdPartyTaxReported, "", False)
        formVm.ThirdPartyTaxCorrect = CheckAmtField(formVm.ThirdPartyTaxCorrect, "", False)

        ' For a CT-1 payer only the previously reported columns of boxes 3 to 7 are checked, so
        ' corrected amounts in those boxes do not raise this error. The values read are the ones
        ' CheckAmtField returned above.
        If Not String.IsNullOrWhiteSpace(formVm.KindOfPayer) AndAlso formVm.KindOfPayer.Equals(Utilities.EnumUtil.GetEnumDescription(KindOfPayerEnum.CT1)) AndAlso ((Not String.IsNullOrWhiteSpace(formVm.SSwagesReported)) Or (Not String.IsNullOrWhiteSpace(formVm.SStaxReported)) Or (Not String.IsNullOrWhiteSpace(formVm.MedicareWagesReported)) Or (Not String.IsNullOrWhiteSpace(formVm.MedicareTaxReported)) Or (Not String.IsNullOrWhiteSpace(formVm.SStipsReported))) Then
            RetErrors.Add("Validation KindEmploye|KindEmploye", "Box 3 - 7 are only used for Social Security and Medicare information. If you need to report this information, check ""941"" box instead of CT-1.")
        End If

        ' A count of zero or less, read through Val, is rejected. Val reads leading digits, so
        ' "251" exceeds 250 and raises the electronic filing message.
        If Not String.IsNullOrWhiteSpace(formVm.TotalFormCount) Then
            ' Unlike the W-3 count, commas are not removed here. Val reads "1,000" as 1, so
            ' neither message is raised, while "0" or "abc" read as 0 and get the first message.
            If Val(formVm.TotalFormCount) <= 0 Then
                RetErrors.Add("Validation Box C|C", " Box C must be greater than 1.")
            ElseIf Val(formVm.TotalFormCount) > 250 Then
                RetErrors.Add("Validation Box D>205|D", " IRS requires electronic filing for more than 250 forms.")
            End If
        End If

        ' With the sick pay flag set, only the corrected Box 14 must be filled; the previously
        ' reported side is not checked here. And evaluates both operands, which needs no guard
        ' because IsNullOrWhiteSpace returns True for Nothing.
        If formVm.IsSickPay And String.IsNullOrWhiteSpace(formVm.ThirdPartyTaxCorrect) Then
            RetErrors.Add("Validation Box 13 and 14|f14", "Third-Party Sick Pay is checked,  Box 14 correcting should not be blank.")
        End If


    End Sub


End Class
End Namespace
