' Validates a 1099-G view model and collects failures in RetErrors, keyed as "rule|field" with the
' user message as the value. Valid runs payer, recipient and form checks in that order, and
' ValidImport leaves out the payer check. ValidForm first writes each amount and state ID back
' through CheckAmtField and CheckStateField. It then looks up both state codes with the
' QueryBuilder.GetState query over SQLite. Separate required-amount and state-completeness rules
' follow for corrected and original forms, and the tax year is range-checked last.
Imports System.Configuration
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.Utilities

Namespace Validation
    Public Class Validator1099G
        Inherits ValidatorBase

        ''' <summary>
        ''' Returns RetErrors after all three checks have run, so the result holds whatever each of
        ''' them recorded, not only the form errors.
        ''' </summary>
        Public Function Valid(ByRef formVm As IrsForm1099GVm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        ''' <summary>
        ''' Each amount and state ID is replaced by the checker's result, so the view model changes
        ''' as validation runs. The rule checks below read those updated values.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm1099GVm) As Dictionary(Of String, String)

            formVm.AmtUnemployment = CheckAmtField(formVm.AmtUnemployment,
                "BOX1", formVm.IsCorrected, "")
            formVm.AmtStateRefunds = CheckAmtField(formVm.AmtStateRefunds,
                "BOX2", formVm.IsCorrected, "")
            formVm.AmtFederalTax = CheckAmtField(formVm.AmtFederalTax,
                "BOX4", formVm.IsCorrected, "")
            formVm.AmtRtaa = CheckAmtField(formVm.AmtRtaa,
                "BOX5", formVm.IsCorrected, "")
            formVm.AmtGrants = CheckAmtField(formVm.AmtGrants,
                "BOX6", formVm.IsCorrected, "")
            formVm.AmtAgriculture = CheckAmtField(formVm.AmtAgriculture,
                "BOX7", formVm.IsCorrected, "")
            formVm.AmtMarketGain = CheckAmtField(formVm.AmtMarketGain,
                "BOX9", formVm.IsCorrected, "")
            formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1,
                "BOX11_1", formVm.IsCorrected, "")
            formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2,
                "BOX11_2", formVm.IsCorrected, "")
            formVm.StateIdNo1 = CheckStateField(formVm.StateIdNo1, "BOX10B_1")
            formVm.StateIdNo2 = CheckStateField(formVm.StateIdNo2, "BOX10B_2")

            ' Correction show corrected amount Box 1
            Dim errorMessage As String = String.Empty
            ' Only corrected forms get this suffix. In corrected mode a typed 0 is non-empty and
            ' so counts as an entry.
            If formVm.IsCorrected Then
                errorMessage = ". You can enter $0 for an amount."
            End If

            Dim Params(1) As SQLite.SQLiteParameter

            ' State1 and State2 must not be Nothing, because ToUpper is called on them. An empty
            ' code still runs the query but is skipped by the invalid-state test.
            Params(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State1.ToUpper)
            Dim dsState As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString,
                                                                                        QueryBuilder.GetState, Params)

            Dim Params2(1) As SQLite.SQLiteParameter
            Params2(0) = New SQLite.SQLiteParameter("@StateCode", formVm.State2.ToUpper)
            Dim dsState2 As DataSet = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString,
                                                                                        QueryBuilder.GetState, Params2)

            ' The state checks are skipped only when neither lookup returned a table. An empty
            ' table means the code was not found.
            If Not (dsState.Tables(0) Is Nothing And dsState2.Tables(0) Is Nothing) Then

                ' Example: State1 "ZZ" with no matching row adds "Valid State|BOX10A_1". An empty
                ' State1 also matches no row but is excluded by the IsNullOrEmpty test.
                If dsState.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State1) Then
                    RetErrors.Add("Valid State|BOX10A_1",
                                   "State '" + formVm.State1 + "' is invalid.")
                End If

                If dsState2.Tables(0).Rows.Count < 1 And Not String.IsNullOrEmpty(formVm.State2) Then
                    RetErrors.Add("Valid State|BOX10A_2",
                                   "State '" + formVm.State2 + "' is invalid.")
                End If
            End If

            If formVm.IsCorrected Then
                ' Corrected forms need at least one of Boxes 1, 2, 5, 6, 7 or 9 to be non-empty.
                ' Box 4 withholding does not count.
                If String.IsNullOrEmpty(formVm.AmtUnemployment) _
                AndAlso String.IsNullOrEmpty(formVm.AmtStateRefunds) _
                AndAlso String.IsNullOrEmpty(formVm.AmtRtaa) _
                AndAlso String.IsNullOrEmpty(formVm.AmtGrants) _
                AndAlso String.IsNullOrEmpty(formVm.AmtAgriculture) _
                AndAlso String.IsNullOrEmpty(formVm.AmtMarketGain) Then
                    RetErrors.Add("Validation Amounts|BOX1",
                        "Please enter an amount in one of the following Boxes 1, 2, 5, 6, 7, or 9" + errorMessage)
                End If

                ' On corrected forms, Box 11 demands Boxes 10a and 10b only when its value passes
                ' IsValidIrsAmount and is non-empty.
                If (ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld1) _
                    AndAlso (Not String.IsNullOrEmpty(formVm.StateTaxWithheld1))) _
                       AndAlso ((String.IsNullOrWhiteSpace(formVm.State1)) Or (String.IsNullOrWhiteSpace(formVm.StateIdNo1))) Then
                    RetErrors.Add("Valid not full state information|BOX10B_1",
                                  "You have an amount in Box 11. You must complete Boxes 10a, 10b.")
                End If
                If (ValidationList.IsValidIrsAmount(formVm.StateTaxWithheld2) _
                    AndAlso (Not String.IsNullOrEmpty(formVm.StateTaxWithheld2))) _
                       AndAlso ((String.IsNullOrWhiteSpace(formVm.State2)) Or (String.IsNullOrWhiteSpace(formVm.StateIdNo2))) Then
                    RetErrors.Add("Valid not full state information|BOX10B_2",
                                  "You have an amount in Box 11. You must complete Boxes 10a, 10b.")
                End If
            Else
                ' Original forms fail either when all six boxes are empty or, through ElseIf, when
                ' their Val sum is zero. The ElseIf means only one Add runs, so the shared key is
                ' never added twice.
                If String.IsNullOrEmpty(formVm.AmtUnemployment) _
                AndAlso String.IsNullOrEmpty(formVm.AmtStateRefunds) _
                AndAlso String.IsNullOrEmpty(formVm.AmtRtaa) _
                AndAlso String.IsNullOrEmpty(formVm.AmtGrants) _
                AndAlso String.IsNullOrEmpty(formVm.AmtAgriculture) _
                AndAlso String.IsNullOrEmpty(formVm.AmtMarketGain) Then
                    RetErrors.Add("Validation Amounts|BOX1",
                        "Please enter an amount in one of the following Boxes 1, 2, 5, 6, 7, or 9.")
                ElseIf (Val(formVm.AmtUnemployment) _
                                + Val(formVm.AmtStateRefunds) _
                               + Val(formVm.AmtRtaa) _
                               + Val(formVm.AmtGrants) _
                              + Val(formVm.AmtAgriculture) _
                              + Val(formVm.AmtMarketGain) = 0.0) Then
                    RetErrors.Add("Validation Amounts|BOX1",
                       "Please enter an amount in one of the following Boxes 1, 2, 5, 6, 7, or 9.")
                End If

                ' On an original form any non-blank Box 11 value, numeric or not, requires both
                ' the state and the state ID.
                If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1)) AndAlso ((String.IsNullOrWhiteSpace(formVm.State1)) Or (String.IsNullOrWhiteSpace(formVm.StateIdNo1))) Then
                    RetErrors.Add("Valid not full state information|BOX10B_1",
                                  "You have an amount in Box 11. You must complete Boxes 10a, 10b.")
                End If

                If (Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2)) AndAlso ((String.IsNullOrWhiteSpace(formVm.State2)) Or (String.IsNullOrWhiteSpace(formVm.StateIdNo2))) Then
                    RetErrors.Add("Valid not full state information|BOX10B_2",
                                  "You have an amount in Box 11. You must complete Boxes 10a, 10b.")

                End If
            End If

            ' Check Year
            Try
                ' Box2TaxYear is reported under the BOX3 key. A blank year is accepted. Otherwise
                ' it must lie between BeginningYear and BaseVm.SoftwareTaxYear, both inclusive.
                If (Not String.IsNullOrEmpty(formVm.Box2TaxYear)) Then
                    If (Int32.Parse(formVm.Box2TaxYear) > BaseVm.SoftwareTaxYear) Or
                        (Int32.Parse(formVm.Box2TaxYear) < BeginningYear) Then
                        RetErrors.Add("Validation Box 3|BOX3",
                                "The year in Box 3 is incorrect.")
                    End If
                End If
            Catch ex As Exception
                ' Int32.Parse throws on text such as "20x4" or on a number beyond the Int32 range.
                ' That case gets this message instead of the range message.
                RetErrors.Add("Validation Box 3|BOX3",
                                "Box 3 is invaild.")
            End Try

            Return RetErrors

        End Function
        ''' <summary>
        ''' Recipient and form checks only, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099GVm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
