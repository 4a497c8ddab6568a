' Validates a 3922 view model. Amounts and the share count are normalized and written back onto
' it, then the Box 1, Box 2 and Box 7 dates, the Box 3 to 5 amounts and the Box 6 share count are
' checked. The rules for each group depend on IsCorrected: corrected forms treat dates and shares
' as optional, while uncorrected forms require them. Valid runs the payer, recipient and form
' checks, and ValidImport omits the payer. Errors accumulate in the inherited RetErrors
' dictionary, keyed "label|field id", which every entry point returns.
#Region " Imports "

#End Region

Namespace Validation

    Public Class Validator3922
        Inherits ValidatorBase


#Region " Public Methods "

        Public Function Valid(ByRef formVm As IrsForm3922Vm) As Dictionary(Of String, String)

            ' CurrRecipientVm must be set, since its ParentFilerVm is read to reach the payer.
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

        ''' <summary>
        ''' This returns RetErrors, but the callers ignore the value and return the field
        ''' themselves.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm3922Vm)

            '------------- Amounts
            formVm.AmtFmvGrant = CheckAmtField(formVm.AmtFmvGrant, "BOX3", formVm.IsCorrected, "")
            formVm.AmtFmvExercise = CheckAmtField(formVm.AmtFmvExercise, "BOX4", formVm.IsCorrected, "")
            formVm.AmtExercisePrice = CheckAmtField(formVm.AmtExercisePrice, "BOX5", formVm.IsCorrected, "")

            '----------- Non Amount Fields
            formVm.NumberOfShares = CheckIntField(formVm.NumberOfShares, "BOX6")
            ' Box 8 is normalized along with the other amounts, but no later rule requires it.
            formVm.AmtDeterminedOption = CheckAmtField(formVm.AmtDeterminedOption, "BOX8", formVm.IsCorrected, "")

            ' Check date information validade December 31 2019 and greater
            Dim earliestDate As DateTime = DateTime.Parse(FirstDayOf1900)
            Dim valueForLastDay As DateTime = DateTime.Parse(LastDayOfTheYear)
            Dim fromDateObject As DateTime

            ' On a corrected form all three dates are optional, and a non-empty date is checked
            ' for format first and then for range.
            If formVm.IsCorrected = True Then

                '----------------------------------------------BOX1

                '------------------------------------------------------- date from

                If (String.IsNullOrEmpty(formVm.Dategranted) = False) AndAlso Not DateTime.TryParse(formVm.Dategranted, fromDateObject) AndAlso String.IsNullOrEmpty(formVm.Dategranted) = False Then

                    RetErrors.Add("Validation Box 1 format|BOX1", "Date Option Granted is invalid.")

                End If

                '-------------------------------------------------------
                If (DateTime.TryParse(formVm.Dategranted, fromDateObject)) Then

                    ' The string date is converted implicitly for Compare. The upper bound is
                    ' tested first, so each date gets at most one range error.
                    If (DateTime.Compare(formVm.Dategranted, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then

                        RetErrors.Add("Validation Box 1Max|BOX1", "Date Option Granted has to be on or before 12/31/2019.")

                    ElseIf DateTime.Compare(fromDateObject, earliestDate) < 0 Then

                        ' This lower-bound error shares its key with the format error above. The
                        ' format error needs TryParse to fail and this one needs it to succeed, so
                        ' Add never sees the key twice here.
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


                '------------------------------------------------------- check date information validade December 31 2019 and greater

                If (String.IsNullOrEmpty(formVm.DateTransferred) = False) AndAlso Not DateTime.TryParse(formVm.DateTransferred, fromDateObject) AndAlso String.IsNullOrEmpty(formVm.DateTransferred) = False Then

                    RetErrors.Add("Validation Box 7 format|BOX7", "Date legal title was transferred is invalid.")

                End If

                '-------------------------------------------------------
                If (DateTime.TryParse(formVm.DateTransferred, fromDateObject)) Then

                    If (DateTime.Compare(formVm.DateTransferred, Convert.ToDateTime(LastDayOfTheYear)) > 0) Then

                        RetErrors.Add("Validation Box 7Max|BOX7", "Date legal title was transferred has to be on or before 12/31/2019.")

                    ElseIf (DateTime.Compare(fromDateObject, earliestDate) < 0) Then

                        RetErrors.Add("Validation Box 7 format|BOX7", "Date legal title was transferred must be after 01/01/1900.")

                    End If

                End If

                '----------------------------------------------BOX3,4 and 5 validation

                If String.IsNullOrEmpty(formVm.AmtFmvGrant) AndAlso String.IsNullOrEmpty(formVm.AmtFmvExercise) AndAlso String.IsNullOrEmpty(formVm.AmtExercisePrice) Then
                    RetErrors.Add("Validation Box 3|BOX3", "At least one amount in Boxes: 3, 4 or 5 is required. You can enter $0 as an amount.")
                End If

                ' Visual Basic string comparison treats Nothing as equal to String.Empty, so a
                ' Nothing share count skips the numeric test just as an empty one does.
                If formVm.NumberOfShares <> String.Empty Then
                    Dim code As Integer
                    If Not Int32.TryParse(formVm.NumberOfShares, code) Then
                        RetErrors.Add("Validation Box 6|BOX6", "Box 6 data type must be numeric.")
                    End If
                End If
            End If

            ' On an uncorrected form all three dates are required, and an empty value gets the
            ' "required" message.
            If Not (formVm.IsCorrected) Then

                '----------------------------------------------------------------BOX1

                If (String.IsNullOrEmpty(formVm.Dategranted) = False) Then

                    If Not DateTime.TryParse(formVm.Dategranted, fromDateObject) Then
                        RetErrors.Add("Valid not full date information|BOX1", "Date Option Granted is invalid.")
                    Else
                        ' Here the lower bound is tested before the upper, the reverse of the
                        ' corrected branch, but the bounds are identical.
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


                '--------------------------------------------BO7
                If (String.IsNullOrEmpty(formVm.DateTransferred) = False) Then

                    If Not DateTime.TryParse(formVm.DateTransferred, fromDateObject) Then
                        RetErrors.Add("Valid not full date information|BOX7", "Date legal title was transferred is invalid.")
                    Else
                        If (DateTime.Compare(fromDateObject, earliestDate) < 0) Then
                            RetErrors.Add("Valid not full date information|BOX7", "Date legal title was transferred must be after 01/01/1900.")

                        ElseIf (DateTime.Compare(fromDateObject, valueForLastDay) > 0) Then

                            RetErrors.Add("Valid not full date information|BOX7", "Date legal title was transferred is required and must not be after 12/31/2019.")


                        End If

                    End If


                Else

                    RetErrors.Add("Valid not full date information|BOX7", "Date legal title was transferred is required and must not be after 12/31/2019.")

                End If


                '----------------------------------------------

                If String.IsNullOrEmpty(formVm.AmtFmvGrant) AndAlso String.IsNullOrEmpty(formVm.AmtFmvExercise) AndAlso String.IsNullOrEmpty(formVm.AmtExercisePrice) Then
                    RetErrors.Add("Validation Box 3|BOX3", "At least one amount in Boxes: 3, 4 or 5 is required.")
                End If

                ' Shares are required and must pass Int32.TryParse with default styles. For
                ' example, "2.5" and "1,000" are rejected.
                If Not (String.IsNullOrEmpty(formVm.NumberOfShares)) Then
                    Dim code As Integer
                    If Not Int32.TryParse(formVm.NumberOfShares, code) Then
                        RetErrors.Add("Validation Box 6|BOX6", "Box 6 data type must be numeric.")
                    End If
                Else
                    RetErrors.Add("Validation Box 6|BOX6", "Number of shares transferred is required.")
                End If

            End If

            Return RetErrors

        End Function

#End Region

#Region "Import Data Validation"

        ''' <summary>
        ''' This is the import path: only the recipient and form checks run, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm3922Vm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm, Nothing)

            ValidForm(formVm)

            Return RetErrors

        End Function

#End Region

    End Class

End Namespace
