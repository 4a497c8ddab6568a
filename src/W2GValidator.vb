' Validates a W-2G view model. Valid runs the payer, recipient and form checks in that order, and
' ValidImport skips the payer check; both return the base class's RetErrors dictionary. ValidForm
' stores the values returned by the base Check helpers, then compares withheld amounts with
' winnings and checks the wager type and the date won. Next it looks the state up through the
' GetState stored procedure, and finally it rejects certain recipient countries and states. The
' database step needs the TaxSoftwareConnection connection string in the application
' configuration.
Imports System.Configuration
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.ViewModel.Validation

Public Class W2GValidator
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsFormW2GVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
    Public Sub ValidForm(ByRef formVm As IrsFormW2GVM)

        formVm.AmtWagerWinnings = CheckAmtField(formVm.AmtWagerWinnings, "BOX7", False)
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", False)
        formVm.AmtReportWinnings = CheckAmtField(formVm.AmtReportWinnings, "BOX1", False)
        formVm.StateWinnings = CheckAmtField(formVm.StateWinnings, "BOX14", False)
        formVm.StateTaxWithheld = CheckAmtField(formVm.StateTaxWithheld, "BOX15", False)
        formVm.LocalWinnings = CheckAmtField(formVm.LocalWinnings, "BOX16", False)
        formVm.LocalTaxWithheld = CheckAmtField(formVm.LocalTaxWithheld, "BOX17", False)
        formVm.TransactionName = CheckStateField(formVm.TransactionName, "BOX5")
        formVm.RaceName = CheckStateField(formVm.RaceName, "BOX6")
        formVm.CashierNumber = CheckStateField(formVm.CashierNumber, "BOX8")
        formVm.WindowNumber = CheckStateField(formVm.WindowNumber, "BOX10")
        formVm.FirstId = CheckStateField(formVm.FirstId, "BOX11")
        formVm.SecondId = CheckStateField(formVm.SecondId, "BOX12")
        formVm.StateId = CheckStateField(formVm.StateId, "STATE_ID")
        formVm.LocalName = CheckW2OtherField(formVm.LocalName, "BOX18")

        ' When the form is corrected, the box 1 message also allows a zero amount.
        Dim EditMsg As String = String.Empty
        If formVm.IsCorrected Then
            EditMsg = " or BOX1 should be zero "
        End If

        If String.IsNullOrEmpty(formVm.AmtReportWinnings) Then
            RetErrors.Add("Validation amount in BOX1 is required|BOX1", "Amount in BOX1 is required" & EditMsg & ".")
        End If
        ' Val reads only the leading numeric part of each string, and empty text reads as 0, so
        ' '1,200' compares as 1. Equal amounts fail: 500 in box 4 against 500 in box 1 adds the
        ' error, while an empty box 4 never does.
        If Val(formVm.AmtFederalTax) >= Val(formVm.AmtReportWinnings) Then
            If Not String.IsNullOrEmpty(formVm.AmtFederalTax) Then
                RetErrors.Add("Validation BOX4 less than box1|BOX4", "Amounts in Box 4 must be less than amounts in Box 1.")
            End If
        End If
        ' The state and local pairs follow the same rule as boxes 4 and 1, keyed to boxes 14 and
        ' 16.
        If Val(formVm.StateTaxWithheld) >= Val(formVm.StateWinnings) Then
            If Not String.IsNullOrEmpty(formVm.StateTaxWithheld) Then
                RetErrors.Add("Validation BOX15 less than box14|BOX14", "Amounts in Box 15 must be less than amounts in Box 14.")
            End If
        End If
        If Val(formVm.LocalTaxWithheld) >= Val(formVm.LocalWinnings) Then
            If Not String.IsNullOrEmpty(formVm.LocalTaxWithheld) Then
                RetErrors.Add("Validation BOX17 less than box16|BOX16", "Amounts in Box 17 must be less than amounts in Box 16.")
            End If
        End If
        'Date Edits
        Dim testDate As DateTime
        Dim Min As DateTime = DateTime.Parse("1900-1-1")
        Dim Max As DateTime = DateTime.Parse(LastDayOfTaxYear)

        Dim wagerTypeNumber As Integer
        ' Underscores are removed before parsing, so '1_' reads as 1. The result must lie from 0
        ' to 9, so '12' or a non-number adds the same error, while an empty value passes.
        ' WagerType must not be Nothing, because Replace runs before the emptiness test and Or
        ' evaluates both sides.
        If Integer.TryParse(formVm.WagerType.Replace("_", ""), wagerTypeNumber) = True Or String.IsNullOrEmpty(formVm.WagerType) = True Then
            If Not String.IsNullOrEmpty(formVm.WagerType) Then
                If Integer.Parse(formVm.WagerType.Replace("_", "")) < 0 Or Integer.Parse(formVm.WagerType.Replace("_", "")) > 9 Then
                    RetErrors.Add("Validation BOX3 amount Valid|BOX3", "BOX3 is invaild.")
                End If
            End If
        Else
            RetErrors.Add("Validation BOX3 amount Valid|BOX3", "BOX3 is invaild.")
        End If


        ' DateWon must not be Nothing, since Trim runs first. Trimmed lengths of 8 to 10 are
        ' parsed and checked from 1900 through LastDayOfTaxYear, both inclusive. An empty value
        ' passes, whitespace-only text fails the parse, and any other length is a format error.
        ' All outcomes share one key, so at most one of these errors is added.
        If formVm.DateWon.Trim.Length = 10 Or formVm.DateWon.Trim.Length = 8 Or formVm.DateWon.Trim.Length = 9 Or formVm.DateWon.Trim.Length = 0 Then
            If Not String.IsNullOrEmpty(formVm.DateWon) Then
                If DateTime.TryParse(formVm.DateWon, testDate) = False Then
                    RetErrors.Add("Validation DateCertified format|BOX2", "Invalid date format for 'Date won'.")
                ElseIf DateTime.Compare(testDate, Min) < 0 Then
                    RetErrors.Add("Validation DateCertified format|BOX2", "Date won must be after 01/01/1900.")
                ElseIf DateTime.Compare(testDate, Max) > 0 Then
                    RetErrors.Add("Validation DateCertified format|BOX2", "Date won cannot be greater than current year.")
                End If
            End If
        Else
            RetErrors.Add("Validation DateCertified format|BOX2", "Invalid date format for 'Date won'.")
        End If

        Dim cmdParams(1) As SqlClient.SqlParameter
        ' The state name, with Nothing treated as empty, is upper-cased and sent to GetState. The
        ' lookup runs even for an empty name, but a name counts as invalid only when it is
        ' non-empty and no row comes back.
        cmdParams(0) = New SqlClient.SqlParameter("@StateCode", If(formVm.StateName, "").ToUpper())
        Dim connStr As String = ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString()
        Dim ds = DBUtils.ExecuteDataset(connStr, CommandType.StoredProcedure, "GetState", cmdParams)
        If ds.Tables(0) IsNot Nothing Then
            If ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateName) Then
                RetErrors.Add("Valid State|STATE_NAME", "State '" & formVm.StateName & "' is invalid.")
            End If
        End If
        ' Any state tax withheld requires both the state name and the payer's state number.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld) Then
            If String.IsNullOrWhiteSpace(formVm.StateName) = True Or String.IsNullOrWhiteSpace(formVm.StateId) = True Then
                RetErrors.Add("Valid not full state information|BOX14", "Please enter State and Payer's State No. in Box 13.")
            End If
        End If
        'Country Related edits
        Dim vCountryCode As String = formVm.CurrRecipientVm.EntityAddress.CountryCode
        Dim vstate As String = formVm.CurrRecipientVm.EntityAddress.StateOrProvince
        If vCountryCode.Equals("VI") Then
            RetErrors.Add("Validation EmployeeCountry VG|COUNTRYCODE", "Form W-2G cannot be filed with these countries: Virgin Islands British.")
        End If

        ' Only one of these state codes can match, so each Exit Sub simply ends ValidForm, which
        ' has no steps after this block.
        If formVm.CurrRecipientVm.EntityAddress.CountryCode.ToLower = "us" Then
            If vstate.Equals("GU") Then
                RetErrors.Add("Validation EmployeeState GU|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
                Exit Sub
            End If
            If vstate.Equals("PR") Then
                RetErrors.Add("Validation EmployeeState PR|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
                Exit Sub
            End If
            If vstate.Equals("MP") Then
                RetErrors.Add("Validation EmployeeState MP|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
                Exit Sub
            End If
            If vstate.Equals("VI") Then
                RetErrors.Add("Validation EmployeeState VI|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
                Exit Sub
            End If
            If vstate.Equals("AS") Then
                RetErrors.Add("Validation EmployeeState AS|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
                Exit Sub
            End If
            If vstate.Equals("VG") Then
                RetErrors.Add("Validation EmployeeState VG|STATE", "Form W-2G cannot be filed with these states: American Samoa, Guam, Northern Mariana Islands, Puerto Rico, and Virgin Islands.")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Import validation omits the payer check but otherwise matches Valid.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2GVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function
End Class
