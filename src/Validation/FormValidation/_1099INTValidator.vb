' Validates a 1099-INT view model and collects failures in the RetErrors dictionary inherited from
' ValidatorBase, under keys of the form label|field id. Valid checks the payer, recipient and form
' in that order, and ValidImport leaves out the payer. ValidForm normalizes each box through the
' base helpers and writes the results back. It then verifies both state codes with the GetState
' stored procedure before applying the required-amount, box 8/9 and state-detail rules.
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports LanraNix.TaxSoftware.Enums

Namespace Validation.FormValidation
Public Class _1099INTValidator
    Inherits ValidatorBase
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' CurrRecipientVm and its ParentFilerVm must be set, and all stages add to the same RetErrors,
    ''' which is returned as it stands.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099intVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors

    End Function

    Public Sub ValidForm(ByRef formVm As IrsForm1099intVM)
        formVm.InterestIncome = CheckAmtField(formVm.InterestIncome, "f1", False)
        formVm.EarlyWithdrawal = CheckAmtField(formVm.EarlyWithdrawal, "f2", False)
        formVm.USSavingsAndTreas = CheckAmtField(formVm.USSavingsAndTreas, "f3", False)
        formVm.FederalIncome = CheckAmtField(formVm.FederalIncome, "f4", False)
        formVm.Investment = CheckAmtField(formVm.Investment, "f5", False)
        formVm.ForeignTax = CheckAmtField(formVm.ForeignTax, "f6", False)
        ' Box 7 is passed only through ContainsDigit here.
        formVm.ForeignOrUSpossession = ContainsDigit(formVm.ForeignOrUSpossession, "f7")
        formVm.TaxExempt = CheckAmtField(formVm.TaxExempt, "f8", False)
        formVm.SpecifiedPrivate = CheckAmtField(formVm.SpecifiedPrivate, "f9", False)
        formVm.MarketDiscount = CheckAmtField(formVm.MarketDiscount, "f10", False)
        formVm.BondPremium = CheckAmtField(formVm.BondPremium, "f11", False)
        formVm.BondPremiumOnTreasury = CheckAmtField(formVm.BondPremiumOnTreasury, "f12", False)
        formVm.BondPremiumOnTaxExempt = CheckAmtField(formVm.BondPremiumOnTaxExempt, "f13", False)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f17a", False)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f17b", False)
        formVm.StateIDNo1 = CheckStateField(formVm.StateIDNo1, "f16a")
        formVm.StateIDNo2 = CheckStateField(formVm.StateIDNo2, "f16b")
        Dim zeroError As String = String.Empty
        ' This suffix is appended to the required-amount message only for corrected forms.
        If formVm.IsCorrected Then
            zeroError = " or all amounts should be zero"
        End If
        ' State1 and State2 must not be Nothing, since ToUpper is called on each, and each code is
        ' looked up separately through GetState.
        Dim sqlParam1 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam1(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.State1.ToUpper)
        Dim state1Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam1)

        Dim sqlParam2 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam2(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.State2.ToUpper)
        Dim state2Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam2)
        ' An error is added only for a non-empty state code whose lookup returned no rows.
        If (state1Ds.Tables(0) Is Nothing And state2Ds.Tables(0) Is Nothing) = False Then
            If state1Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State1) = False Then
                RetErrors.Add("Valid State|" + "f15a", "State '" + formVm.State1 + "' is invalid.")
            End If
            If state2Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State2) = False Then
                RetErrors.Add("Valid State|" + "f15b", "State '" + formVm.State2 + "' is invalid.")
            End If
        End If
        ' Only boxes 1, 3, 8, 10 and 13 satisfy this rule, so amounts in boxes such as 2, 4 or 9
        ' alone still produce the error.
        If String.IsNullOrWhiteSpace(formVm.InterestIncome) And _
            String.IsNullOrWhiteSpace(formVm.USSavingsAndTreas) And
            String.IsNullOrWhiteSpace(formVm.TaxExempt) And
            String.IsNullOrWhiteSpace(formVm.MarketDiscount) And
            String.IsNullOrWhiteSpace(formVm.BondPremiumOnTaxExempt) Then
            RetErrors.Add("Valid not full state information|" + "f1", "There must be an amount in one of these boxes: 1, 3, 8, 10 or 13" + zeroError + ".")
        End If
        ' AndAlso skips the box 9 check when box 8 is not a valid amount.
        If ValidationList.isValidIrsAmount(formVm.TaxExempt) = True AndAlso
            ValidationList.isValidIrsAmount(formVm.SpecifiedPrivate) = True Then
            ' Example: box 8 = 200 and box 9 = 250 give 200 < 250, so the error is added, while
            ' equal amounts pass.
            If Val(formVm.TaxExempt) < Val(formVm.SpecifiedPrivate) Then
                RetErrors.Add("Valid box9 and box8 not full state information|" + "f8", "The amount entered in Box 9 cannot be greater than the amount entered in Box 8.")
            End If
        End If

        ' Withholding in either state row requires that row's state and payer state number, and
        ' the error is keyed to the matching 16a or 16b field.
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) = False Then
            If String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIDNo1) Then
                RetErrors.Add("Valid not full state information|" + "f16a", "Please enter State in Box 15 and Payer's State No. in Box 16.")
            End If
        End If
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) = False Then
            If String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIDNo2) Then
                RetErrors.Add("Valid not full state information|" + "f16b", "Please enter State in Box 15 and Payer's State No. in Box 16.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' The import path runs the recipient and form checks only, with no payer validation.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099intVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
End Namespace
