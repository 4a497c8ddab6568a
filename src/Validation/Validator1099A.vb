' Validates a 1099-A form into the inherited RetErrors dictionary. Valid checks payer, recipient
' and form in that order, and ValidImport skips the payer. ValidForm writes boxes 2 and 4 and the
' three box 6 lines back from the Check helpers. It then checks the box 1 date, requires an amount
' in box 2 or box 4, and caps box 6 at 106 characters in total.
Namespace Validation
    ''' <summary>
    ''' Validator for 1099A
    ''' </summary>
    Public Class Validator1099A
        Inherits ValidatorBase
        'Validates Payer, Recipient, Form info
        Public Function Valid(ByRef formVm As IrsForm1099Avm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)

            Return RetErrors
        End Function
        'Validates form info
        Public Function ValidForm(ByRef formVm As IrsForm1099Avm) As Dictionary(Of String, String)
            Dim correctionMessage As String = String.Empty
            formVm.AmtBalance = CheckAmtField(formVm.AmtBalance, "BOX2", formVm.IsCorrected, "")
            formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4", formVm.IsCorrected, "")
            ' The first two description lines go through the 35-character helper; the third uses a
            ' helper of its own.
            formVm.Desc1 = CheckStringField35Chars(formVm.Desc1, "BOX6_1")
            formVm.Desc2 = CheckStringField35Chars(formVm.Desc2, "BOX6_2")
            formVm.Desc3 = CheckStringField1099A(formVm.Desc3, "BOX6_3")

            Dim dateTemp As Date
            Dim minDate As Date = Date.Parse(FirstDayOf1900)
            ' An empty box 1 is allowed. Only non-empty text that fails TryParse gets the format
            ' error.
            If Not String.IsNullOrEmpty(formVm.AcquisitionDate) AndAlso
               Not Date.TryParse(formVm.AcquisitionDate, dateTemp) Then
                If Not String.IsNullOrEmpty(formVm.AcquisitionDate) Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Invalid date format in Box 1.")
                End If
            End If
            ' A parsable date after LastDayOfTheYear, or before the FirstDayOf1900 bound, gets a
            ' range error. Its format key cannot collide with the one above, which needs a failed
            ' parse.
            If Date.TryParse(formVm.AcquisitionDate, dateTemp) Then
                If CDate(formVm.AcquisitionDate) > Convert.ToDateTime(LastDayOfTheYear) Then
                    RetErrors.Add("Validation Box 1Max|BOX1", "Date cannot be later than 12/31/2019.")
                ElseIf dateTemp < minDate Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Box 1 must be after 01/01/1900.")
                End If
            End If

            If formVm.IsCorrected Then
                ' Corrected form: the error is raised only when CheckAmtZero is False for both
                ' boxes. Original form: the error is raised only when both boxes are empty.
                If Not ValidationList.CheckAmtZero(formVm.AmtBalance.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.AmtFairMarket.Trim) Then
                    correctionMessage = "Please enter an amount in Box 2 and/or Box 4. You can enter $0 for an amount."
                    RetErrors.Add("Validation Correction|fCorrect", correctionMessage)
                End If
            Else
                If String.IsNullOrEmpty(formVm.AmtBalance) AndAlso String.IsNullOrEmpty(formVm.AmtFairMarket) Then
                    RetErrors.Add("Validation Box 2and4|BOX2", "Please enter an amount in Box 2 and/or Box 4.")
                End If
            End If
            ' Len counts Nothing as 0, so unset lines add nothing. Lines of 40, 40 and 30
            ' characters total 110 and fail. Item assignment adds the entry or overwrites it,
            ' instead of throwing on an existing key.
            If Len(formVm.Desc1) + Len(formVm.Desc2) + Len(formVm.Desc3) > 106 Then
                RetErrors.Item("Validation MaxBOX6_1|BOX6_1") = "The maximum characters allowed in Box 6 is 106 characters."
            End If

            Return RetErrors
        End Function
        'Validates import data
        Public Function ValidImport(ByRef formVm As IrsForm1099Avm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class


End Namespace
