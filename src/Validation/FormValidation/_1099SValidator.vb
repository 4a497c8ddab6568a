' Checks a 1099-S form view model and gathers its errors in the inherited RetErrors. Valid runs
' the payer, recipient and form checks, while ValidImport runs only the recipient and form checks.
' ValidForm passes the description lines and the two amount boxes through the base helpers. It
' then checks the closing date's length, format and range, and requires an amount in box 2 or box
' 6.
Namespace Validation.FormValidation
    Public Class _1099SValidator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099SVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors
        End Function

        ''' <summary>
        ''' A ClosingDate never set (Nothing) is reported as blank.
        ''' </summary>
        Public Sub ValidForm(ByRef formVm As IrsForm1099SVM)
            formVm.Description1 = CheckStringField(formVm.Description1, "f3_line1")
            formVm.Description2 = CheckStringField(formVm.Description2, "f3_line2")
            formVm.Description3 = CheckStringField(formVm.Description3, "f3_line3")
            formVm.AmtGrossProceeds = CheckAmtField(formVm.AmtGrossProceeds, "f2")
            formVm.AmtRealEstateTax = CheckAmtField(formVm.AmtRealEstateTax, "f6")
            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or all amounts should be zero"
            End If
            Dim DateTran As DateTime
            Dim earliestDate As DateTime = DateTime.Parse("1900-1-1")

            ' After trimming, only lengths 0, 8, 9 and 10 reach the parse, for example '1/5/2017'
            ' (8) and '12/31/2017' (10). Any other length is a format error without parsing.
            If formVm.ClosingDate Is Nothing OrElse (formVm.ClosingDate.Trim.Length = 10 Or formVm.ClosingDate.Trim.Length = 8 Or formVm.ClosingDate.Trim.Length = 9 Or formVm.ClosingDate.Trim.Length = 0) Then
                ' Unlike the date boxes in the 3921 and 3922 validators, a blank closing date is
                ' an error here. Parsing uses the current culture.
                If DateTime.TryParse(formVm.ClosingDate, DateTran) Or String.IsNullOrEmpty(formVm.ClosingDate) Then
                    If String.IsNullOrEmpty(formVm.ClosingDate) Then
                        RetErrors.Add("Validation Box 1|f1_date", "Date of closing must not be blank and must not be after 12/31/2017.")
                    Else
                        Dim Date_Transfered As Date = Convert.ToDateTime(formVm.ClosingDate)
                        ' The range is inclusive, so 12/31/2017 and 01/01/1900 themselves pass. A
                        ' date of 01/01/2018 gets the blank-or-after error, and 12/31/1899 gets
                        ' the lower-bound error.
                        If DateTime.Compare(Date_Transfered, Convert.ToDateTime("2017-12-31")) > 0 Then
                            RetErrors.Add("Validation Box 1|f1_date", "Date of closing must not be blank and must not be after 12/31/2017.")
                        ElseIf DateTime.Compare(Date_Transfered, earliestDate) < 0 Then
                            RetErrors.Add("Validation Box 1|f1_date", "Date of closing must be after 01/01/1900.")
                        End If
                    End If
                Else
                    RetErrors.Add("Validation Box 1|f1_date", "Invalid date format for Box 1.")
                End If
            Else
                RetErrors.Add("Validation Box 1|f1_date", "Invalid date format for Box 1.")
            End If
            ' Whitespace counts as blank, and an amount in either box 2 or box 6 is enough.
            If String.IsNullOrWhiteSpace(formVm.AmtGrossProceeds) And String.IsNullOrWhiteSpace(formVm.AmtRealEstateTax) Then
                RetErrors.Add("Valid not full state information|f2", "There must be an amount in one of these boxes: 2, 6" & strmsg & ".")
            End If

        End Sub

        Public Function ValidImport(ByRef formVm As IrsForm1099SVM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
