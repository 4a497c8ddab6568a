' Validates a 1099-MISC view model and collects failures in the RetErrors dictionary inherited
' from ValidatorBase, with keys of the form label|field id. Valid checks the payer, recipient and
' form in that order, and ValidImport skips the payer. ValidForm first replaces each amount box
' with what CheckAmtField returns and verifies both state codes through the GetState stored
' procedure. It then requires either the direct-sales checkbox or at least one income amount.
' Finally it requires complete state details wherever state tax was withheld.
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports LanraNix.TaxSoftware.Enums

Namespace Validation.FormValidation
Public Class _1099MISCValidator
    Inherits ValidatorBase
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' CurrRecipientVm and its ParentFilerVm must be set, and all three stages add to the same
    ''' RetErrors.
    ''' </summary>
    Public Function Valid(ByRef formVm As IrsForm1099miscVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors

    End Function

    ''' <summary>
    ''' Only the amount boxes listed below are rewritten in place, so StateId1, StateId2 and the
    ''' state codes are read as entered.
    ''' </summary>
    Public Sub ValidForm(ByRef formVm As IrsForm1099miscVM)
        formVm.Rents = CheckAmtField(formVm.Rents, "f1", False)
        formVm.Royalties = CheckAmtField(formVm.Royalties, "f2", False)
        formVm.OtherIncome = CheckAmtField(formVm.OtherIncome, "f3", False)
        formVm.FederalTaxWithheld = CheckAmtField(formVm.FederalTaxWithheld, "f4", False)
        formVm.FishingBoatProceeds = CheckAmtField(formVm.FishingBoatProceeds, "f5", False)
        formVm.PmtMedicalAndHealthCare = CheckAmtField(formVm.PmtMedicalAndHealthCare, "f6", False)
        formVm.NonEmployeeCompensation = CheckAmtField(formVm.NonEmployeeCompensation, "f7", False)
        formVm.PmtSubstituteInLieuOfDivOrInt = CheckAmtField(formVm.PmtSubstituteInLieuOfDivOrInt, "f8", False)
        formVm.CropInsuranceProceeds = CheckAmtField(formVm.CropInsuranceProceeds, "f10", False)
        formVm.PmtExcessGoldenParachute = CheckAmtField(formVm.PmtExcessGoldenParachute, "f13", False)
        formVm.PmtGrossProceedsToAttorney = CheckAmtField(formVm.PmtGrossProceedsToAttorney, "f14", False)
        formVm.Section409ADeferrals = CheckAmtField(formVm.Section409ADeferrals, "f15a", False)
        formVm.Section409AIncome = CheckAmtField(formVm.Section409AIncome, "f15b", False)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", False)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", False)
        formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f18a", False)
        formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f18b", False)

        ' This suffix is appended to the required-amount message only for corrected forms.
        Dim zeroError As String = String.Empty
        If formVm.IsCorrected Then
            zeroError = " or all amounts should be zero"
        End If

        ' StateCode1 and StateCode2 must not be Nothing, since ToUpper is called on each before
        ' its GetState lookup.
        Dim sqlParam1 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam1(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.StateCode1.ToUpper)
        Dim state1Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam1)

        Dim sqlParam2 As System.Data.SqlClient.SqlParameter() = New System.Data.SqlClient.SqlParameter(1) {}
        sqlParam2(0) = New System.Data.SqlClient.SqlParameter("@StateCode", formVm.StateCode2.ToUpper)
        Dim state2Ds = Utilities.DBUtils.ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", sqlParam2)
        ' An unknown-state error needs both a non-empty code and an empty lookup result, and it is
        ' keyed to 17a or 17b.
        If (state1Ds.Tables(0) Is Nothing And state2Ds.Tables(0) Is Nothing) = False Then
            If state1Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.StateCode1) = False Then
                RetErrors.Add("Valid State|" + "f17a", "State '" + formVm.StateCode1 + "' is invalid.")
            End If
            If state2Ds.Tables(0).Rows.Count < 1 And String.IsNullOrEmpty(formVm.StateCode2) = False Then
                RetErrors.Add("Valid State|" + "f17b", "State '" + formVm.StateCode2 + "' is invalid.")
            End If
        End If


        ' A True HasPayerMadeDirectSalesGt5000 satisfies this rule with no amount at all.
        ' Otherwise at least one of the twelve listed boxes must be non-blank, and federal
        ' withholding (f4) and the state amounts do not count.
        If formVm.HasPayerMadeDirectSalesGt5000 = False And _
            String.IsNullOrWhiteSpace(formVm.Rents) And
            String.IsNullOrWhiteSpace(formVm.Royalties) And
            String.IsNullOrWhiteSpace(formVm.OtherIncome) And
            String.IsNullOrWhiteSpace(formVm.FishingBoatProceeds) And
            String.IsNullOrWhiteSpace(formVm.PmtMedicalAndHealthCare) And
            String.IsNullOrWhiteSpace(formVm.NonEmployeeCompensation) And
            String.IsNullOrWhiteSpace(formVm.PmtSubstituteInLieuOfDivOrInt) And
            String.IsNullOrWhiteSpace(formVm.CropInsuranceProceeds) And
            String.IsNullOrWhiteSpace(formVm.PmtExcessGoldenParachute) And
            String.IsNullOrWhiteSpace(formVm.PmtGrossProceedsToAttorney) And
            String.IsNullOrWhiteSpace(formVm.Section409ADeferrals) And
            String.IsNullOrWhiteSpace(formVm.Section409AIncome) Then

            RetErrors.Add("Valid Box 9 unchecked and without an amount entered|" + "f1", "Please enter at least one amount" + zeroError + ".")
        End If
        ' Withholding in a state row requires both that row's state code and its state ID, and the
        ' errors use the f17aNum and f17bNum keys.
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) = False Then
            If String.IsNullOrWhiteSpace(formVm.StateId1) Or String.IsNullOrWhiteSpace(formVm.StateCode1) Then
                RetErrors.Add("Valid not full state information|" + "f17aNum", "Please select State and enter Payer's State No. in Box 17.")
            End If
        End If
        If String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) = False Then
            If String.IsNullOrWhiteSpace(formVm.StateId2) Or String.IsNullOrWhiteSpace(formVm.StateCode2) Then
                RetErrors.Add("Valid not full state information|" + "f17bNum", "Please select State and enter Payer's State No. in Box 17.")
            End If
        End If


    End Sub

    ''' <summary>
    ''' The import path runs the recipient and form checks only, with no payer validation.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099miscVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
End Namespace
