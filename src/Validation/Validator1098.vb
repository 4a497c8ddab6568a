' Validates a 1098 form and collects errors in the inherited RetErrors dictionary. Valid runs the
' payer check (on the recipient's ParentFilerVm), then the recipient check, then the form check,
' all into that one dictionary. ValidImport skips the payer step. ValidForm writes amounts and
' descriptions back from the Check helpers, then applies the date, correction, box 7/8 and box 9
' rules. IsCorrected picks between the corrected and the original rule set. Each key holds a rule
' name and, after the pipe, the id of the field the error belongs to.
Namespace Validation
    Public Class Validator1098
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1098Vm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)

            Return RetErrors
        End Function

        ''' <summary>
        ''' Dictionary Add throws on a key that is already present. Keys used twice here therefore
        ''' sit on mutually exclusive paths, such as a failed parse versus a successful parse of the
        ''' same date.
        ''' </summary>
        Public Sub ValidForm(ByRef formVm As IrsForm1098Vm)

            formVm.Mortage = CheckAmtField(formVm.Mortage, "f1", formVm.IsCorrected, "")
            ' Box 2 passes True as the third argument whatever IsCorrected is, unlike the other
            ' four amounts.
            formVm.OutStandingMor = CheckAmtField(formVm.OutStandingMor, "f2", True, "")
            formVm.RefundOverpaid = CheckAmtField(formVm.RefundOverpaid, "f4", formVm.IsCorrected, "")
            formVm.MortgageIns = CheckAmtField(formVm.MortgageIns, "f5", formVm.IsCorrected, "")
            formVm.PointPaid = CheckAmtField(formVm.PointPaid, "f6", formVm.IsCorrected, "")

            formVm.PropetyDescription1 = CheckStringField(formVm.PropetyDescription1, "f8_1")
            formVm.PropetyDescription2 = CheckStringField(formVm.PropetyDescription2, "f8_2")
            formVm.PropetyDescription3 = CheckStringField(formVm.PropetyDescription3, "f8_3")
            formVm.PropetyDescription4 = CheckStringField(formVm.PropetyDescription4, "f8_4")
            formVm.Other1 = CheckOtherField(formVm.Other1, "f10a")
            formVm.Other2 = CheckOtherField(formVm.Other2, "f10b")

            ' Built only to test emptiness. VB string concatenation treats Nothing as empty, so
            ' desc is empty only when all four lines are.
            Dim desc As String = formVm.PropetyDescription1 + formVm.PropetyDescription2 + formVm.PropetyDescription3 + formVm.PropetyDescription4

            Dim k As String = String.Empty

            Dim dateTemp As Date
            Dim minDate As Date = Date.Parse(FirstDayOf1800)
            ' A blank or whitespace-only box 3 raises nothing here. Only non-blank text that fails
            ' TryParse gets the format error.
            If (Not String.IsNullOrEmpty(formVm.Origination)) AndAlso formVm.Origination.Trim.Length > 0 AndAlso
              (Not Date.TryParse(formVm.Origination, dateTemp)) Then
                If Not String.IsNullOrEmpty(formVm.Origination) Then
                    RetErrors.Add("Validation Box 3 format|f3", "Invalid date format in Box 3.")
                End If
            End If

            ' A parsable date is range-checked. A date after LastDayOfTheYear gets the Max key,
            ' and one before the FirstDayOf1800 bound gets the format key. That format key cannot
            ' collide with the one above, which needs a failed parse.
            If Date.TryParse(formVm.Origination, dateTemp) Then
                If CDate(formVm.Origination) > Convert.ToDateTime(LastDayOfTheYear) Then
                    RetErrors.Add("Validation Box 3Max|f3", "Date of Box 3 should be between 1/1/1800 and 12/31/2019.")
                ElseIf dateTemp < minDate Then
                    RetErrors.Add("Validation Box 3 format|f3", "Date of Box 3 should be between 1/1/1800 and 12/31/2019.")
                End If
            End If

            If (Not String.IsNullOrEmpty(formVm.Acquisition)) AndAlso formVm.Acquisition.Trim.Length > 0 AndAlso
               (Not Date.TryParse(formVm.Acquisition, dateTemp)) Then
                If Not String.IsNullOrEmpty(formVm.Acquisition) Then
                    RetErrors.Add("Validation Box 11 format|f11", "Invalid date format in Box 11.")
                End If
            End If
            ' Same two-step check for box 11, using the same bounds.
            If Date.TryParse(formVm.Acquisition, dateTemp) Then
                Dim origDate As Date = CDate(formVm.Acquisition)
                If origDate > Convert.ToDateTime(LastDayOfTheYear) Then
                    RetErrors.Add("Validation Box 11Max|f11", "Date of Box 11 should be between 1/1/1800 and 12/31/2019.")
                ElseIf origDate < minDate Then
                    RetErrors.Add("Validation Box 11 format|f11", "Date of Box 11 should be between 1/1/1800 and 12/31/2019.")
                End If
            End If
            If formVm.IsCorrected Then
                ' Each Trim needs the amount to be non-Nothing here. The error is raised only when
                ' CheckAmtZero is False for all five amounts; a single True passes.
                If Not ValidationList.CheckAmtZero(formVm.Mortage.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.OutStandingMor.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.RefundOverpaid.Trim) AndAlso
                     Not ValidationList.CheckAmtZero(formVm.MortgageIns.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.PointPaid.Trim) Then
                    k = "Please enter an amount in corrected box. The corrected amount could be zero."
                    RetErrors.Add("Validation Correction|fCorrect", k)
                End If
                If formVm.HasSameAddress = True AndAlso Not String.IsNullOrEmpty(desc) Then
                    RetErrors.Add("Validation Box 7-1|f8_1", "Box 7 is checked, so box 8 must be blank.")
                End If
                ' Exact text compare: "0" raises this error, while "00" does not.
                If formVm.MortgagedNum = "0" Then
                    RetErrors.Add("Validation Box 9|f9", "Box 9 must be greater than zero or blank.")
                End If
            End If
            Dim iTemp As Integer
            ' Runs in both modes. Non-empty text that is not an integer, such as "2.5", gets the
            ' format error.
            If Not Integer.TryParse(formVm.MortgagedNum, iTemp) AndAlso Not String.IsNullOrEmpty(formVm.MortgagedNum) Then
                RetErrors.Add("Validation Box 9 format|f9", "Invalid numeric format for Box 9.")
            End If
            If Not formVm.IsCorrected Then
                If formVm.HasSameAddress = True AndAlso Not String.IsNullOrEmpty(desc) Then
                    RetErrors.Add("Validation Box 7-1|f8_1", "Box 7 is checked, so boxes 8 must be blank.")
                End If
                ' On an original form, exactly one of box 7 and box 8 must be filled. Box 7
                ' checked with a description is an error, and so is box 7 unchecked without one.
                If formVm.HasSameAddress = False AndAlso String.IsNullOrEmpty(desc) Then
                    RetErrors.Add("Validation Box 7-2|f8_1", "Box 8 must be completed when Box 7 is not checked.")
                End If
                ' Box 9 must be at least 2: "1" fails and "3" passes. Non-integer text gets only
                ' the format error above.
                If Not String.IsNullOrEmpty(formVm.MortgagedNum) Then
                    If (Integer.TryParse(formVm.MortgagedNum, iTemp)) Then
                        If Integer.Parse(formVm.MortgagedNum) < 2 Then
                            RetErrors.Add("Validation Box 9|f9", "Box 9 must be greater than 1 or blank.")
                        End If
                    End If
                End If
            End If

        End Sub

        ''' <summary>
        ''' Checks the recipient and the form only, with no payer step, into the same RetErrors.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1098Vm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

    End Class


End Namespace
