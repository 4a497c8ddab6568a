' Checks a Form 1099-OID view model and adds messages to the inherited RetErrors dictionary under
' keys that pair a label with a box code. Valid runs the payer, recipient and form checks, and
' ValidImport omits the payer step. ValidForm writes each box back through the base Check helpers
' and then runs SharedValidations. SharedValidations branches to CorrectedValidations or
' OriginalValidations on IsCorrected, and StateValidations runs last. StateValidations is the only
' step that queries the database, looking up both state codes over the configured SQLite
' connection.
Imports System.Configuration
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Public Class Validator1099Oid
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsForm1099OidVm) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    ''' <summary>
    ''' Validates IRS From 1099 OID values
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099OidVm)
        ' Boxes 1 to 6, 8 to 11 and both Box 14 lines are replaced by the helper's result before
        ' any cross-box rule reads them. The Box 12 state codes go through no helper and are read
        ' as entered.
        formVm.AmtOriginalIssue = CheckAmtField(formVm.AmtOriginalIssue, "BOX1", formVm.IsCorrected, "")
        formVm.AmtPeriodicInterest = CheckAmtField(formVm.AmtPeriodicInterest, "BOX2", formVm.IsCorrected, "")
        formVm.AmtPenalty = CheckAmtField(formVm.AmtPenalty, "BOX3", formVm.IsCorrected, "")
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected, "")
        formVm.AmtMaketDiscount = CheckAmtField(formVm.AmtMaketDiscount, "BOX5", formVm.IsCorrected, "")
        formVm.AmtAcquisition = CheckAmtField(formVm.AmtAcquisition, "BOX6", formVm.IsCorrected, "")
        formVm.AmtUsTreasury = CheckAmtField(formVm.AmtUsTreasury, "BOX8", formVm.IsCorrected, "")
        formVm.AmtExpenses = CheckAmtField(formVm.AmtExpenses, "BOX9", formVm.IsCorrected, "")
        formVm.AmtBondPremium = CheckAmtField(formVm.AmtBondPremium, "BOX10", formVm.IsCorrected, "")
        formVm.AmtExemptOid = CheckAmtField(formVm.AmtExemptOid, "BOX11", formVm.IsCorrected, "")
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "BOX14_1", formVm.IsCorrected, "")
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "BOX14_2", formVm.IsCorrected, "")
        formVm.Description1 = CheckStringField(formVm.Description1, "BOX7_1")
        formVm.Description2 = CheckStringField(formVm.Description2, "BOX7_2")
        formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "BOX13_1")
        formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "BOX13_2")
        SharedValidations(formVm)
        StateValidations(formVm)
    End Sub
    Private Sub SharedValidations(ByRef formVm As IrsForm1099OidVm)
        ' With FATCA checked, an empty account number is an error. Whitespace alone counts as
        ' present because only null or empty is tested.
        If formVm.IsFatca And String.IsNullOrEmpty(formVm.AccountNumber) Then
            RetErrors.Add("Valid accountNumber|ACCOUNT_NO", "Account Number is required if FATCA Filing Requirement box is checked.")
        End If
        ' Exactly one of the two rule sets runs, and the Box 7 description rule below applies to
        ' both.
        If formVm.IsCorrected Then
            CorrectedValidations(formVm)
        Else
            OriginalValidations(formVm)
        End If
        ' Either description line meets the requirement, and whitespace-only lines count as blank.
        If String.IsNullOrWhiteSpace(formVm.Description1) AndAlso String.IsNullOrWhiteSpace(formVm.Description2) Then
            RetErrors.Add("Valid not full desc information|BOX7_1", "Description in Box 7 is required.")
        End If
    End Sub
    ''' <summary>
    ''' Original-return rules test presence, not value. Example: Box 3 holds a valid 25.00 while Box
    ''' 2 is empty, so the Box 3 message is set even though Box 1 is filled.
    ''' </summary>
    Private Sub OriginalValidations(ByRef formVm As IrsForm1099OidVm)
        If String.IsNullOrEmpty(formVm.AmtOriginalIssue) AndAlso String.IsNullOrEmpty(formVm.AmtUsTreasury) AndAlso String.IsNullOrEmpty(formVm.AmtExemptOid) Then
            RetErrors.Add("Validation Box 1|BOX1", "At least one amount is required in Box 1, 8, or 11.")
        End If
        ' The non-short-circuit And evaluates both sides, but neither side has side effects. The
        ' indexer overwrites any earlier message under this key.
        If (String.IsNullOrEmpty(formVm.AmtOriginalIssue) OrElse String.IsNullOrEmpty(formVm.AmtPeriodicInterest)) And (Not String.IsNullOrEmpty(formVm.AmtPenalty) AndAlso IsValidIrsAmount(formVm.AmtPenalty, "")) Then
            RetErrors("Validation Box 3|BOX3") = "Box 1 and Box 2 are required when Box 3 is filled out."
        End If
    End Sub
    ''' <summary>
    ''' Corrected-return rules. The first test fails when all three of Boxes 1, 8 and 11 are empty,
    ''' or when none of them is a valid IRS amount, so one valid zero in any of them passes.
    ''' </summary>
    Private Sub CorrectedValidations(ByRef formVm As IrsForm1099OidVm)
        If (String.IsNullOrEmpty(formVm.AmtOriginalIssue) AndAlso String.IsNullOrEmpty(formVm.AmtUsTreasury) AndAlso String.IsNullOrEmpty(formVm.AmtExemptOid)) OrElse
            (Not (IsValidIrsAmount(formVm.AmtOriginalIssue, "")) AndAlso Not (IsValidIrsAmount(formVm.AmtUsTreasury, "")) AndAlso Not (IsValidIrsAmount(formVm.AmtExemptOid, ""))) Then
            RetErrors.Add("Validation Corrected Box 1|BOX1", "An amount is required in Box 1, 8, or 11. Zero is accepted.")
        End If
        ' Box 3 matters only when it is a valid amount above zero, as read by Val from the
        ' string's leading number. Example: Box 3 is 40.00, Box 1 is 100.00 and Box 2 is 0.00, so
        ' the zero in Box 2 sets the message. With Box 3 at 0.00 nothing further is checked.
        If Not String.IsNullOrEmpty(formVm.AmtPenalty) Then
            If IsValidIrsAmount(formVm.AmtPenalty, "") Then
                If Val(formVm.AmtPenalty) > 0 Then
                    If (String.IsNullOrEmpty(formVm.AmtOriginalIssue) OrElse
                        String.IsNullOrEmpty(formVm.AmtPeriodicInterest) OrElse
                        (IsValidIrsAmount(formVm.AmtOriginalIssue, "") AndAlso Val(formVm.AmtOriginalIssue) = 0) OrElse
                        (IsValidIrsAmount(formVm.AmtPeriodicInterest, "") AndAlso Val(formVm.AmtPeriodicInterest) = 0)) Then
                        RetErrors("Validation Corrected Box 3|BOX3") = "Box 1 and Box 2 are required when Box 3 is filled out."
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Looks up both state codes, then checks each line for agreement between the Box 12 state, the
    ''' Box 13 payer number and the Box 14 withholding. Both lookups run even when a state is empty,
    ''' and an empty result is an error only for a non-empty code.
    ''' </summary>
    Private Sub StateValidations(ByRef formVm As IrsForm1099OidVm)
        Dim parms(1) As SQLiteParameter
        ' The code is uppercased before binding, so lowercase input is looked up in uppercase.
        parms(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper)
        Dim connString As String = ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
        Dim ds1 As DataSet = DbUtils.ExecuteSqLiteDataset(connString, QueryBuilder.GetState, parms)
        ' ReDim gives the second query a fresh parameter array instead of reusing the first.
        ReDim parms(1)
        parms(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper)
        connString = ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
        Dim ds2 As DataSet = DbUtils.ExecuteSqLiteDataset(connString, QueryBuilder.GetState, parms)
        ' The row checks run unless both first tables are Nothing.
        If Not (ds1.Tables(0) Is Nothing And ds2.Tables(0) Is Nothing) Then
            If ds1.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State|BOX12_1", "State '" & formVm.State1 & "' is invalid.")
            End If
            If ds2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State|BOX12_2", "State '" & formVm.State2 & "' is invalid.")
            End If
        End If
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld1, "") Then
            If String.IsNullOrWhiteSpace(formVm.State1) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
                RetErrors.Add("Valid not full state line 1|BOX14_1", "Box 12_1 and Box 13_1 are required when Box 14_1 is filled out.")
            End If
        ElseIf Not String.IsNullOrWhiteSpace(formVm.State1) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            RetErrors("Valid not full state data 1|BOX13_1") = "Payer's State No. in Box 13_1 is missing."
        ElseIf String.IsNullOrWhiteSpace(formVm.State1) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo1) Then
            RetErrors("Valid not full state data 1|BOX12_1") = "State in Box 12_1 is missing."
        End If
        ' The same three-way rule applies to the second state line, with its own keys.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso IsValidIrsAmount(formVm.StateTaxWithheld2, "") Then
            If String.IsNullOrWhiteSpace(formVm.State2) OrElse String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
                RetErrors.Add("Valid not full state line 2|BOX14_2", "Box 12_2 and Box 13_2 are required when Box 14_2 is filled out.")
            End If
        ElseIf Not String.IsNullOrWhiteSpace(formVm.State2) AndAlso String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            RetErrors("Valid not full state data 2|BOX13_2") = "Payer's State No. in Box 13_2 is missing."
        ElseIf String.IsNullOrWhiteSpace(formVm.State2) AndAlso Not String.IsNullOrWhiteSpace(formVm.StateIdNo2) Then
            RetErrors("Valid not full state data 2|BOX12_2") = "State in Box 12_2 is missing."
        End If
    End Sub

    ''' <summary>
    ''' Runs the same recipient and form checks as Valid without ValidPayer.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099OidVm) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
