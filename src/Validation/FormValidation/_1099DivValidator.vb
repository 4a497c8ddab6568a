' Validates a 1099-DIV view model and collects failures in the RetErrors dictionary inherited from
' ValidatorBase. Each key is a rule label and a field id joined by '|'. Valid runs the payer,
' recipient and form checks in that order against the same RetErrors, while ValidImport skips the
' payer check. ValidForm first writes each amount and state-number field back through the base
' helpers, so every later rule reads the values those helpers return. It then looks up both state
' codes through the GetState stored procedure and applies the cross-box rules: at least one
' amount, box 1a with 1b, box 2 subtotals, state withholding against income, and complete state
' details.
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports LanraNix.TaxSoftware.Enums

Namespace Validation.FormValidation
Public Class _1099DivValidator
    Inherits ValidatorBase
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Errors from all three stages accumulate in the one RetErrors instance, so the returned
    ''' dictionary holds everything this validator has added so far.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099divVM) As Dictionary(Of String, String)
        ' ParentFilerVm is reached through CurrRecipientVm, so CurrRecipientVm must be set before
        ' this call.
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors

    End Function

    ''' <summary>
    ''' formVm is updated in place, and each box field is replaced by what the base helper returns
    ''' before any cross-box rule reads it.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099divVM)
        formVm.TotalDividends = CheckAmtField(formVm.TotalDividends, "f1a", False)
        formVm.QualifiedDividends = CheckAmtField(formVm.QualifiedDividends, "f1b", False)
        formVm.TotalCapital = CheckAmtField(formVm.TotalCapital, "f2a", False)
        formVm.Sec1250Gain = CheckAmtField(formVm.Sec1250Gain, "f2b", False)
        formVm.Sec1202Gain = CheckAmtField(formVm.Sec1202Gain, "f2c", False)
        formVm.Collectibles = CheckAmtField(formVm.Collectibles, "f2d", False)
        formVm.NonDividend = CheckAmtField(formVm.NonDividend, "f3", False)
        formVm.FederalTax = CheckAmtField(formVm.FederalTax, "f4", False)
        formVm.Expenses = CheckAmtField(formVm.Expenses, "f5", False)
        formVm.ForeignTax = CheckAmtField(formVm.ForeignTax, "f6", False)
        ' Box 7 goes through two helpers in sequence, and the second receives the first one's
        ' output.
        formVm.CountryPossession = CheckW2OtherField(formVm.CountryPossession, "f7")
        formVm.CountryPossession = ContainsDigit(formVm.CountryPossession, "f7")
        formVm.CashLiquidation = CheckAmtField(formVm.CashLiquidation, "f8", False)
        formVm.NonCashLiquidation = CheckAmtField(formVm.NonCashLiquidation, "f9", False)
        formVm.ExemptInterest = CheckAmtField(formVm.ExemptInterest, "f10", False)
        formVm.BondInterest = CheckAmtField(formVm.BondInterest, "f11", False)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f14a", False)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f14b", False)
        formVm.StateIDNo1 = CheckStateField(formVm.StateIDNo1, "f13a")
        formVm.StateIDNo2 = CheckStateField(formVm.StateIDNo2, "f13b")
        ' This suffix is appended to the "at least one amount" message only for corrected forms.
        Dim zeroError As String = String.Empty
        If formVm.IsCorrected Then
            zeroError = " or all amount boxes should be zero"
        End If

        ' State1 and State2 must not be Nothing here, because ToUpper is called on each before the
        ' query.
        Dim sqlParam1 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam1(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.State1.ToUpper)
        ' The upper-cased code is sent as @StateCode to the GetState procedure using the
        ' TaxSoftwareConnection connection string, and an empty code still runs the query.
        Dim state1Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam1)

        Dim sqlParam2 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam2(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.State2.ToUpper)
        Dim state2Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam2)
        ' An unknown-state error is added only when a state was entered and its lookup returned no
        ' rows, so a blank state never produces it.
        If (state1Ds.Tables(0) Is Nothing And state2Ds.Tables(0) Is Nothing) = False Then
            If state1Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State1) = False Then
                RetErrors.Add("Valid State|" + "f12a", "State '" + formVm.State1 + "' is invalid.")
            End If
            If state2Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State2) = False Then
                RetErrors.Add("Valid State|" + "f12b", "State '" + formVm.State2 + "' is invalid.")
            End If
        End If
        ' Boxes 7, 10, 11 and the state boxes do not count toward this rule, and any one non-blank
        ' box among the twelve listed suppresses the error.
        If String.IsNullOrWhiteSpace(formVm.TotalDividends) And _
            String.IsNullOrWhiteSpace(formVm.QualifiedDividends) And
            String.IsNullOrWhiteSpace(formVm.TotalCapital) And
            String.IsNullOrWhiteSpace(formVm.Sec1250Gain) And
            String.IsNullOrWhiteSpace(formVm.Sec1202Gain) And
            String.IsNullOrWhiteSpace(formVm.Collectibles) And
            String.IsNullOrWhiteSpace(formVm.NonDividend) And
            String.IsNullOrWhiteSpace(formVm.FederalTax) And
            String.IsNullOrWhiteSpace(formVm.Expenses) And
            String.IsNullOrWhiteSpace(formVm.ForeignTax) And
            String.IsNullOrWhiteSpace(formVm.CashLiquidation) And
            String.IsNullOrWhiteSpace(formVm.NonCashLiquidation) Then

            RetErrors.Add("Valid not full state information|" + "f1a", "There must be an amount in one of these boxes: 1a, 1b, 2a, 2b, 2c, 2d, 3, 4, 5, 6, 8, 9" + zeroError + ".")
        End If
        ' This flags a blank box 1a while box 1b holds a value.
        If String.IsNullOrWhiteSpace(formVm.TotalDividends) And String.IsNullOrWhiteSpace(formVm.QualifiedDividends) = False Then
            RetErrors.Add("Valid box1a and box1b|" + "f1a", "Box 1a cannot be zero when there's an amount in box 1b.")
        End If
        ' The check runs only when isValidIrsAmount accepts all four box 2 values, and Val then
        ' reads each one as a number.
        If ValidationList.isValidIrsAmount(formVm.TotalCapital) = True And
            ValidationList.isValidIrsAmount(formVm.Sec1250Gain) = True And
            ValidationList.isValidIrsAmount(formVm.Sec1202Gain) = True And
            ValidationList.isValidIrsAmount(formVm.Collectibles) = True Then
            ' Example: 2a = 100, 2b = 60, 2c = 30 and 2d = 20 give 100 < 110, so the error is
            ' added, while a sum equal to 2a passes.
            If Val(formVm.TotalCapital) < (Val(formVm.Sec1250Gain) + Val(formVm.Sec1202Gain) + Val(formVm.Collectibles)) Then
                RetErrors.Add("Valid box2 |" + "f2a", "Amounts in box 2b+2c+2d must be less than the amount in box 2a.")
            End If
        End If
            If ValidationList.isValidIrsAmount(formVm.TotalDividends) = True And
            ValidationList.isValidIrsAmount(formVm.NonDividend) = True And
            ValidationList.isValidIrsAmount(formVm.StateTaxWithheld1) = True And
            ValidationList.isValidIrsAmount(formVm.StateTaxWithheld2) = True Then
                ' Example: 1a = 500, 3 = 100, 14a = 400 and 14b = 250 give 650 > 600, so the error
                ' is added.
                If (Val(formVm.StateTaxWithheld1) + Val(formVm.StateTaxWithheld2)) > (Val(formVm.TotalDividends) + Val(formVm.NonDividend)) Then
                    RetErrors.Add("Valid box1a and box3|" + "f14a", "Amounts in box 1a and 3 must be greater than the amount in box 14")
                End If
            End If
            ' State withholding in the first row requires both the state (12a) and the state ID
            ' (13a), and the second row is checked the same way below.
            If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) = False Then
                If String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIDNo1) Then
                    RetErrors.Add("Valid not full state information|" + "f12a", "Boxes 12 and 13 are required")
                End If
            End If
            If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) = False Then
                If String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIDNo2) Then
                    RetErrors.Add("Valid not full state information|" + "f12b", "Boxes 12 and 13 are required")
                End If
            End If
    End Sub

    ''' <summary>
    ''' The import path runs the recipient and form checks only, with no payer validation.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099divVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
End Namespace
