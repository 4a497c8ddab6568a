' Checks a 3921 form view model and gathers its errors in the inherited RetErrors. Valid runs the
' payer, recipient and form checks, while ValidImport runs only the recipient and form checks.
' ValidForm passes the amounts, share count and description lines through the base helpers. It
' then rejects a recipient SSN starting with 9, requires boxes 3 and 4, checks that the share
' count is an integer and validates the grant and exercise dates. ValidForm returns RetErrors as
' Object, and its callers ignore that result.
Imports System.Text.RegularExpressions

Namespace Validation.FormValidation
    Public Class _3921Validator
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm3921VM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors
        End Function

        Public Function ValidForm(ByRef formVm As IrsForm3921VM)
            formVm.AmtExercisePrice = CheckAmtField(formVm.AmtExercisePrice, "BOX3")
            formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4")
            formVm.NumberOfShares = CheckINTField(formVm.NumberOfShares, "BOX5")
            formVm.PropertyDesc1 = CheckStringField(formVm.PropertyDesc1, "BOX6_1")
            formVm.PropertyDesc2 = CheckStringField(formVm.PropertyDesc2, "BOX6_2")
            formVm.PropertyDesc3 = CheckStringField(formVm.PropertyDesc3, "BOX6_3")
            formVm.PropertyDesc4 = CheckStringField(formVm.PropertyDesc4, "BOX6_4")

            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or all amounts should be zero"
            End If
            ' IsMatch is not anchored, so the pattern may match anywhere in TaxId. For example,
            ' '912-34-5678' gives the error, while '912345678' without dashes skips the check.
            ' TaxId must not be Nothing, because IsMatch is given it directly.
            If (Regex.IsMatch(formVm.CurrRecipientVm.TaxId, "\d{3}-\d{2}-\d{4}")) Then
                If formVm.CurrRecipientVm.TaxId.StartsWith("9") Then
                    RetErrors.Add("Validation EmployerSSN|TIN", "Recipient's SSN is invalid for this form type.")
                End If
            End If

            ' Boxes 3 and 4 are both required, so either one being empty is enough for the error.
            If String.IsNullOrEmpty(formVm.AmtExercisePrice) Or String.IsNullOrEmpty(formVm.AmtFairMarket) Then
                RetErrors.Add("Validation Box 3|BOX3", "Please enter amounts in Box 3 and 4" & strmsg & ".")
            End If

            Dim BOXAmount As Integer
            ' In VB a Nothing string compares equal to String.Empty, so an unset share count is
            ' skipped. A value that is still non-blank after CheckINTField must parse as an
            ' Integer, so '1.5' or '1,000' fails.
            If formVm.NumberOfShares <> String.Empty AndAlso Not Integer.TryParse(formVm.NumberOfShares, BOXAmount) Then
                RetErrors.Add("Validation Box 5|BOX5", "Box 5 data type must be numeric.")
            End If


            Dim DateTran As DateTime
            Dim earliestDate As DateTime = DateTime.Parse("1900-1-1")

            ' After trimming, only lengths 0, 8, 9 or 10 pass, e.g. "12/31/2017" is 10. A blank
            ' date adds no error. A non-blank date either fails to parse and gets a format error,
            ' or is checked against the range 01/01/1900 through 12/31/2017 inclusive. Parsing
            ' uses the current culture. A date never set (Nothing) counts as blank.
            If formVm.Dategranted Is Nothing OrElse (formVm.Dategranted.Trim.Length = 10 Or formVm.Dategranted.Trim.Length = 8 Or formVm.Dategranted.Trim.Length = 9 Or formVm.Dategranted.Trim.Length = 0) Then
                If Not DateTime.TryParse(formVm.Dategranted, DateTran) AndAlso Not String.IsNullOrEmpty(formVm.Dategranted) Then
                    RetErrors.Add("Validation Box 1 date format|BOX1", "Invalid date format for Box 1.")
                End If

                ' Convert.ToDateTime parses the same string again with the same culture, so it
                ' yields the value that TryParse accepted.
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

            ' Box 2 follows the same length, blank, parse and range rules as box 1 above, with its
            ' own error keys.
            If formVm.DateExercised Is Nothing OrElse (formVm.DateExercised.Trim.Length = 10 Or formVm.DateExercised.Trim.Length = 8 Or formVm.DateExercised.Trim.Length = 9 Or formVm.DateExercised.Trim.Length = 0) Then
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

        Public Function ValidImport(ByRef formVm As IrsForm3921VM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
