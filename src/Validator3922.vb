''' <summary>
''' Validates a Form 3922 view model and collects messages, keyed as "description|BOX", in the
''' inherited RetErrors dictionary that both entry points return. Valid checks the payer through the
''' current recipient's parent filer, then the recipient, then the form. ValidImport skips the payer
''' and passes "3922" to the recipient check. ValidForm first rewrites the amount and share fields
''' through the base-class checks, writing each result back onto the model, and only then runs
''' SharedValidations, so its emptiness tests see the rewritten values.
''' </summary>
Public Class Validator3922
    Inherits ValidatorBase


    Public Overloads Function Valid(ByRef formVm As IrsForm3922Vm) As Dictionary(Of String, String)
        With formVm
            ValidPayer(.CurrRecipientVm.ParentFilerVm)

            'payee
            ValidRecipient(.CurrRecipientVm)
        End With

        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Sub ValidForm(ByRef formVm As IrsForm3922Vm)
        formVm.AmtFmvGrant = Me.CheckAmtField(formVm.AmtFmvGrant, "BOX3", formVm.IsCorrected, "")
        formVm.AmtFmvExercise = Me.CheckAmtField(formVm.AmtFmvExercise, "BOX4", formVm.IsCorrected, "")
        formVm.AmtExercisePrice = Me.CheckAmtField(formVm.AmtExercisePrice, "BOX5", formVm.IsCorrected, "")
        formVm.NumberOfShares = Me.CheckIntField(formVm.NumberOfShares, "BOX6")
        formVm.AmtDeterminedOption = Me.CheckAmtField(formVm.AmtDeterminedOption, "BOX8", formVm.IsCorrected, "")

        SharedValidations(formVm)


    End Sub
    Private Sub SharedValidations(ByRef formVm As IrsForm3922Vm)
        ' One DateTime is reused by all three date checks; each TryParse overwrites it, so each
        ' range test sees only its own box's date.
        Dim dt As New DateTime
        ' Both bounds are parsed from base-class strings, and the comparisons below are inclusive,
        ' so a date equal to either bound passes.
        Dim minDt As DateTime = DateTime.Parse(Me.FirstDayOf1800)
        Dim maxDt As DateTime = DateTime.Parse(Me.LastDayOfTaxYear)

        ' Each date box records at most one message: empty gives "required", unparseable gives
        ' "invalid", and a parsed date outside the bounds gives the range message.
        If Not String.IsNullOrEmpty(formVm.Dategranted) Then
            If DateTime.TryParse(formVm.Dategranted, dt) = False Then

                Me.RetErrors.Add("Valid not full date information|BOX1", "Date option granted in Box 1 is invalid.")
            ElseIf dt < minDt OrElse dt > maxDt Then

                Me.RetErrors.Add("Valid not full date granted|BOX1", $"Date in Box 1 must be between 1/1/1800 and {Me.LastDayOfTaxYear}.")
            End If

        Else
            Me.RetErrors.Add("Valid not full date granted|BOX1", $"A date in Box 1 between 1/1/1800 and {Me.LastDayOfTaxYear} is required.")
        End If
        If Not String.IsNullOrEmpty(formVm.DateExercised) Then
            If DateTime.TryParse(formVm.DateExercised, dt) = False Then

                Me.RetErrors.Add("Valid not full date exercised|BOX2", "Date option exercised in Box 2 is invalid.")
            ElseIf dt < minDt OrElse dt > maxDt Then

                Me.RetErrors.Add("Valid not full date exercised|BOX2", $"Date in Box 2 must be between 1/1/1800 and {Me.LastDayOfTaxYear}.")
            End If

        Else
            Me.RetErrors.Add("Valid not full date exercised|BOX2", $"A date in Box 2 between 1/1/1800 and {Me.LastDayOfTaxYear} is required.")
        End If

        ' The combined Box 3 to 5 message is filed under the BOX3 key.
        If String.IsNullOrEmpty(formVm.AmtFmvGrant) AndAlso
            String.IsNullOrEmpty(formVm.AmtFmvExercise) AndAlso
            String.IsNullOrEmpty(formVm.AmtExercisePrice) Then
            Me.RetErrors.Add("Validation Box 3|BOX3", "At least one amount is required in Box 3, 4, or 5.")
        End If

        If Not String.IsNullOrEmpty(formVm.NumberOfShares) Then
            Dim temp As Integer

            ' Values longer than 8 characters are rejected without parsing; shorter ones must
            ' parse as an Integer.
            If formVm.NumberOfShares.Length > 8 Then
                Me.RetErrors("Invalid 8 string value|BOX6") = "You cannot enter more than 8 characters in Box 6, No. of shares transferred."
            ElseIf formVm.NumberOfShares.Length < 9 Then
                If Integer.TryParse(formVm.NumberOfShares, temp) = False Then

                    Me.RetErrors.Add("Validation Box 6 invalid|BOX6", "Box 6, No. of shares transferred, is invalid.")
                End If
            End If

            ' Zero is accepted only on a corrected form; for example "00000000" parses to 0 and,
            ' when IsCorrected is False, sets a "required" message through the indexer, which
            ' writes the entry whether or not the key exists.
            If Integer.TryParse(formVm.NumberOfShares, temp) = True AndAlso
            temp = 0 AndAlso formVm.IsCorrected = False Then

                Me.RetErrors("Validation Box 6 invalid|BOX6") = "Box 6, No. of shares transferred, is required."
            End If

        Else
            Me.RetErrors.Add("Validation Box 6 blank|BOX6", "Box 6, No. of shares transferred, is required.")

        End If

        ' Box 7 follows the same date rules; its keys end in BOX7, so they stay apart from the Box
        ' 2 keys that share the description text.
        If Not String.IsNullOrEmpty(formVm.DateTransferred) Then
            If DateTime.TryParse(formVm.DateTransferred, dt) = False Then

                Me.RetErrors.Add("Valid not full date exercised|BOX7", "Date legal title transferred in Box 7 is invalid.")
                Return
            ElseIf dt < minDt OrElse dt > maxDt Then

                Me.RetErrors.Add("Valid not full date exercised|BOX7", $"Date in Box 7 must be between 1/1/1800 and {Me.LastDayOfTaxYear}.")
                Return
            End If

        Else
            Me.RetErrors.Add("Valid not full date exercised|BOX7", $"A date in Box 7 between 1/1/1800 and {Me.LastDayOfTaxYear} is required.")
        End If


    End Sub

    Public Function ValidImport(ByRef formVm As IrsForm3922Vm) As Dictionary(Of String, String)
        With formVm
            'payee
            ValidRecipient(.CurrRecipientVm, "3922")
        End With

        'form
        ValidForm(formVm)

        Return RetErrors
    End Function

End Class
