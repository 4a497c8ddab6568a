''' <summary>
''' Validates a 1099-CAP form view model and collects messages in RetErrors. Each key is
''' "description|BOX", with the box name after the bar. Valid checks payer, recipient and form,
''' while ValidImport skips the payer. ValidForm writes normalised field values back to the view
''' model and then runs SharedValidations. SharedValidations checks Box 1 and branches to either
''' corrected or original rules for Boxes 2 and 3. ValidForm finishes with a combined Box 5 length
''' check.
''' </summary>
Public Class Validator1099Cap
    Inherits ValidatorBase

    ''' <summary>
    ''' The result is RetErrors as filled by the payer, recipient and form checks, in that order.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099CapVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsForm1099CapVm)
        ' Each check returns a value that is written back to the view model, so the rules that
        ' follow see the returned text.
        formVm.AmtAggregate = CheckAmtField(formVm.AmtAggregate, "BOX2", formVm.IsCorrected, "")
        formVm.NumberOfShares = CheckNumeric(formVm.NumberOfShares, "BOX3")
        formVm.StockClass = CheckFifteenCharField(formVm.StockClass, "BOX4")
        formVm.Description1 = CheckStringField1099Cap(formVm.Description1, "BOX5_1")
        formVm.Description2 = CheckStringField1099Cap(formVm.Description2, "BOX5_2")
        SharedValidations(formVm)
        ' The two trimmed descriptions are counted together. For example, 40 plus 30 characters
        ' gives 70, which exceeds 65, and the error is filed under BOX5_1.
        If (formVm.Description1.Trim.Length + formVm.Description2.Trim.Length) > 65 Then
            RetErrors("Validation BOX5_1|BOX5_1") = "The maximum characters allowed in Box 5 is 65 characters."
        End If

    End Sub

    Private Sub SharedValidations(ByRef formVm As IrsForm1099CapVm)
        Dim boxDate As Date
        Dim firstDay As Date = Date.Parse(FirstDayOf1900)
        Dim TaxYearLastday As Date = Date.Parse(LastDayOfTaxYear)
        ' Box 1 fails when it is empty, cannot be parsed, or falls before 1/1/1900 or after
        ' LastDayOfTaxYear. Only one of these branches runs, so its Add never repeats the key
        ' within this method.
        If Not String.IsNullOrEmpty(formVm.ExchangeDate) Then
            If Not Date.TryParse(formVm.ExchangeDate, boxDate) Then
                RetErrors.Add("Valid not full date information|BOX1", "Invalid date format in Box 1.")
            Else

                If Date.Compare(boxDate, firstDay) < 0 OrElse Date.Compare(boxDate, TaxYearLastday) > 0 Then
                    RetErrors.Add("Valid not full date information|BOX1", $"A date between 1/1/1900 and {LastDayOfTaxYear} is required in Box 1.")
                End If
            End If
        Else
            RetErrors.Add("Valid not full date information|BOX1", $"A date between 1/1/1900 and {LastDayOfTaxYear} is required in Box 1.")
        End If

        If formVm.IsCorrected Then
            CorrectedValidations(formVm)
        Else
            OriginalValidations(formVm)
        End If

        ' Box 3 is limited to 8 characters and must parse as an Integer. "12345678" passes, while
        ' "1.5" fails the parse.
        If Not String.IsNullOrEmpty(formVm.NumberOfShares) Then
            If formVm.NumberOfShares.Length > 8 Then
                RetErrors("Invalid 8 string value|BOX3") = "You cannot enter more than 8 numeric characters in Box 3, No. of shares exchanged."
            Else
                Dim value As Integer
                If Not Integer.TryParse(formVm.NumberOfShares, value) Then
                    RetErrors("Invalid numeric value|BOX3") = "Invalid value in Box 3."
                End If
            End If
        End If

        If String.IsNullOrEmpty(formVm.StockClass) Then
            RetErrors.Add("Valid Boxes Blank|BOX4", "Box 4 is required.")
        End If
    End Sub

    ''' <summary>
    ''' For an original form, a blank amount or a valid amount under 1000 such as "999.99" fails. An
    ''' amount that is not a valid IRS amount is not flagged here. Box 3 is required and must not be
    ''' zero.
    ''' </summary>
    Private Sub OriginalValidations(ByRef formVm As IrsForm1099CapVm)
        'It is required to have at least a value of 1000.00 in box 2 - Original
        If String.IsNullOrWhiteSpace(formVm.AmtAggregate) OrElse (IsValidIrsAmount(formVm.AmtAggregate, "") AndAlso Val(formVm.AmtAggregate) < 1000) Then
            RetErrors.Add("Valid not full amount information|BOX2", "A value of at least $1,000.00 is required in Box 2.")
        End If

        '3 BOX
        Dim value As Integer
        If (Integer.TryParse(formVm.NumberOfShares, value) AndAlso value = 0) OrElse String.IsNullOrEmpty(formVm.NumberOfShares) Then
            RetErrors("Validation Box 3 required|BOX3") = "Box 3, No. of shares exchanged, is required."
        End If
    End Sub

    ''' <summary>
    ''' For a corrected form, zero is accepted in Box 2. "0" and "1000" pass, while "500" fails. Box
    ''' 3 only needs to be non-empty, so "0" is accepted.
    ''' </summary>
    Private Sub CorrectedValidations(ByRef formVm As IrsForm1099CapVm)
        'It is required to have at least a value of 1000.00 in box 2 - Corrected
        If String.IsNullOrWhiteSpace(formVm.AmtAggregate) Then
            RetErrors("Validation Box 2 required|BOX2") = "A value of at least $1,000.00 or zero is required in Box 2."
        ElseIf IsValidIrsAmount(formVm.AmtAggregate, "") AndAlso (Val(formVm.AmtAggregate) > 0 And Val(formVm.AmtAggregate) < 1000) Then
            RetErrors("Validation Box 2 required|BOX2") = "A value of at least $1,000.00 or zero is required in Box 2."
        End If

        If String.IsNullOrEmpty(formVm.NumberOfShares) Then
            RetErrors("Validation Box 3 required|BOX3") = "Box 3, No. of shares exchanged, is required."
        End If
    End Sub
    ''' <summary>
    ''' Import validation runs the recipient and form checks but does not validate the payer.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099CapVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
