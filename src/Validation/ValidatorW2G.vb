' Validates a W-2G form view model and collects messages in the inherited RetErrors, under keys
' that pair a description with a field code after a pipe. Valid runs the payer, recipient and form
' checks, while ValidImport skips the payer check. ValidForm first rewrites fields through the
' inherited Check helpers. It then applies date, box-comparison and state-lookup rules to the
' rewritten values, reading states from the SQLite database named by the TaxSoftwareConnection
' connection string.
Namespace Validation
Public Class ValidatorW2G
    Inherits ValidatorBase

    Public Function Valid(ByRef formVm As IrsFormW2GVm) As Dictionary(Of String, String)

        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function

    ''' <summary>
    ''' Each field is replaced by its helper's result before any rule below reads it, and
    ''' IsCorrected is passed to every amount check.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsFormW2GVm)

        formVm.AmtReportWinnings = CheckAmtField(formVm.AmtReportWinnings, "BOX1", formVm.IsCorrected, "")
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected, "")
        formVm.AmtWagerWinnings = CheckAmtField(formVm.AmtWagerWinnings, "BOX7", formVm.IsCorrected, "")

        formVm.StateWinnings = CheckAmtField(formVm.StateWinnings, "BOX14", formVm.IsCorrected, "")
        formVm.StateTaxWithheld = CheckAmtField(formVm.StateTaxWithheld, "BOX15", formVm.IsCorrected, "")
        formVm.LocalWinnings = CheckAmtField(formVm.LocalWinnings, "BOX16", formVm.IsCorrected, "")
        formVm.LocalTaxWithheld = CheckAmtField(formVm.LocalTaxWithheld, "BOX17", formVm.IsCorrected, "")

        formVm.TransactionName = CheckStateField(formVm.TransactionName, "BOX5")
        formVm.RaceName = CheckStateField(formVm.RaceName, "BOX6")
        formVm.CashierNumber = CheckStateField(formVm.CashierNumber, "BOX8")
        formVm.WindowNumber = CheckStateField(formVm.WindowNumber, "BOX10")
        formVm.FirstId = CheckStateField(formVm.FirstId, "BOX11")
        formVm.SecondId = CheckStateField(formVm.SecondId, "BOX12")
        formVm.StateId = CheckStateField(formVm.StateId, "STATE_ID")

        formVm.LocalName = CheckW2OtherField(formVm.LocalName, "BOX18")

        ' On corrected forms, Box 4 is compared with Box 1 only when both hold text. Val reads
        ' leading digits, so Box 1 "500" with Box 4 "500" gives 500 >= 500 and is rejected: equal
        ' amounts fail.
        If formVm.IsCorrected Then
            If Not ValidationList.CheckAmtZero(formVm.AmtReportWinnings.Trim) Then
                RetErrors.Add("Validation amount in BOX1 is required|BOX1", "An amount in Box 1 is required. You can enter $0 as an amount.")
            End If

            If Val(formVm.AmtFederalTax) >= Val(formVm.AmtReportWinnings) AndAlso Not String.IsNullOrEmpty(formVm.AmtFederalTax) AndAlso Not String.IsNullOrEmpty(formVm.AmtReportWinnings) Then
                RetErrors.Add("Validation BOX4 less than box1|BOX4", "Amount in Box 4 must be less than amount in Box 1.")
            End If
        End If


        ' A non-empty Date Won that cannot be parsed gets the format error. An empty one fails
        ' TryParse in both passes and adds nothing.
        Dim dateWon As Date
        Dim minDate As Date = Date.Parse(FirstDayOf1900)
        If Not String.IsNullOrEmpty(formVm.DateWon) Then
            If Date.TryParse(formVm.DateWon, dateWon) = False Then


                If Not String.IsNullOrEmpty(formVm.DateWon) Then
                    RetErrors.Add("Validation Box 2 format|BOX2", "Date Won is invalid.")

                End If


            End If
        End If

        ' A date after LastDayOfTheYear gets only the maximum error, and the lower bound is tested
        ' only otherwise. The two "Box 2 format" adds sit on opposite TryParse outcomes, so that
        ' key is never added twice.
        If (Date.TryParse(formVm.DateWon, dateWon)) Then

            If Date.Compare(CDate(formVm.DateWon), Convert.ToDateTime(LastDayOfTheYear)) > 0 Then
                RetErrors.Add("Validation Box 2Max|BOX2", "Date won has to be on or before 12/31/2019.")
            Else
                If Date.Compare(dateWon, minDate) < 0 Then
                    RetErrors.Add("Validation Box 2 format|BOX2", "Date won must be after 01/01/1900.")
                End If
            End If
        End If

        ' These keys repeat the ones in the corrected branch above; the IsCorrected test keeps the
        ' two branches exclusive.
        If Not formVm.IsCorrected Then
            If String.IsNullOrEmpty(formVm.AmtReportWinnings) OrElse Not ValidationList.ValidateIrsAmountWithZeroAllowed(formVm.AmtReportWinnings) Then
                RetErrors.Add("Validation amount in BOX1 is required|BOX1", "Amount in Box 1 is required.")
            End If

            ' Only Box 4 must hold text here. An empty Box 1 reads as 0 through Val, so any Box 4
            ' of 0 or more is flagged as well as the Box 1 error.
            If Val(formVm.AmtFederalTax) >= Val(formVm.AmtReportWinnings) AndAlso Not String.IsNullOrEmpty(formVm.AmtFederalTax) Then
                RetErrors.Add("Validation BOX4 less than box1|BOX4", "Amounts in Box 4 must be less than amounts in Box 1.")
            End If
        End If

        If Val(formVm.StateTaxWithheld) >= Val(formVm.StateWinnings) AndAlso Not String.IsNullOrEmpty(formVm.StateWinnings) AndAlso Not String.IsNullOrEmpty(formVm.StateTaxWithheld) Then
            RetErrors.Add("Validation BOX15 less than box14|BOX14", "Amounts in Box 15 must be less than amounts in Box 14.")
        End If

        ' Unlike the state pair above, only Box 17 must hold text. An empty Box 16 reads as 0, so
        ' any Box 17 of 0 or more is flagged.
        If Val(formVm.LocalTaxWithheld) >= Val(formVm.LocalWinnings) AndAlso Not String.IsNullOrEmpty(formVm.LocalTaxWithheld) Then
            RetErrors.Add("Validation BOX17 less than box16|BOX16", "Amounts in Box 17 must be less than amounts in Box 16.")
        End If

        ' The state name, with Nothing read as "" and upper-cased, is passed as @StateCode to the
        ' GetState query. No rows for a non-empty name marks it invalid, and an empty name adds no
        ' error here.
        Dim arParams(1) As SQLite.SQLiteParameter
        arParams(0) = New SQLite.SQLiteParameter("@StateCode", If(formVm.StateName, "").ToUpper())
        Dim ds As DataSet
        ds = Utilities.DbUtils.ExecuteSqLiteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), Utilities.QueryBuilder.GetState, arParams)
        If Not ds.Tables(0) Is Nothing Then
            If ds.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.StateName) Then

                RetErrors.Add("Valid State|STATE_NAME", "State '" & formVm.StateName & "' is invalid.")
            End If
        End If

        ' A state name or ID made only of whitespace counts as missing here.
        If Not String.IsNullOrEmpty(formVm.StateTaxWithheld) Then
            If (String.IsNullOrEmpty(formVm.StateWinnings) OrElse String.IsNullOrWhiteSpace(formVm.StateName) OrElse String.IsNullOrWhiteSpace(formVm.StateId)) Then

                RetErrors.Add("Validation Box14 blank|BOX15", "If a value is entered in box 15, then boxes 13 and 14 must be filled in.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like Valid but without the payer check.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsFormW2GVm) As Dictionary(Of String, String)

        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function
End Class
End Namespace
