' Checks a 1099-OID form view model and collects error messages in the RetErrors dictionary
' inherited from ValidatorBase. Valid runs payer, recipient and form checks in that order, while
' ValidImport skips the payer check. Both return RetErrors itself, so messages from every stage
' end up together. ValidForm first passes each amount and text field through the base-class check
' helpers and writes the results back onto the model, so the later presence and cross-field rules
' test the checked values. State codes are looked up in the SQLite database named by the
' TaxSoftwareConnection connection string.
Imports System.Data.SQLite
Imports System.Configuration
Imports LanraNix.Utilities

Namespace Validation
    Public Class Validator1099Oid
        Inherits ValidatorBase


        ''' <summary>
        ''' The model is passed ByRef because ValidForm reassigns its fields. The returned
        ''' dictionary is the RetErrors object itself rather than a copy.
        ''' </summary>
        Public Function Valid(ByRef formVm As IrsForm1099OidVm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        Public Sub ValidForm(ByRef formVm As IrsForm1099OidVm)
            ' Each helper result replaces the field on the model. Field names such as BOX1 are the
            ' same names that appear after the bar in the error keys below, and IsCorrected is
            ' forwarded to the helper unchanged.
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
            formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "BOX13_1")
            formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "BOX13_2")
            'box 7 cusip
            formVm.Description1 = CheckStringField(formVm.Description1, "BOX7_1")
            formVm.Description2 = CheckStringField(formVm.Description2, "BOX7_2")

            ' The text after the bar in each key names the field that the message belongs to.
            ' Dictionary.Add throws if the key is already present.
            If (formVm.IsFatca And String.IsNullOrEmpty(formVm.AccountNumber)) Then
                RetErrors.Add("Valid accountNumber|ACCOUNT_NO", "Account Number is required when FATCA is selected.")
            End If

            'US State
            Dim paramsValidState() As SQLiteParameter = New SQLiteParameter(1) {}
            ' ToUpper requires State1 and State2 to be non-Nothing. The upper-cased code is bound
            ' as @StateCode to the GetState query, and a result table with no rows means the code
            ' is unknown.
            paramsValidState(0) = New SQLiteParameter("@StateCode", formVm.State1.ToUpper())
            Dim validState1 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, paramsValidState)

            Dim paramsValidState2() As SQLiteParameter = New SQLiteParameter(1) {}
            paramsValidState2(0) = New SQLiteParameter("@StateCode", formVm.State2.ToUpper())
            Dim validState2 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, paramsValidState2)
            If Not (validState1.Tables(0) Is Nothing And validState2.Tables(0) Is Nothing) Then
                ' An empty state is never reported, so leaving Box 12 blank is allowed. A
                ' non-empty code whose lookup returns zero rows yields the BOX12_1 or BOX12_2
                ' error.
                If validState1.Tables(0).Rows.Count < 1 And (Not String.IsNullOrEmpty(formVm.State1)) Then
                    RetErrors.Add("Valid State|BOX12_1", "State '" & formVm.State1 & "' is invalid.")
                End If
                If validState2.Tables(0).Rows.Count < 1 And (Not String.IsNullOrEmpty(formVm.State2)) Then
                    RetErrors.Add("Valid State|BOX12_2", "State '" & formVm.State2 & "' is invalid.")
                End If
            End If
            ' At least one of Boxes 1, 2 and 8 must be non-empty after the helper checks. Only the
            ' message text changes with IsCorrected, telling corrected filers that $0 counts.
            If String.IsNullOrEmpty(formVm.AmtOriginalIssue) And String.IsNullOrEmpty(formVm.AmtPeriodicInterest) And String.IsNullOrEmpty(formVm.AmtUsTreasury) Then
                If formVm.IsCorrected Then
                    RetErrors.Add("Validation Box 1|BOX1", "Please enter an amount in one of the following Boxes 1, 2, 8. You can enter $0 as an amount.")
                Else
                    RetErrors.Add("Validation Box 1|BOX1", "Please enter an amount in one of the following Boxes 1, 2, 8.")
                End If
            End If
            ' Withholding in Box 14 needs both a state and a state ID in the same slot.
            ' Whitespace-only values count as missing, so a state with a StateIdNo1 of spaces
            ' still errors.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) AndAlso (String.IsNullOrWhiteSpace(formVm.State1) Or String.IsNullOrWhiteSpace(formVm.StateIdNo1)) Then
                RetErrors.Add("Valid not full state information|BOX14_1", "Please enter State in Box 12_1 and Payer's State Number in Box 13_1.")
            End If
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) AndAlso (String.IsNullOrWhiteSpace(formVm.State2) Or String.IsNullOrWhiteSpace(formVm.StateIdNo2)) Then
                RetErrors.Add("Valid not full state information|BOX14_2", "Please enter State in Box 12_2 and Payer's State Number in Box 13_2.")
            End If

        End Sub

        ''' <summary>
        ''' This is the import path: the payer is not validated, only the recipient and the form.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099OidVm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function


    End Class
End Namespace
