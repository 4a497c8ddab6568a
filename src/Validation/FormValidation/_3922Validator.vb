' Checks a 3922 form view model and gathers its errors in the inherited RetErrors. Valid runs the
' payer, recipient and form checks, while ValidImport runs only the recipient and form checks.
' ValidForm passes the amounts and share count through the base helpers, requires one of boxes 3
' to 5, checks the share count and rejects a recipient SSN starting with 9. It then validates the
' transfer, grant and exercise dates in that order, using the same rules for each. ValidForm
' returns RetErrors as Object.
Imports System.Text.RegularExpressions

Namespace Validation.FormValidation
    Public Class _3922Validator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm3922VM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors
        End Function

        Public Function ValidForm(ByRef formVm As IrsForm3922VM)
            formVm.AmtFMVGrant = CheckAmtField(formVm.AmtFMVGrant, "BOX3")
            formVm.AmtFMVExercise = CheckAmtField(formVm.AmtFMVExercise, "BOX4")
            formVm.AmtExercisePrice = CheckAmtField(formVm.AmtExercisePrice, "BOX5")
            formVm.NumberOfShares = CheckINTField(formVm.NumberOfShares, "BOX6")
            formVm.AmtDeterminedOption = CheckAmtField(formVm.AmtDeterminedOption, "BOX8")

            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or all amounts should be zero"
            End If

            ' The error fires only when boxes 3, 4 and 5 are all empty. Box 8 does not count
            ' toward this rule.
            If String.IsNullOrEmpty(formVm.AmtFMVGrant) AndAlso String.IsNullOrEmpty(formVm.AmtFMVExercise) AndAlso String.IsNullOrEmpty(formVm.AmtExercisePrice) Then
                RetErrors.Add("Validation Box 3|BOX3", "There must be an amount in one of these boxes: 3, 4, 5" & strmsg & ".")
            End If

            Dim BOXAmount As Integer
            ' A Nothing share count compares equal to String.Empty in VB and is skipped. A value
            ' that is still non-blank after CheckINTField must parse as an Integer.
            If formVm.NumberOfShares <> String.Empty AndAlso Not Integer.TryParse(formVm.NumberOfShares, BOXAmount) Then
                RetErrors.Add("Validation Box 6|BOX6", "Box 6 data type must be numeric.")
            End If


            Dim DateTran As DateTime
            Dim earliestDate As DateTime = DateTime.Parse("1900-1-1")
            ' The unanchored match finds a dashed SSN pattern anywhere in TaxId, which must not be
            ' Nothing. A value starting with 9, such as '912-34-5678', is rejected.
            If (Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
                If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                    RetErrors.Add("Validation EmployerSSN|TIN", "Recipient's SSN is invalid for this form type.")
                End If
            End If

            ' Unlike the 3921 validator, there is no Nothing guard here, so DateTransferred,
            ' Dategranted and DateExercised must all be non-null strings before Trim is called.
            ' After trimming, only lengths 0, 8, 9 and 10 are parsed, and a blank date adds no
            ' error.
            If formVm.DateTransferred.Trim.Length = 10 Or formVm.DateTransferred.Trim.Length = 8 Or formVm.DateTransferred.Trim.Length = 9 Or formVm.DateTransferred.Trim.Length = 0 Then
                If Not DateTime.TryParse(formVm.DateTransferred, DateTran) AndAlso Not String.IsNullOrEmpty(formVm.DateTransferred) Then
                    RetErrors.Add("Validation Box 7 date format|BOX7", "Invalid date format for Box 7.")
                End If

                ' A parsed date must fall from 01/01/1900 through 12/31/2017 inclusive. For
                ' example, '1/1/2018' gets the 'later than' error and '12/31/1899' gets the 'must
                ' be after' error. Parsing uses the current culture.
                If DateTime.TryParse(formVm.DateTransferred, DateTran) Then
                    Dim Date_Transfered As Date = Convert.ToDateTime(formVm.DateTransferred)
                    If DateTime.Compare(Date_Transfered, Convert.ToDateTime("2017-12-31")) > 0 Then
                        RetErrors.Add("Validation Box 7|BOX7", "Box 7 cannot be later than 12/31/2017.")
                    ElseIf DateTime.Compare(Date_Transfered, earliestDate) < 0 Then
                        RetErrors.Add("Validation Box 7 format|BOX7", "Box 7 must be after 01/01/1900.")
                    End If

                End If
            Else
                RetErrors.Add("Validation Box 7 date format|BOX7", "Invalid date format for Box 7.")

            End If

            ' Box 1, the grant date, uses the same length, blank, parse and range rules as box 7.
            If formVm.Dategranted.Trim.Length = 10 Or formVm.Dategranted.Trim.Length = 8 Or formVm.Dategranted.Trim.Length = 9 Or formVm.Dategranted.Trim.Length = 0 Then
                If Not DateTime.TryParse(formVm.Dategranted, DateTran) AndAlso Not String.IsNullOrEmpty(formVm.Dategranted) Then
                    RetErrors.Add("Validation Box 1 date format|BOX1", "Invalid date format for Box 1.")
                End If
                If DateTime.TryParse(formVm.Dategranted, DateTran) Then
                    Dim Date_Transfered As Date = Convert.ToDateTime(formVm.Dategranted)
                    If DateTime.Compare(Date_Transfered, Convert.ToDateTime("2017-12-31")) > 0 Then
                        RetErrors.Add("Validation Box 1|BOX1", "Box 1 cannot be later than 12/31/2017.")
                    ElseIf DateTime.Compare(Date_Transfered, earliestDate) < 0 Then
                        RetErrors.Add("Validation Box 1 format|BOX1", "Box 1 must be after 01/01/1900.")
                    End If
                End If
            Else
                RetErrors.Add("Validation Box 1 date format|BOX1", "Invalid date format for Box 1.")

            End If

            ' Box 2, the exercise date, uses the same rules again, with its own keys.
            If formVm.DateExercised.Trim.Length = 10 Or formVm.DateExercised.Trim.Length = 8 Or formVm.DateExercised.Trim.Length = 9 Or formVm.DateExercised.Trim.Length = 0 Then

                If Not DateTime.TryParse(formVm.DateExercised, DateTran) AndAlso Not String.IsNullOrEmpty(formVm.DateExercised) Then
                    RetErrors.Add("Validation Box 2 date format|BOX2", "Invalid date format for Box 2.")
                End If
                If DateTime.TryParse(formVm.DateExercised, DateTran) Then
                    Dim Date_Transfered As Date = Convert.ToDateTime(formVm.DateExercised)
                    If DateTime.Compare(Date_Transfered, Convert.ToDateTime("2017-12-31")) > 0 Then
                        RetErrors.Add("Validation Box 2|BOX2", "Box 2 cannot be later than 12/31/2017.")
                    ElseIf DateTime.Compare(Date_Transfered, earliestDate) < 0 Then
                        RetErrors.Add("Validation Box 2 format|BOX2", "Box 2 must be after 01/01/1900.")
                    End If
                End If
            Else
                RetErrors.Add("Validation Box 2 date format|BOX2", "Invalid date format for Box 2.")

            End If
            Return RetErrors
        End Function

        Public Function ValidImport(ByRef formVm As IrsForm3922VM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
