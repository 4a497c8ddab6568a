' Validates a Form 1099-R view model and collects the problems it finds in the inherited RetErrors
' dictionary, which each public method returns. Valid runs payer, recipient and form checks in
' that order, while ValidImport leaves out the payer check. ValidForm first passes the amount and
' locality fields through the inherited CheckAmtField or CheckStateField and writes the results
' back into the form, so the later comparisons read those returned values. It then looks up both
' state codes in the database, checks the distribution code against a fixed list, and applies the
' cross-box amount rules.
Imports System.Data.SqlClient
Imports System.Configuration
Imports Microsoft.VisualBasic

Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.ModelConvertor
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.Utilities

Public Class Form1099RValidator
    Inherits ValidatorBase

    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' All three checks add to the same RetErrors, so the returned dictionary holds their combined
    ''' findings, and the return value of ValidForm can be ignored.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099RVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)

        Return RetErrors
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm1099RVM) As Dictionary(Of String, String)
        ' Contains matches exactly and case-sensitively, so "1B" passes but "1b" or " 7" fails. An
        ' empty code skips this check and is caught by the Box 7 required rule instead.
        Dim distributionCodeList() As String = {"1", "18", "1B", "1D", "1K", "1L", "1P", "2", "28", "2B", "2D", "2K", "2P", "3", "3D", "4", "48", "4A", "4B", "4D", "4G", "4H", "4K", "4L", "4P", "5", "6", "6W", "7", "7A", "7B", "7D", "7K", "8", "81", "82", "84", "8B", "8J", "8K", "9", "A4", "A", "A7", "B", "B1", "B2", "B4", "B7", "B8", "BG", "BL", "BP", "BU", "D", "D1", "D2", "D3", "D4", "D7", "E", "F", "G", "G4", "GB", "GK", "H", "H4", "J", "J8", "JP", "K", "K1", "K2", "K4", "K7", "K8", "KG", "L", "L1", "L4", "LB", "N", "P", "P1", "P2", "P4", "PB", "PJ", "Q", "R", "S", "T", "U", "UB", "W", "-W6"}

        formVm.AmtGrossDistribution = CheckAmtField(formVm.AmtGrossDistribution, "f1", True)
        formVm.AmtTaxable = CheckAmtField(formVm.AmtTaxable, "f2a", True)
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "f4", True)
        formVm.AmtCapitalGain = CheckAmtField(formVm.AmtCapitalGain, "f3", True)
        formVm.AmtInsurance = CheckAmtField(formVm.AmtInsurance, "f5", True)
        formVm.AmtSecurities = CheckAmtField(formVm.AmtSecurities, "f6", True)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f12a", True)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f12b", True)
        formVm.AmtOther = CheckAmtField(formVm.AmtOther, "f8a", False)
        formVm.AmtTotalContribution = CheckAmtField(formVm.AmtTotalContribution, "f9b", False)
        formVm.AmtToIRR = CheckAmtField(formVm.AmtToIRR, "f10", False)
        formVm.StateDistribution1 = CheckAmtField(formVm.StateDistribution1, "f14a", True)
        formVm.StateDistribution2 = CheckAmtField(formVm.StateDistribution2, "f14b", True)
        formVm.LocalTaxWithheld1 = CheckAmtField(formVm.LocalTaxWithheld1, "f15a", True)
        formVm.LocalTaxWithheld2 = CheckAmtField(formVm.LocalTaxWithheld2, "f15b", True)
        formVm.LocalDistribution1 = CheckAmtField(formVm.LocalDistribution1, "f17a", True)
        formVm.LocalDistribution2 = CheckAmtField(formVm.LocalDistribution2, "f17b", True)
        formVm.Local1 = CheckStateField(formVm.Local1, "f16a")
        formVm.Local2 = CheckStateField(formVm.Local2, "f16b")

        ' Only the Box 1 required message gets this suffix, so on a corrected form it offers zero
        ' as an alternative.
        Dim correctedSuffix As String = String.Empty
        If (formVm.IsCorrected) Then
            correctedSuffix = " or box 1 should be zero"
        End If

        Dim paramAry1099(1) As SqlParameter
        ' Uppercasing makes "ca" and "CA" the same lookup. Each state gets its own GetState call
        ' and its own parameter array.
        paramAry1099(0) = New SqlParameter("@StateCode", formVm.State1.ToUpper())

        Dim ds1099 As DataSet = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", paramAry1099)
        Dim paramAry10992(1) As SqlParameter
        paramAry10992(0) = New SqlParameter("@StateCode", formVm.State2.ToUpper())
        Dim ds10992 As DataSet = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", paramAry10992)

        If Not (ds1099.Tables.Item(0) Is Nothing And ds10992.Tables.Item(0) Is Nothing) Then
            ' A state counts as valid only when GetState returns at least one row. An empty state
            ' is never reported here.
            If ds1099.Tables.Item(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State1) = False Then
                RetErrors.Add("Valid State|f14a", "State '" + formVm.State1 + "' is invalid.")
            End If
            If ds10992.Tables.Item(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.State2) = False Then
                RetErrors.Add("Valid State|f14b", "State '" + formVm.State2 + "' is invalid.")
            End If
        End If

        If String.IsNullOrEmpty(formVm.DistributionCode) = False Then
            If Not distributionCodeList.Contains(formVm.DistributionCode) Then
                RetErrors.Add("Valid State Box7include|f7a", "Box 7 is invalid.")
            End If
        End If

        ' isValidIrsAmount accepts "", "0" and "0.00", so with the inner test this fires only for
        ' an empty Box 1. "0" passes, and a malformed value such as "abc" is not reported by this
        ' rule.
        If ValidationList.isValidIrsAmount(formVm.AmtGrossDistribution) Then
            If String.IsNullOrEmpty(formVm.AmtGrossDistribution) Then
                RetErrors.Add("Validation Box 1|f1", "Box 1 is required" + correctedSuffix + ".")
            End If
        End If
        ' Nothing becomes "", which isValidIrsAmount accepts, so the required error fires exactly
        ' when Box 7 is Nothing or empty.
        If ValidationList.isValidIrsAmount(If(formVm.DistributionCode, String.Empty)) Then
            If String.IsNullOrEmpty(formVm.DistributionCode) Then
                RetErrors.Add("Validation Box 7|f7a", "Box 7 is required")
            End If
        End If
        ' Val reads only the leading number and gives 0 for empty, so an empty Box 2a never
        ' exceeds Box 1. CheckAmtField above has taken out the commas, so "1,250.00" reads as 1250.
        If (CDec(Val(formVm.AmtTaxable)) > CDec(Val(formVm.AmtGrossDistribution))) Then
            RetErrors.Add("Validation Box 2a|f2a", "Box 2a cannot be greater than box 1.")
        End If
        ' When box 2b is unchecked, Box 2a must hold something, and an entered "0" satisfies this.
        If (Not CBool(formVm.IsNotDetermined) And String.IsNullOrEmpty(formVm.AmtTaxable)) Then
            RetErrors.Add("Validation Box 2b|f2b1_bit", "You did not enter a Taxable Amount box 2a. Please check the Taxable amount not determined box 2b.")
        End If
        ' With 2b checked and the IRA/SEP/SIMPLE flag off, 2a "500" is rejected, while an empty or
        ' "0" 2a reads as 0 through Val and passes.
        If ((CBool(formVm.IsNotDetermined)) AndAlso (formVm.IsIRASEPSIMPLE = False) AndAlso (CDec(Val(formVm.AmtTaxable)) > 0)) Then
            RetErrors.Add("Validation Box 7b|f7b_bit", "Box 2a must be 0.")
        End If
        ' Empty boxes count as 0. For example, box 1 of 1000, box 5 of 200 and blank boxes 3 and 6
        ' give a ceiling of 1200, so a box 4 of 1300 is reported and 1200 is accepted.
        If (CDec(Val(formVm.AmtFederalTax)) > (CDec(Val(formVm.AmtGrossDistribution)) + CDec(Val(formVm.AmtCapitalGain)) + CDec(Val(formVm.AmtInsurance)) + CDec(Val(formVm.AmtSecurities)))) Then
            RetErrors.Add("Validation Box 4|f4", "Box 4 cannot be greater than the sum of boxes 1, 3, 5, and 6.")
        End If
        If (CDec(Val(formVm.AmtCapitalGain)) > CDec(Val(formVm.AmtGrossDistribution))) Then
            RetErrors.Add("Validation Box 3|f3", "Box 3 cannot be greater than box 1.")
        End If
        ' Withholding in 12a needs both State1 and StateIdNo1, and whitespace-only values count as
        ' missing. The second set is checked the same way below.
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
            RetErrors.Add("Valid not full state information|f12a", "Please select State and enter Payer's State No. in Box 13.")
        End If
        If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
            RetErrors.Add("Valid not full state information|f12b", "Please select State and enter Payer's State No. in Box 13.")
        End If
        Return RetErrors
    End Function

    Public Function ValidImport(ByRef formVm As IrsForm1099RVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function


End Class
