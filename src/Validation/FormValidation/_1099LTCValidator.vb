' Validates a 1099-LTC view model and adds failures to the RetErrors dictionary inherited from
' ValidatorBase. Valid runs the payer, recipient and form checks in order, and ValidImport skips
' the payer. ValidForm writes the amount fields and the insured name and address fields back
' through the base helpers. It then checks the certification date, requires box 1 or 2, validates
' the insured TIN, and asks the view model whether each of its five box flags is acceptable.
Namespace Validation.FormValidation
Public Class _1099LTCValidator
    Inherits ValidatorBase
    Public Sub New()
        MyBase.New()
    End Sub

    Public Function Valid(ByRef formVm As TaxSoftware.ViewModel.IrsForm1099LtcVM) As Dictionary(Of String, String)
        ' CurrRecipientVm and its ParentFilerVm must be set, and all three stages add to the same
        ' RetErrors.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors

    End Function


    ''' <summary>
    ''' This returns the same RetErrors it fills, but Valid and ValidImport ignore the return value
    ''' and return RetErrors themselves.
    ''' </summary>
    Public Function ValidForm(ByRef formVm As IrsForm1099LtcVM)
        formVm.AmtGrossBenefits = CheckAmtField(formVm.AmtGrossBenefits, "BOX1", False)
        formVm.AmtDeathBenefits = CheckAmtField(formVm.AmtDeathBenefits, "BOX2", False)
        formVm.InsuredAddress1 = CheckStringField(formVm.InsuredAddress1, "INSURED_ADDRESS1")
        formVm.InsuredAddress2 = CheckStringField(formVm.InsuredAddress2, "INSURED_ADDRESS2")
        formVm.InsuredName1 = CheckStringField(formVm.InsuredName1, "INSURED_NAME1")
        formVm.InsuredName2 = CheckStringField(formVm.InsuredName2, "INSURED_NAME2")

        Dim zeroError As String = String.Empty
        If formVm.IsCorrected Then
            ' This suffix is appended to the box 1 or 2 message only for corrected forms.
            zeroError = " or all amounts should be zero"
        End If
        Dim dateTemp As DateTime

        ' A parsed date before minDate or after maxDate is rejected, and each case has its own
        ' message.
        Dim minDate As DateTime = DateTime.Parse("1900-1-1")
        Dim maxDate As DateTime = DateTime.Parse("2017-12-31")
        'Date_Certified
        If formVm.DateCertified.Trim.Length = 10 Or formVm.DateCertified.Trim.Length = 8 Or formVm.DateCertified.Trim.Length = 9 Or formVm.DateCertified.Trim.Length = 0 Then
            ' This is reached only when the trimmed date has 0, 8, 9 or 10 characters, and
            ' DateCertified must not be Nothing because Trim is called on it. A whitespace-only
            ' value passes this empty test and then fails TryParse, which gives the format error.
            If String.IsNullOrEmpty(formVm.DateCertified) = False Then
                ' TryParse reads the value using the current culture's date formats.
                If DateTime.TryParse(formVm.DateCertified, dateTemp) = False Then
                    RetErrors.Add("Validation DateCertified format|" + "DATE_CERTIFIED", "Invalid date format for 'Date Certified'.")
                ElseIf DateTime.Compare(dateTemp, minDate) < 0 Then
                    RetErrors.Add("Validation DateCertified format|" + "DATE_CERTIFIED", "Date Certified must be after 01/01/1900.")
                ElseIf DateTime.Compare(dateTemp, maxDate) > 0 Then
                    RetErrors.Add("Validation DateCertified format|" + "DATE_CERTIFIED", "Date Certified cannot be greater than current year.")
                End If
            Else
                RetErrors.Add("Validation DateCertified format|" + "DATE_CERTIFIED", "Date Certified is required.")
            End If
        Else
            ' Any other trimmed length, such as 11 characters, fails here without any parsing.
            RetErrors.Add("Validation DateCertified format|" + "DATE_CERTIFIED", "Invalid date format for 'Date Certified'.")
        End If

        'Box 1, BOX2
        If String.IsNullOrEmpty(formVm.AmtGrossBenefits) And String.IsNullOrEmpty(formVm.AmtDeathBenefits) Then
            ' IsNullOrEmpty is used, so whitespace left in either box counts as a value.
            RetErrors.Add("Validation Box 1|" + "BOX1", "Please provide an amount in box 1 or 2" + zeroError + ".")
        End If


        'Insured_TIN
        If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
            RetErrors.Add("Validation InsuredTaxId|" + "INSURED_TIN", "INSURED_TIN is required.")
        ElseIf Not ValidationTaxId.isValidTaxId(formVm.InsuredTaxId, True) Then
            RetErrors.Add("Validation InsuredTaxId|" + "INSURED_TIN", "INSURED'S taxpayer ID. no. is invalid.")
        End If

        'IsChronically := BOX5_CHRONICALLY
        If Not formVm.checkIsChronically Then
            ' Each of the five box flags is judged by the view model's own check property, and a
            ' False result adds one error keyed to that box.
            RetErrors.Add("Validation IsChronically|" + "BOX5_CHRONICALLY", "BOX5_CHRONICALLY is invalid.")
        End If

        'IsPerDiem := BOX3_PERDIEM
        If Not formVm.checkIsPerDiem Then
            RetErrors.Add("Validation IsPerDiem|" + "BOX3_PERDIEM", "BOX3_PERDIEM is invalid.")
        End If

        'IsQualifiedContract := BOX4
        If Not formVm.checkIsQualifiedContract Then
            RetErrors.Add("Validation IsQualifiedContract|" + "BOX4", "BOX4 is invalid.")
        End If

        'IsReimbursed := BOX3_REIMBURS
        If Not formVm.checkIsReimbursed Then
            RetErrors.Add("Validation IsReimbursed|" + "BOX3_REIMBURS", "BOX3_REIMBURS is invalid.")
        End If

        'IsTerminally := BOX5_TERMINALLY
        If Not formVm.checkIsTerminally Then
            RetErrors.Add("Validation IsTerminally|" + "BOX5_TERMINALLY", "BOX5_TERMINALLY is invalid.")
        End If

        Return RetErrors
    End Function

    Public Function ValidImport(ByRef formVm As IrsForm1099LtcVM) As Dictionary(Of String, String)
        ' The import path runs the recipient and form checks only, with no payer validation.
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
End Namespace
