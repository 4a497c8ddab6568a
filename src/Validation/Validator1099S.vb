' Validates a 1099-S view model and collects error messages, keyed as "label|field id", in the
' inherited RetErrors dictionary. Valid runs the payer, recipient and form checks in that order,
' and ValidImport skips the payer step. ValidForm first writes normalized description and amount
' values back onto the view model. It then applies one of two rule sets, chosen by IsCorrected,
' and ends with a Box 3 length limit that applies in both cases. Every entry point returns the
' same shared dictionary, so errors from all stages accumulate together.
#Region " Imports "


#End Region

Namespace Validation

    Public Class Validator1099S
        Inherits ValidatorBase

#Region " Public Methods "

        Public Function Valid(ByRef formVm As IrsForm1099Svm) As Dictionary(Of String, String)

            ' CurrRecipientVm must be set, since its ParentFilerVm is read here to reach the
            ' payer.
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

        ''' <summary>
        ''' Each CheckXxx call replaces the property with the value it returns, so every later test
        ''' in this method sees those returned values rather than the raw input.
        ''' </summary>
        Public Sub ValidForm(ByRef formVm As IrsForm1099Svm)

            '----------- Descriptions
            formVm.Description1 = CheckStringField1099A(formVm.Description1, "f3_line1")
            formVm.Description2 = CheckStringField1099A(formVm.Description2, "f3_line2")
            formVm.Description3 = CheckStringField1099A(formVm.Description3, "f3_line3")

            '-------------- Amounts
            formVm.AmtGrossProceeds = CheckAmtField(formVm.AmtGrossProceeds, "f2", True, "")
            formVm.AmtRealEstateTax = CheckAmtField(formVm.AmtRealEstateTax, "f6", formVm.IsCorrected, "")

            Dim fromDateObject As DateTime
            ' This is the lower bound for Box 1, and LastDayOfTheYear is the upper bound. Both
            ' comparisons are strict, so a date equal to either bound passes.
            Dim earliestDate As DateTime = DateTime.Parse(FirstDayOf1800)
            Dim errmsg As String = String.Empty

            ' On a corrected form an empty closing date is accepted. Only a non-blank value that
            ' fails to parse, or a parsed value outside the bounds, is reported.
            If formVm.IsCorrected = True Then
                '---------------------------------------------------check date information vali december 31 2019 and greater 01011800

                If String.IsNullOrEmpty(formVm.ClosingDate) = False AndAlso formVm.ClosingDate.Trim.Length > 0 AndAlso DateTime.TryParse(formVm.ClosingDate, fromDateObject) = False Then
                    If String.IsNullOrEmpty(formVm.ClosingDate) = False Then

                        RetErrors.Add("Validation Box 1 format|f1_date", "Invalid date format in Box 1.")
                    End If


                End If


                '--------------------------------------------------------
                If DateTime.TryParse(formVm.ClosingDate, fromDateObject) Then
                    ' Passing the string ClosingDate to Compare relies on implicit conversion. It
                    ' only runs after TryParse has succeeded, and the upper bound is tested first,
                    ' so at most one range error is added.
                    If (DateTime.Compare(formVm.ClosingDate, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then
                        RetErrors.Add("Validation Box 1Max|f1_date", "Please enter a date between 1/1/1800 and 12/31/2019.")
                    Else
                        If (DateTime.Compare(fromDateObject, earliestDate) < 0) Then
                            RetErrors.Add("Validation Box 1 format|f1_date", "Please enter a date between 1/1/1800 and 12/31/2019.")
                        End If

                    End If

                End If

                '------------------------------------------------correcte
                If ValidationList.CheckAmtZero(formVm.AmtGrossProceeds.Trim) = False AndAlso ValidationList.CheckAmtZero(formVm.AmtRealEstateTax.Trim) = False Then

                    errmsg = "Please enter an amount in corrected box. The corrected amount could be zero."

                    RetErrors.Add("Validation Correction|fCorrect", errmsg)
                End If

            End If

            If Not formVm.IsCorrected Then
                '================================================
                If formVm.ClosingDate Is Nothing OrElse (formVm.ClosingDate.Trim.Length = 10 Or formVm.ClosingDate.Trim.Length = 8 Or formVm.ClosingDate.Trim.Length = 9 Or formVm.ClosingDate.Trim.Length = 0) Then


                    If (DateTime.TryParse(formVm.ClosingDate, fromDateObject) Or String.IsNullOrEmpty(formVm.ClosingDate)) Then
                        '---------------------- Check ClosingDate if isValid False then is Empty.

                        If String.IsNullOrEmpty(formVm.ClosingDate) Then
                            ' On an uncorrected form an empty or Nothing closing date is always an
                            ' error.
                            RetErrors.Add("Validation Box 1|f1_date", "Please enter a date between 1/1/1800 and 12/31/2019.")

                        Else
                            Dim closingDate As DateTime = Convert.ToDateTime(formVm.ClosingDate)

                            If (DateTime.Compare(closingDate, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then

                                RetErrors.Add("Validation Box 1|f1_date", "Please enter a date between 1/1/1800 and 12/31/2019.")

                            Else

                                If (DateTime.Compare(closingDate, earliestDate) < 0) Then

                                    RetErrors.Add("Validation Box 1|f1_date", "Please enter a date between 1/1/1800 and 12/31/2019.")

                                End If

                            End If

                        End If

                    Else
                        RetErrors.Add("Validation Box 1|f1_date", "Invalid date format for Box 1.")

                    End If

                Else
                    RetErrors.Add("Validation Box 1|f1_date", "Invalid date format for Box 1.")

                End If

                ' Both amounts blank is an error only when IsServices holds "False" or "0". On
                ' this path errmsg is still empty, because it is only set on the corrected path,
                ' so the message ends right after the box list.
                If String.IsNullOrWhiteSpace(formVm.AmtGrossProceeds) AndAlso String.IsNullOrWhiteSpace(formVm.AmtRealEstateTax) AndAlso (formVm.IsServices = "False" Or formVm.IsServices = "0") Then
                    RetErrors.Add("Valid no amount information|f2", "There must be an amount in one of these boxes: 2, 6" + errmsg + ".")
                End If

                ' At least one of the three Box 3 lines must contain non-whitespace text.
                If String.IsNullOrWhiteSpace(formVm.Description1) AndAlso String.IsNullOrWhiteSpace(formVm.Description2) AndAlso String.IsNullOrWhiteSpace(formVm.Description3) Then
                    RetErrors.Add("Valid not full description|f3_line1", "You must provide information in Box 3.")
                End If

            End If

            ' This runs on both corrected and uncorrected forms. Len counts Nothing as 0, so lines
            ' of 50, 40 and 20 characters total 110 and exceed the 108 limit.
            If ((Len(formVm.Description1) + Len(formVm.Description2) + Len(formVm.Description3)) > 108) Then


                ' Assigning through the indexer replaces any entry already under this key, where
                ' Dictionary.Add would throw.
                RetErrors("Validation MaxBOX3_1|f3_line1") = "The maximum characters allowed in Box 3 is 108 characters."

            End If

        End Sub

#End Region

#Region "Import Data Validation"

        ''' <summary>
        ''' This is the import path: only the recipient and form checks run, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099Svm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

#End Region

    End Class

End Namespace
