' Checks a 1099-G form view model and gathers errors in the inherited RetErrors dictionary, keyed
' by a label and a field id joined with "|". Valid runs the payer, recipient and form checks,
' while ValidImport omits the payer. ValidForm normalizes the boxes through the base Check*
' helpers and reports duplicates from the ExsitingCount and RowinExcelCount values already on the
' model. It then looks up both states with GetState, requires a nonzero amount total on
' uncorrected forms, and range-checks the Box 3 year.
Imports LanraNix.TaxSoftware.ViewModel.Validation

Imports System.Configuration
Imports LanraNix.Utilities.DBUtils
Imports System.Data.SqlClient
Public Class _1099GValidator
    Inherits Validation.ValidatorBase
    Public Function Valid(ByRef formVm As IrsForm1099GVM) As Dictionary(Of String, String)
        ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

    Public Function ValidForm(ByRef formVm As IrsForm1099GVM) As Dictionary(Of String, String)
        ' Boxes 1 to 9 pass IsCorrected as the helper's third argument, while the state
        ' withholding boxes always pass False.
        formVm.AmtUnemployment = CheckAmtField(formVm.AmtUnemployment, "BOX1", formVm.IsCorrected)
        formVm.AmtStateRefunds = CheckAmtField(formVm.AmtStateRefunds, "BOX2", formVm.IsCorrected)
        formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4", formVm.IsCorrected)
        formVm.AmtRTAA = CheckAmtField(formVm.AmtRTAA, "BOX5", formVm.IsCorrected)
        formVm.AmtGrants = CheckAmtField(formVm.AmtGrants, "BOX6", formVm.IsCorrected)
        formVm.AmtAgriculture = CheckAmtField(formVm.AmtAgriculture, "BOX7", formVm.IsCorrected)
        formVm.AmtMarketGain = CheckAmtField(formVm.AmtMarketGain, "BOX9", formVm.IsCorrected)
        formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "BOX11_1", False)
        formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "BOX11_2", False)
        formVm.StateIDNo1 = CheckStateField(formVm.StateIDNo1, "BOX10B_1")
        formVm.StateIDNo2 = CheckStateField(formVm.StateIDNo2, "BOX10B_2")

        ' This suffix reaches only the "at least one amount" message below.
        Dim isCorrectedMessage As String = String.Empty
        If formVm.IsCorrected = True Then
            isCorrectedMessage = " or all amounts should be zero"
        End If
        ' Both counts are read from the model as given, and any positive value adds an error keyed
        ' to BOX1. Their labels differ, so both errors can appear together.
        If formVm.ExsitingCount > 0 Then
            RetErrors.Add("Validation fullname Valid" & "|" & "BOX1", "This recipient has an existing data for this form type in record.")
        End If
        If formVm.RowinExcelCount > 0 Then
            RetErrors.Add("Validation fullname Invalid" & "|" & "BOX1", "Duplicate entry for the same person.")
        End If
        ' Same GetState lookup as the other validators: a nonblank state whose lookup returned no
        ' rows is reported under its BOX10A slot.
        Dim prmStateArray(1) As SqlParameter
        prmStateArray(0) = New SqlParameter("@StateCode", formVm.State1.ToUpper())
        Dim DS As DataSet = ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", prmStateArray)


        Dim prmStateArray2(1) As SqlParameter
        prmStateArray2(0) = New SqlParameter("@StateCode", formVm.State2.ToUpper())
        Dim DS2 As DataSet = ExecuteDataset(System.Configuration.ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), CommandType.StoredProcedure, "GetState", prmStateArray2)

        If Not (DS.Tables(0) Is Nothing And DS2.Tables(0) Is Nothing) Then
            If DS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                RetErrors.Add("Valid State" & "|" & "BOX10A_1", "State '" & formVm.State1 & "' is invalid.")
            End If

            If DS2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                RetErrors.Add("Valid State" & "|" & "BOX10A_2", "State '" & formVm.State2 & "' is invalid.")
            End If
        End If

        ' The first branch catches all-blank amounts. On forms that are not corrected, the second treats
        ' amounts that sum to zero as none entered. For example, 100 in Box 1 and -100 in Box 2 sum to 0 and are rejected.
        If (String.IsNullOrEmpty(formVm.AmtUnemployment) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtStateRefunds) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtFederalTax) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtRTAA) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtGrants) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtAgriculture) = True) AndAlso (String.IsNullOrEmpty(formVm.AmtMarketGain) = True) Then
            RetErrors.Add("Validation Amounts" & "|" & "BOX1", "Please enter at least one amount in Boxes:1,2,4,5,6,7,9" + isCorrectedMessage + ".")
        ElseIf formVm.IsCorrected <> True AndAlso Val(formVm.AmtUnemployment) + Val(formVm.AmtStateRefunds) + Val(formVm.AmtFederalTax) + Val(formVm.AmtRTAA) + Val(formVm.AmtGrants) + Val(formVm.AmtAgriculture) + Val(formVm.AmtMarketGain) = 0 Then
            RetErrors.Add("Validation Amounts" & "|" & "BOX1", "Please enter at least one amount in Boxes:1,2,4,5,6,7,9" + isCorrectedMessage + ".")
        End If
        Try
            ' Integer.Parse throws on text such as "20x7", and the catch turns that into the Box 3
            ' invalid message. A number above 2017 or below the base BeginningYear gets the range
            ' message instead, so "2018" is always rejected.
            If Not String.IsNullOrEmpty(formVm.Box2TaxYear) Then
                If Integer.Parse(formVm.Box2TaxYear) > 2017 Or Integer.Parse(formVm.Box2TaxYear) < BeginningYear Then
                    RetErrors.Add("Validation Box 3" & "|" & "BOX3", "Please enter a correct year in Box3.")
                End If
            End If
        Catch ex As Exception
            RetErrors.Add("Validation Box 3" & "|" & "BOX3", "Box 3 is invaild.")
        End Try

        Return RetErrors
    End Function
    ''' <summary>
    ''' Import path: runs the recipient and form checks only.
    ''' </summary>
    Public Function ValidImport(ByRef formVm As IrsForm1099GVM) As Dictionary(Of String, String)
        ValidRecipient(formVm.CurrRecipientVm, Nothing)
        ValidForm(formVm)
        Return RetErrors
    End Function

End Class
