' Validates a 1099-C view model. Valid checks the payer, the current recipient and the form into
' the inherited RetErrors dictionary, and ValidImport leaves out the payer. ValidForm first
' replaces the three amounts and two description lines with the values CheckAmtField and
' CheckStringField return. It then checks the event code and the event date, that some amount and
' some description is present, and that Box 3 stays below Box 2.
Imports System.Text.RegularExpressions

Namespace Validation.FormValidation

Public Class _1099CValidator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsForm1099CVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsForm1099CVM)
        formVm.AmtDebt = CheckAmtField(formVm.AmtDebt, "f2", False)
        formVm.AmtInterest = CheckAmtField(formVm.AmtInterest, "f3", False)
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "f7", False)
        formVm.Description1 = CheckStringField(formVm.Description1, "f4a")
        formVm.Description2 = CheckStringField(formVm.Description2, "f4b")
        Dim correctedSuffix As String = String.Empty
        ' When the form is marked corrected, the missing-amount message below gains this suffix.
        If formVm.IsCorrected = True Then correctedSuffix = " or all amount boxes should be zero"
        ' Empty text matches, and so does one of these letters, e.g. "a". EventCode must not
        ' be Nothing.
        If Not Regex.IsMatch(formVm.EventCode, "(^[a-hA-H]?$)") Then
            RetErrors.Add("Valid not full state information|f6", "Box 6 must in a-h or A-H.")
        End If

        'Check Date of identifiable event
        Dim f1_dtChk As Date
        Dim minDate As Date = Date.Parse("1900-1-1")
        ' Dates after this fixed upper bound are rejected below. The bound itself still passes,
        ' since only a Date.Compare result above zero is an error.
        Dim maxDate As Date = Date.Parse("2017-12-31")
        ' Same length gate as the W-3c return date, but here a blank date is an error and dates
        ' after maxDate are rejected. An EventDate never set (Nothing) counts as blank.
        If formVm.EventDate Is Nothing OrElse ((formVm.EventDate.Trim.Length = 10) Or (formVm.EventDate.Trim.Length = 8) Or (formVm.EventDate.Trim.Length = 9) Or (formVm.EventDate.Trim.Length = 0)) Then
            If Not String.IsNullOrEmpty(formVm.EventDate) Then
                If Not Date.TryParse(formVm.EventDate, f1_dtChk) Then
                    RetErrors.Add("Valid not full state information|f1_date", "Invalid date format for Box 1.")
                ElseIf Date.Compare(f1_dtChk, minDate) < 0 Then
                    RetErrors.Add("Valid not full state information|f1_date", "Box 1 must be after 01/01/1900.")
                ElseIf Date.Compare(f1_dtChk, maxDate) > 0 Then
                    RetErrors.Add("Valid not full state information|f1_date", "Date of identifiable event must not be blank and must not be after 12/31/2017.")
                End If
            Else
                ' Reached for Nothing or empty text, because unlike the W-3c return date the event
                ' date is required. A value of only spaces is not empty, so it reaches TryParse
                ' instead and gets the format message.
                RetErrors.Add("Valid not full state information|f1_date", "Date of identifiable event must not be blank and must not be after 12/31/2017.")
            End If
        Else
            RetErrors.Add("Valid not full state information|f1_date", "Invalid date format for Box 1.")
        End If


        'Validate Box2
        If String.IsNullOrWhiteSpace(formVm.AmtDebt) And String.IsNullOrWhiteSpace(formVm.AmtInterest) And String.IsNullOrWhiteSpace(formVm.AmtFairMarket) Then
            RetErrors.Add("Valid not full state information|f2", "Please enter at least one amount in Box 2, 3 or 7" + correctedSuffix + ".")
        End If
        If String.IsNullOrWhiteSpace(formVm.Description1) And String.IsNullOrWhiteSpace(formVm.Description2) Then
            RetErrors.Add("Valid not full state information|f4a", "Description in Box 4 is required.")
        End If
        If ValidationList.isValidIrsAmount(formVm.AmtInterest) AndAlso ValidationList.isValidIrsAmount(formVm.AmtDebt) Then
            ' The comparison runs only when at least one of the two amounts is filled. Val reads a
            ' blank as 0, so Box 2 blank with Box 3 "50" gives 0 <= 50 and the error. Box 2 "100"
            ' with Box 3 "100" also fails, since equal amounts are rejected.
            If (Not String.IsNullOrEmpty(formVm.AmtDebt) Or Not String.IsNullOrEmpty(formVm.AmtInterest)) AndAlso
            Val(formVm.AmtDebt) <= Val(formVm.AmtInterest) Then
                RetErrors.Add("Valid box9 and box8 not full state information|f3", "Amount in Box 3 should be less than Box 2.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same checks as Valid, without the payer check.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099CVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
End Namespace
