' Checks a Form 3921 view model and adds messages to the inherited RetErrors dictionary. Valid
' runs the payer, recipient and form checks. ValidImport skips the payer step and passes the form
' number to ValidRecipient. ValidForm writes Boxes 3 and 4 through CheckAmtField, Box 5 through
' CheckIntField and the four Box 6 lines through CheckStringField. SharedValidations then requires
' both dates, both prices and a share count, and caps the combined Box 6 length.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Public Class Validator3921
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm3921Vm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Validates Form 3921 fields
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm3921Vm)
        formVm.AmtExercisePrice = CheckAmtField(formVm.AmtExercisePrice, "BOX3", formVm.IsCorrected, "")
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4", formVm.IsCorrected, "")
        formVm.NumberOfShares = CheckIntField(formVm.NumberOfShares, "BOX5")
        formVm.PropertyDesc1 = CheckStringField(formVm.PropertyDesc1, "BOX6_1")
        formVm.PropertyDesc2 = CheckStringField(formVm.PropertyDesc2, "BOX6_2")
        formVm.PropertyDesc3 = CheckStringField(formVm.PropertyDesc3, "BOX6_3")
        formVm.PropertyDesc4 = CheckStringField(formVm.PropertyDesc4, "BOX6_4")
        SharedValidations(formVm)
    End Sub

    Private Sub SharedValidations(ByRef formVm As IrsForm3921Vm)
        Dim dateGrantedValue As DateTime
        Dim datExercisedValue As DateTime
        ' Both dates must fall inside these bounds, inclusive at each end, with FirstDayOf1800 as
        ' the lower limit.
        Dim dateBegin As DateTime = DateTime.Parse(FirstDayOf1800)
        Dim dateEnd As DateTime = DateTime.Parse(LastDayOfTaxYear)

        ' Box 1 is required and has three outcomes that exclude each other. An empty value gets
        ' the required message, an unparseable one gets the invalid message, and a parsed date
        ' outside the bounds gets the range message.
        If Not String.IsNullOrEmpty(formVm.Dategranted) Then
            If Not DateTime.TryParse(formVm.Dategranted, dateGrantedValue) Then
                RetErrors.Add("Valid not full date information|BOX1", "Date option granted in Box 1 is invalid.")
            Else
                If DateTime.Compare(dateGrantedValue, dateBegin) < 0 OrElse DateTime.Compare(dateGrantedValue, dateEnd) > 0 Then
                    RetErrors.Add("Valid not full date granted|BOX1", $"Date in Box 1 must be between 1/1/1800 and {LastDayOfTaxYear}.")
                End If
            End If
        Else
            RetErrors.Add("Valid not full date granted|BOX1", $"A date in Box 1 between 1/1/1800 and {LastDayOfTaxYear} is required.")
        End If

        ' Box 2 follows the same three outcomes as Box 1 under its own keys.
        If Not String.IsNullOrEmpty(formVm.DateExercised) Then
            If Not DateTime.TryParse(formVm.DateExercised, datExercisedValue) Then
                RetErrors.Add("Valid not full date exercised|BOX2", "Date option exercised in Box 2 is invalid.")
            Else
                If DateTime.Compare(datExercisedValue, dateBegin) < 0 OrElse DateTime.Compare(datExercisedValue, dateEnd) > 0 Then
                    RetErrors.Add("Valid not full date exercised|BOX2", $"Date in Box 2 must be between 1/1/1800 and {LastDayOfTaxYear}.")
                End If
            End If
        Else
            RetErrors.Add("Valid not full date exercised|BOX2", $"A date in Box 2 between 1/1/1800 and {LastDayOfTaxYear} is required.")
        End If
        'Box 3
        If String.IsNullOrEmpty(formVm.AmtExercisePrice) Then
            RetErrors.Add("Validation Box 3|BOX3", "Amount in Box 3, Exercise price per share, is required.")
        End If
        'Box 4
        If String.IsNullOrEmpty(formVm.AmtFairMarket) Then
            RetErrors.Add("Validation Box 4|BOX4", "Amount in Box 4, Fair market value per share on exercise date, is required.")
        End If
        'Box 5
        If Not String.IsNullOrEmpty(formVm.NumberOfShares) Then
            Dim shares As Integer
            If formVm.NumberOfShares.Length > 8 Then
                RetErrors("Invalid 8 string value|BOX5") = "You cannot enter more than 8 characters in Box 5, No. of shares transferred."
            ElseIf formVm.NumberOfShares.Length < 9 AndAlso Not Int32.TryParse(formVm.NumberOfShares, shares) Then
                RetErrors.Add("Validation Box 5 invalid|BOX5", "Box 5, No. of shares transferred, is invalid.")
            End If
            ' This key is the same one the format error uses. That error is set only when parsing
            ' fails, so the two never meet, and a corrected return accepts zero.
            If Int32.TryParse(formVm.NumberOfShares, shares) AndAlso shares = 0 AndAlso Not formVm.IsCorrected Then
                RetErrors("Validation Box 5 invalid|BOX5") = "Box 5, No. of shares transferred, is required."
            End If
        Else
            RetErrors.Add("Validation Box 5 blank|BOX5", "Box 5, No. of shares transferred, is required.")
        End If
        'Box 6
        If (Len(formVm.PropertyDesc1) + Len(formVm.PropertyDesc2) + Len(formVm.PropertyDesc3) + Len(formVm.PropertyDesc4)) > 117 Then
            RetErrors("Validation BOX6_1|BOX6_1") = "The maximum characters allowed in Box 6 is 117 characters."
        End If
    End Sub

    ''' <summary>
    ''' Unlike Valid, ValidRecipient receives the form number "3921" here rather than Nothing.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm3921Vm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, "3921")
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
