' Checks a 1099-OID form view model and collects its errors in RetErrors, the collection inherited
' from ValidatorBase that every public method returns. Valid runs the payer, recipient and form
' checks in turn. ValidImport skips the payer check. ValidForm first passes each box through the
' base Check* helpers and writes each result back into the field. It then looks up both state
' codes through the GetState stored procedure and applies rules that span several boxes.
Imports System.Configuration
Imports LanraNix.Utilities

Namespace Validation.FormValidation
    Public Class Form1099OidValidator
        Inherits ValidatorBase

        ''' <summary>
        ''' All three steps add to the one RetErrors that is returned, so an error from any of them
        ''' appears in the result.
        ''' </summary>
        Public Function Valid(ByRef formVm As IrsForm1099oidVM) As Generic.Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099oidVM)

            ' Each Check* call returns the value that is stored back into the field, so the state,
            ' amount and description tests below see the checked values rather than the raw input.
            ' The second argument names the box.
            formVm.AmtOriginalIssue = CheckAmtField(formVm.AmtOriginalIssue, "BOX1")
            formVm.AmtPeriodicInterest = CheckAmtField(formVm.AmtPeriodicInterest, "BOX2")
            formVm.AmtPenalty = CheckAmtField(formVm.AmtPenalty, "BOX3")
            formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax, "BOX4")
            formVm.AmtMaketDiscount = CheckAmtField(formVm.AmtMaketDiscount, "BOX5")
            formVm.AmtAcquisition = CheckAmtField(formVm.AmtAcquisition, "BOX6")
            formVm.AmtUsTreasury = CheckAmtField(formVm.AmtUsTreasury, "BOX8")
            formVm.AmtExpenses = CheckAmtField(formVm.AmtExpenses, "BOX9")
            formVm.AmtBondPremium = CheckAmtField(formVm.AmtBondPremium, "BOX10")
            formVm.AmtExemptOID = CheckAmtField(formVm.AmtExemptOID, "BOX11")
            formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "BOX14_1")
            formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "BOX14_2")
            formVm.StateIDNo1 = CheckStateField(formVm.StateIDNo1, "BOX13_1")
            formVm.StateIDNo2 = CheckStateField(formVm.StateIDNo2, "BOX13_2")
            formVm.Description1 = CheckStringField(formVm.Description1, "BOX7_1")
            formVm.Description2 = CheckStringField(formVm.Description2, "BOX7_2")

            ' strmsg only changes the wording of the box 1/2/8 message for corrected forms. The
            ' test itself is the same for corrected and original forms.
            Dim strmsg As String = String.Empty
            If formVm.IsCorrected Then
                strmsg = " or all amounts should be zero"
            End If

            Dim State1DS, State2DS As DataSet
            Dim StateCodeParam(1) As SqlClient.SqlParameter
            ' State1 and State2 must not be Nothing, because ToUpper is called before any blank
            ' check. A blank code is still sent to GetState, and the IsNullOrEmpty tests below
            ' ignore its result.
            StateCodeParam(0) = New SqlClient.SqlParameter("@StateCode", formVm.State1.ToUpper)
            State1DS = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, CommandType.StoredProcedure, "GetState", StateCodeParam)

            ' ReDim replaces the array with a new one that has the same two slots, so the second
            ' lookup builds its own parameter list. Only slot 0 is filled.
            ReDim StateCodeParam(1)
            StateCodeParam(0) = New SqlClient.SqlParameter("@StateCode", formVm.State2.ToUpper)
            State2DS = DBUtils.ExecuteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString, CommandType.StoredProcedure, "GetState", StateCodeParam)

            ' A state is reported invalid only when GetState returns zero rows for it and the code
            ' is not blank. For example, a code with no matching row gives the BOX12_1 error,
            ' while an empty State1 gives none.
            If Not (State1DS.Tables(0) Is Nothing And State2DS.Tables(0) Is Nothing) Then
                If State1DS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                    RetErrors.Add("Valid State|BOX12_1", "State '" & formVm.State1 & "' is invalid.")
                End If
                If State2DS.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                    RetErrors.Add("Valid State|BOX12_2", "State '" & formVm.State2 & "' is invalid.")
                End If
            End If

            ' At least one of boxes 1, 2 and 8 must hold an amount. Whitespace counts as blank
            ' here, and amounts in the other boxes do not satisfy the rule.
            If String.IsNullOrWhiteSpace(formVm.AmtOriginalIssue) And String.IsNullOrWhiteSpace(formVm.AmtPeriodicInterest) And String.IsNullOrWhiteSpace(formVm.AmtUsTreasury) Then
                RetErrors.Add("Valid not full state information|BOX1", "There must be an amount in one of these boxes: 1, 2 or 8" & strmsg & ".")
            End If

            ' A state tax withheld in box 14 needs both the state (box 12) and the payer's state
            ' number (box 13) on the same line. The second line is checked the same way below.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIDNo1)) Then
                RetErrors.Add("Valid not full state information|BOX14_1", "Please enter State in Box 12_1 and Payer's State No. in Box 13_1.")
            End If

            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIDNo2)) Then
                RetErrors.Add("Valid not full state information|BOX14_2", "Please enter State in Box 12_2 and Payer's State No. in Box 13_2.")
            End If

        End Sub

        ''' <summary>
        ''' Import validation checks only the recipient and the form, not the payer.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099oidVM) As Generic.Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors
        End Function
    End Class
End Namespace
