' Validates a 3921 view model. Amounts, the share count and four property description lines are
' normalized and written back, then the dates, amounts and share count are checked under rules
' chosen by IsCorrected. Valid runs the payer, recipient and form checks, and ValidImport runs
' only the recipient and form checks. All messages go into the inherited RetErrors dictionary
' under "label|field id" keys, and every entry point returns that dictionary. The Box 6
' total-length limit applies in both states.
#Region " Imports "

#End Region

Namespace Validation

    Public Class Validator3921
        Inherits ValidatorBase

#Region " Public Methods "

        Public Function Valid(ByRef formVm As IrsForm3921Vm) As Dictionary(Of String, String)

            ' CurrRecipientVm must be set, since its ParentFilerVm is read to reach the payer.
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

        ''' <summary>
        ''' This returns RetErrors, but Valid and ValidImport ignore the value and return the field
        ''' directly.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm3921Vm)

            '------------- Amounts
            formVm.AmtExercisePrice = CheckAmtField(formVm.AmtExercisePrice, "BOX3", formVm.IsCorrected, "")
            formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4", formVm.IsCorrected, "")

            '----------- Non Amount Fields
            formVm.NumberOfShares = CheckIntField(formVm.NumberOfShares, "BOX5")
            formVm.PropertyDesc1 = CheckStringField(formVm.PropertyDesc1, "BOX6_1")
            formVm.PropertyDesc2 = CheckStringField(formVm.PropertyDesc2, "BOX6_2")
            formVm.PropertyDesc3 = CheckStringField(formVm.PropertyDesc3, "BOX6_3")
            formVm.PropertyDesc4 = CheckStringField(formVm.PropertyDesc4, "BOX6_4")


            ' check date information vali december 31 2019 and greater
            Dim earliestDate As DateTime = DateTime.Parse(FirstDayOf1900)
            Dim valueForLastDay As DateTime = DateTime.Parse(LastDayOfTheYear)
            Dim fromDateObject As DateTime

            ' On a corrected form a blank date is accepted, and a non-empty date is checked for
            ' format and then for range.
            If formVm.IsCorrected = True Then

                '----------------------------------------------BOX1

                '------------------------------------------------------- date from

                If (String.IsNullOrEmpty(formVm.Dategranted) = False) AndAlso Not DateTime.TryParse(formVm.Dategranted, fromDateObject) AndAlso String.IsNullOrEmpty(formVm.Dategranted) = False Then

                    RetErrors.Add("Validation Box 1 format|BOX1", "Date Option Granted is invalid.")

                End If

                '-------------------------------------------------------
                If (DateTime.TryParse(formVm.Dategranted, fromDateObject)) Then

                    ' The string date is implicitly converted for Compare. The upper bound is
                    ' tested before the lower, so each date gets at most one range error.
                    If (DateTime.Compare(formVm.Dategranted, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then

                        RetErrors.Add("Validation Box 1Max|BOX1", "Date Option Granted has to be on or before 12/31/2019.")

                    ElseIf DateTime.Compare(fromDateObject, earliestDate) < 0 Then

                        RetErrors.Add("Validation Box 1 format|BOX1", "Date Option Granted must be after 01/01/1900.")

                    End If

                End If

                '-----------------------------------------------------------------BOX2

                '------------------------------------------------------- date from

                If (String.IsNullOrEmpty(formVm.DateExercised) = False) AndAlso Not DateTime.TryParse(formVm.DateExercised, fromDateObject) AndAlso String.IsNullOrEmpty(formVm.DateExercised) = False Then

                    RetErrors.Add("Validation Box 2 format|BOX2", "Date Option exercised is invalid.")

                End If

                '-------------------------------------------------------to
                If (DateTime.TryParse(formVm.DateExercised, fromDateObject)) Then

                    If (DateTime.Compare(formVm.DateExercised, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then

                        RetErrors.Add("Validation Box 2Max|BOX2", "Date Option exercised has to be on or before 12/31/2019.")

                    ElseIf (DateTime.Compare(fromDateObject, earliestDate) < 0) Then

                        RetErrors.Add("Validation Box 2 format|BOX2", "Date Option exercised must be after 01/01/1900.")

                    End If

                End If

                '---------------------------------------------------------------BOX3

                If String.IsNullOrEmpty(formVm.AmtExercisePrice) OrElse String.IsNullOrEmpty(formVm.AmtFairMarket) Then
                    RetErrors.Add("Validation Box 3|BOX3", "Amounts in Box 3 and 4 are required. You can enter $0 as an amount.")
                End If
            End If

            ' On an uncorrected form both dates are required. An empty value gives the "required"
            ' message, an unparsable value the "invalid" message, and an out-of-range value one of
            ' the two bound messages.
            If Not (formVm.IsCorrected) Then

                '----------------------------------------------------------------BOX1

                If (String.IsNullOrEmpty(formVm.Dategranted) = False) Then

                    If Not DateTime.TryParse(formVm.Dategranted, fromDateObject) Then
                        RetErrors.Add("Valid not full date information|BOX1", "Date Option Granted is invalid.")
                    Else
                        ' Here the lower bound is tested before the upper, the reverse of the
                        ' corrected branch, but the bounds are the same.
                        If (DateTime.Compare(fromDateObject, earliestDate) < 0) Then
                            RetErrors.Add("Valid not full date information|BOX1", "Date Option Granted must be after 01/01/1900.")

                        ElseIf (DateTime.Compare(fromDateObject, valueForLastDay) > 0) Then

                            RetErrors.Add("Valid not full date information|BOX1", "Date Option Granted is required and must not be after 12/31/2019.")


                        End If

                    End If


                Else

                    RetErrors.Add("Valid not full date information|BOX1", "Date Option Granted is required and must not be after 12/31/2019.")

                End If


                '--------------------------------------------BOX2
                If (String.IsNullOrEmpty(formVm.DateExercised) = False) Then

                    If Not DateTime.TryParse(formVm.DateExercised, fromDateObject) Then
                        RetErrors.Add("Valid not full date information|BOX2", "Date Option exercised is invalid.")
                    Else
                        If (DateTime.Compare(fromDateObject, earliestDate) < 0) Then
                            RetErrors.Add("Valid not full date information|BOX2", "Date Option exercised must be after 01/01/1900.")

                        ElseIf (DateTime.Compare(fromDateObject, valueForLastDay) > 0) Then

                            RetErrors.Add("Valid not full date information|BOX2", "Date Option exercised is required and must not be after 12/31/2019.")


                        End If

                    End If


                Else

                    RetErrors.Add("Valid not full date information|BOX2", "Date Option exercised is required and must not be after 12/31/2019.")

                End If


                ' This is the same rule as on the corrected path, but the message omits the hint
                ' about entering zero.
                If String.IsNullOrEmpty(formVm.AmtExercisePrice) Or String.IsNullOrEmpty(formVm.AmtFairMarket) Then
                    RetErrors.Add("Validation Box 3|BOX3", "Amounts in Box 3 and 4 are required.")
                End If

                ' Shares are required and must pass Int32.TryParse with default styles, applied to
                ' the value returned by CheckIntField. For example, "1,000", "12.5" and anything
                ' above Int32.MaxValue are rejected.
                If (String.IsNullOrEmpty(formVm.NumberOfShares) = False) Then
                    Dim code As Integer
                    If Not Int32.TryParse(formVm.NumberOfShares, code) Then
                        RetErrors.Add("Validation Box 5|BOX5", "Number of shares transferred must be numeric.")
                    End If
                Else
                    RetErrors.Add("Validation Box 5|BOX5", "Number of shares transferred is required.")

                End If

            End If

            ' This applies in both states. Len counts Nothing as 0, so four lines of 30 characters
            ' total 120 and exceed 117.
            If ((Len(formVm.PropertyDesc1) + Len(formVm.PropertyDesc2) + Len(formVm.PropertyDesc3) + Len(formVm.PropertyDesc4)) > 117) Then
                ' Indexer assignment replaces any entry under this key instead of throwing as Add
                ' would.
                RetErrors("Validation BOX6_1|BOX6_1") = "The maximum characters allowed in Box 6 is 117 characters."
            End If
            Return RetErrors

        End Function

#End Region

#Region "Import Data Validation"

        ''' <summary>
        ''' This is the import path: only the recipient and form checks run, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm3921Vm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

#End Region

    End Class

End Namespace
