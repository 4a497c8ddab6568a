' Validates a 1098 view model and records each failure in the base class's RetErrors dictionary,
' keyed by a rule label joined by '|' to a field id. Valid runs the payer, recipient and form
' checks in that order and returns the dictionary, while ValidImport skips the payer check.
' ValidForm is a Sub, so its errors are read only through RetErrors. It first passes the amount,
' text and other boxes through the base Check helpers and stores the returned values, so every
' later rule sees those values rather than the raw input.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class Form1098Validator
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1098VM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsForm1098VM)
        formVm.Mortage = CheckAmtField(formVm.Mortage, "f1", False)
        ' Box 2 is the only box here that passes True as the third argument, and it is also the
        ' only amount box with a required rule below.
        formVm.OutStandingMor = CheckAmtField(formVm.OutStandingMor, "f2", True)
        formVm.RefundOverpaid = CheckAmtField(formVm.RefundOverpaid, "f4", False)
        formVm.MortgageIns = CheckAmtField(formVm.MortgageIns, "f5", False)
        formVm.PointPaid = CheckAmtField(formVm.PointPaid, "f6", False)
        formVm.PropetyDescription1 = CheckStringField(formVm.PropetyDescription1, "f9_1")
        formVm.PropetyDescription2 = CheckStringField(formVm.PropetyDescription2, "f9_2")
        formVm.PropetyDescription3 = CheckStringField(formVm.PropetyDescription3, "f9_3")
        formVm.PropetyDescription4 = CheckStringField(formVm.PropetyDescription4, "f9_4")

        formVm.PropertyAddress1 = CheckStringField(formVm.PropertyAddress1, "f8_address_1")
        formVm.PropertyAddress2 = CheckStringField(formVm.PropertyAddress2, "f8_address_2")
        formVm.PropertyAddress3 = CheckStringField(formVm.PropertyAddress3, "f8_address_3")

        formVm.Other1 = CheckOtherField(formVm.Other1, "f11a")
        formVm.Other2 = CheckOtherField(formVm.Other2, "f11b")
        ' The parts are concatenated only to test whether any of them has text; a part that is
        ' Nothing joins as an empty string.
        Dim Prop_Address As String = formVm.PropertyAddress1 & formVm.PropertyAddress2 & formVm.PropertyAddress3
        Dim Prop_Description As String = formVm.PropetyDescription1 & formVm.PropetyDescription2 & formVm.PropetyDescription3 & formVm.PropetyDescription4


        Dim checkNum As Integer
        ' A blank box 10 passes, and any non-integer text such as '2.5' adds a format error. The
        ' range rule is applied further down.
        If Not Integer.TryParse(formVm.MortgagedNum, checkNum) Then
            If Not String.IsNullOrEmpty(formVm.MortgagedNum) Then
                RetErrors.Add("Validation Box 10 format|f10", "Invalid numeric format for Box 10.")
            End If
        End If

        Dim testDate As DateTime
        Dim Min As DateTime = DateTime.Parse("1900-1-1")

        If Not String.IsNullOrEmpty(formVm.Origination) Then
            ' Only trimmed lengths of 8 to 10, for example 1/1/2017 or 12/31/2017, reach the
            ' parse; any other length fails at once. Whitespace-only text has a trimmed length of
            ' 0, so it fails the parse and gets the format error.
            If formVm.Origination.Trim.Length = 10 Or formVm.Origination.Trim.Length = 8 Or formVm.Origination.Trim.Length = 9 Or formVm.Origination.Trim.Length = 0 Then
                If DateTime.TryParse(formVm.Origination, testDate) = False Then
                    If Not String.IsNullOrEmpty(formVm.Origination) Then
                        RetErrors.Add("Validation Box 3 format|f3", "Invalid date format for Box 3.")
                    End If
                End If
            Else
                RetErrors.Add("Validation Box 3 format|f3", "Invalid date format for Box 3.")
            End If
        End If

        ' The required error for box 2 is added only when isValidIrsAmount accepts the value and
        ' the value is empty.
        If ValidationList.isValidIrsAmount(formVm.OutStandingMor) Then
            If String.IsNullOrEmpty(formVm.OutStandingMor) Then
                RetErrors.Add("Validation Box 2|f2", "Box 2 is required; A $0 amount is permitted.")
            End If
        End If
        If String.IsNullOrEmpty(formVm.Origination) Then
            RetErrors.Add("Validation Box 3|f3", "Box 3 is required.")
        Else
            ' Dates that cannot be parsed already got a format error above, so the range checks
            ' run only on dates that parse. A date after the upper bound is not also tested
            ' against the lower one.
            If DateTime.TryParse(formVm.Origination, testDate) = True Then
                ' The upper bound, the last day of the tax year, is inclusive.
                If DateTime.Compare(CDate(formVm.Origination), Convert.ToDateTime(LastDayOfTaxYear)) > 0 Then
                    RetErrors.Add("Validation Box 3Max|f3", "Date has to be on or before " & LastDayOfTaxYear & ".")
                ElseIf DateTime.Compare(testDate, Min) < 0 Then
                    RetErrors.Add("Validation Box 3 format|f3", "Box 3 must be after 01/01/1900.")
                End If
            End If
        End If
        ' HasSameAddress is compared as text: 'True' forbids boxes 8 and 9, and 'False' or empty
        ' requires at least one of them. Any other value skips both rules.
        If formVm.HasSameAddress = "True" Then
            If Not String.IsNullOrEmpty(Prop_Address) Or Not String.IsNullOrEmpty(Prop_Description) Then
                RetErrors.Add("Validation Box 7-1|f8_address_1", "Box 7 is checked, so boxes 8 and 9 must be blank.")
            End If
        ElseIf formVm.HasSameAddress = "False" Or String.IsNullOrEmpty(formVm.HasSameAddress) Then
            If String.IsNullOrEmpty(Prop_Address) Then
                If String.IsNullOrEmpty(Prop_Description) Then
                    RetErrors.Add("Validation Box 7-2|f8_address_1", "Either box 8 or 9 must be completed, or both, when Box 7 is not checked.")
                End If
            End If
        End If

        If Not String.IsNullOrEmpty(formVm.MortgagedNum) Then
            If Integer.TryParse(formVm.MortgagedNum, checkNum) = True Then
                ' 0 and values of 2 or more pass, while 1 and negatives fail; for example, '1'
                ' adds the error and '0' does not.
                If Integer.Parse(formVm.MortgagedNum) < 2 Then
                    If Integer.Parse(formVm.MortgagedNum) <> 0 Then
                        RetErrors.Add("Validation Box 10|f10", "Box 10 must be greater than 1 or blank.")
                    End If
                End If

            End If
        End If
    End Sub
    Public Function ValidImport(ByRef formVm As IrsForm1098VM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
