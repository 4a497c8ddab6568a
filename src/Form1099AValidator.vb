' Validates a 1099-A view model. Valid runs the payer, recipient and form checks in that order,
' and ValidImport skips the payer check; both return the base class's RetErrors dictionary.
' ValidForm stores the values returned by the base Check helpers for boxes 2, 4 and 6. It then
' checks the box 1 date and requires an amount in box 2 or box 4.
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class Form1099AValidator
    Inherits ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099AVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Function ValidForm(ByRef formVm As IrsForm1099AVM) As Dictionary(Of String, String)
        formVm.AmtBalance = CheckAmtField(formVm.AmtBalance, "BOX2", False)
        formVm.AmtFairMarket = CheckAmtField(formVm.AmtFairMarket, "BOX4", False)
        formVm.Desc1 = CheckStringField(formVm.Desc1, "BOX6_1")
        formVm.Desc2 = CheckStringField(formVm.Desc2, "BOX6_2")
        formVm.Desc3 = CheckStringField(formVm.Desc3, "BOX6_3")

        Dim EditMsg As String = String.Empty
        If formVm.IsCorrected Then
            EditMsg = " or all amount boxes should be zero"
        End If

        Dim testDate As DateTime
        Dim Min As DateTime = DateTime.Parse("1900-1-1")

        If Not String.IsNullOrEmpty(formVm.AcquisitionDate) Then
            ' Only trimmed lengths of 8 or more, such as 1/1/2017 or 12/31/2017, are parsed; shorter
            ' lengths pass with no error.
            If formVm.AcquisitionDate.Trim().Length >= 8 Or formVm.AcquisitionDate.Trim.Length = 0 Then
                ' The parse failure and the 1900 lower bound share one key, so at most one box 1
                ' error is added, and no upper bound is checked for this date. Whitespace-only
                ' input passes the length test but fails the parse.
                If DateTime.TryParse(formVm.AcquisitionDate, testDate) = False Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Invalid date format for Box 1.")
                ElseIf DateTime.Compare(testDate, Min) < 0 Then
                    RetErrors.Add("Validation Box 1 format|BOX1", "Box 1 must be after 01/01/1900.")
                End If
            End If
        End If

        ' Both boxes empty adds one error; an amount in either box satisfies the rule.
        If String.IsNullOrEmpty(formVm.AmtBalance) Then
            If String.IsNullOrEmpty(formVm.AmtFairMarket) Then
                RetErrors.Add("Validation Box 2and4|BOX2", "Please enter an amount in Box 2 and/or Box 4" & EditMsg & ".")
            End If
        End If

        Return RetErrors
    End Function
    Public Function ValidImport(ByRef formVm As IrsForm1099AVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
