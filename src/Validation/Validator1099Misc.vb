' Validates a 1099-MISC form view model and collects messages in the inherited RetErrors
' dictionary. Each key is a label and a field code such as f7, separated by a pipe. Valid checks
' the payer, the recipient and then the form; ValidImport skips the payer. ValidForm first
' normalizes the amount boxes through CheckAmtField. It then applies rules that differ for
' corrected and uncorrected forms, looks up both state codes in the SQLite database named by the
' TaxSoftwareConnection string, and checks state withholding against state income.
Imports System.Configuration
Imports LanraNix.TaxSoftware.Enums
Imports System.Data.SQLite
Imports LanraNix.Utilities

Namespace Validation

    Public Class Validator1099Misc
        Inherits ValidatorBase

        ''' <summary>
        ''' Runs the payer, recipient and form checks in that order, all writing into the same
        ''' RetErrors, so the returned dictionary holds every message from all three.
        ''' </summary>
        Public Function Valid(ByRef formVm As IrsForm1099MiscVm) As Dictionary(Of String, String)

            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm)
            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors

        End Function

        ''' <summary>
        ''' Most checks use RetErrors.Add, which throws if a key is already present, while a few use
        ''' the indexer, which overwrites; keep that difference in mind when adding rules that share
        ''' a key.
        ''' </summary>
        Public Sub ValidForm(ByRef formVm As IrsForm1099MiscVm)

            ' Each amount is replaced by CheckAmtField's result before any rule reads it, so the
            ' later Val and CheckAmtZero tests see normalized values; the second argument is the
            ' field code used for that box.
            formVm.Rents = CheckAmtField(formVm.Rents, "f1", formVm.IsCorrected)
            formVm.Royalties = CheckAmtField(formVm.Royalties, "f2", formVm.IsCorrected)
            formVm.OtherIncome = CheckAmtField(formVm.OtherIncome, "f3", formVm.IsCorrected)
            formVm.FederalTaxWithheld = CheckAmtField(formVm.FederalTaxWithheld, "f4", formVm.IsCorrected)
            formVm.FishingBoatProceeds = CheckAmtField(formVm.FishingBoatProceeds, "f5", formVm.IsCorrected)
            formVm.PmtMedicalAndHealthCare = CheckAmtField(formVm.PmtMedicalAndHealthCare, "f6", formVm.IsCorrected)
            formVm.NonEmployeeCompensation = CheckAmtField(formVm.NonEmployeeCompensation, "f7", formVm.IsCorrected)
            formVm.PmtSubstituteInLieuOfDivOrInt = CheckAmtField(formVm.PmtSubstituteInLieuOfDivOrInt, "f8", formVm.IsCorrected)
            formVm.CropInsuranceProceeds = CheckAmtField(formVm.CropInsuranceProceeds, "f10", formVm.IsCorrected)
            formVm.PmtExcessGoldenParachute = CheckAmtField(formVm.PmtExcessGoldenParachute, "f13", formVm.IsCorrected)
            formVm.PmtGrossProceedsToAttorney = CheckAmtField(formVm.PmtGrossProceedsToAttorney, "f14", formVm.IsCorrected)

            formVm.Section409ADeferrals = CheckAmtField(formVm.Section409ADeferrals, "f15a", formVm.IsCorrected)
            formVm.Section409AIncome = CheckAmtField(formVm.Section409AIncome, "f15b", formVm.IsCorrected)

            formVm.StateTaxWithheld1 = CheckAmtField(formVm.StateTaxWithheld1, "f16a", formVm.IsCorrected)
            formVm.StateTaxWithheld2 = CheckAmtField(formVm.StateTaxWithheld2, "f16b", formVm.IsCorrected)

            formVm.StateIncome1 = CheckAmtField(formVm.StateIncome1, "f18a", formVm.IsCorrected)
            formVm.StateIncome2 = CheckAmtField(formVm.StateIncome2, "f18b", formVm.IsCorrected)

            Dim errMsg As String

            'Make sure account_no Is entered when Filing requirement is checked
            If formVm.IsFatcaFilingRequirement And String.IsNullOrEmpty(formVm.AccountNumber) Then
                RetErrors.Add("Valid accountNumber|raccountno", "Account Number is required when FATCA is checked.")
            End If

            ' Corrected-form rules: box 4 (federal tax withheld) and the state boxes take no part
            ' in these checks.
            If formVm.IsCorrected Then
                ' This branch is entered only when CheckAmtZero is false for all nine non-box-7
                ' amounts; box 7 is then judged separately depending on whether box 9 is checked.
                If Not ValidationList.CheckAmtZero(formVm.Rents.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.Royalties.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.OtherIncome.Trim) AndAlso
                    Not ValidationList.CheckAmtZero(formVm.FishingBoatProceeds.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.PmtMedicalAndHealthCare.Trim) AndAlso
                    Not ValidationList.CheckAmtZero(formVm.PmtSubstituteInLieuOfDivOrInt.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.CropInsuranceProceeds.Trim) AndAlso
                    Not ValidationList.CheckAmtZero(formVm.PmtExcessGoldenParachute.Trim) AndAlso Not ValidationList.CheckAmtZero(formVm.PmtGrossProceedsToAttorney.Trim) Then

                    If formVm.HasPayerMadeDirectSalesGt5000 = False AndAlso Not ValidationList.CheckAmtZero(formVm.NonEmployeeCompensation.Trim) Then
                        errMsg = "Please enter an amount in corrected box. The corrected amount could be zero."
                        RetErrors.Add("Validation Correction|fCorrect", errMsg)
                    ElseIf formVm.HasPayerMadeDirectSalesGt5000 AndAlso Not ValidationList.CheckAmtZero(formVm.NonEmployeeCompensation.Trim) Then
                        errMsg = "If Box 9 is checked, you must add zero on previously reported boxes."
                        RetErrors.Add("Validation Correction|fCorrect", errMsg)
                    End If
                    ' Box 9 with a box 7 amount strictly between 0 and 5000 is rejected; for
                    ' example 4999.99 fails while 0 and 5000 pass. The indexer is used, so a
                    ' repeat of this f7 message replaces rather than throws.
                    If formVm.HasPayerMadeDirectSalesGt5000 AndAlso Val(formVm.NonEmployeeCompensation) > 0 AndAlso Val(formVm.NonEmployeeCompensation) < 5000 Then
                        RetErrors("Validation Correction|f7") = "You have checked Box 9; Box 7 must be at least $5000."
                    End If

                ElseIf formVm.HasPayerMadeDirectSalesGt5000 AndAlso Val(formVm.NonEmployeeCompensation) > 0 AndAlso Val(formVm.NonEmployeeCompensation) < 5000 Then
                    RetErrors("Validation Correction|f7") = "You have checked Box 9; Box 7 must be at least $5000."
                End If

                ' Any positive amount in the nine other boxes conflicts with box 9 on a corrected
                ' form; Val reads only the leading number, so "1,200" counts as 1.
                If Val(formVm.Rents.Trim) > 0 OrElse Val(formVm.Royalties.Trim) > 0 OrElse Val(formVm.OtherIncome.Trim) > 0 OrElse
                    Val(formVm.FishingBoatProceeds.Trim) > 0 OrElse Val(formVm.PmtMedicalAndHealthCare.Trim) > 0 OrElse
                    Val(formVm.PmtSubstituteInLieuOfDivOrInt.Trim) > 0 OrElse Val(formVm.CropInsuranceProceeds.Trim) > 0 OrElse
                    Val(formVm.PmtExcessGoldenParachute.Trim) > 0 OrElse Val(formVm.PmtGrossProceedsToAttorney.Trim) > 0 Then
                    If formVm.HasPayerMadeDirectSalesGt5000 Then
                        If Val(formVm.NonEmployeeCompensation) > 0 AndAlso Val(formVm.NonEmployeeCompensation) < 5000 Then
                            RetErrors("Validation Correction|f7") = "If Box 9 is checked, Box 7 must be $5,000.00 or more."
                        End If
                        ' Unlike the f7 message, this uses Add under the same fCorrect key that
                        ' the branch above may already have filled.
                        errMsg = "If Box 9 is checked, you must have zero on previously reported boxes."
                        RetErrors.Add("Validation Correction|fCorrect", errMsg)
                    End If
                End If
                ' In corrected mode the 409A rule is skipped when box 7 is empty; for example, 15b
                ' "1200" against box 7 "1000" fails, but 15b "1200" with box 7 blank passes here.
                If Not String.IsNullOrEmpty(formVm.NonEmployeeCompensation) AndAlso Val(formVm.Section409AIncome) > 0 AndAlso
                   Val(formVm.Section409AIncome) > Val(formVm.NonEmployeeCompensation) Then

                    errMsg = "Box 15b - Section 409A Income cannot be greater than the amount entered in Box 7 - Nonemployee compensation."
                    RetErrors.Add("Valid Section409B|f15b", errMsg)

                End If
            End If

            ' Both state lookups run regardless of whether the codes are filled in, and both use
            ' the same GetState query with the code upper-cased, so "ca" and "CA" match the same
            ' row.
            Dim rowsStateCode1, rowsStateCode2 As DataSet
            Dim sqlParam(1) As SQLiteParameter
            sqlParam(0) = New SQLiteParameter("@StateCode", formVm.StateCode1.ToUpper())
            rowsStateCode1 = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, sqlParam)
            Dim sqlParam2(1) As SQLiteParameter
            sqlParam2(0) = New SQLiteParameter("@StateCode", formVm.StateCode2.ToUpper())
            rowsStateCode2 = DbUtils.ExecuteSqLiteDataset(ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString(), QueryBuilder.GetState, sqlParam2)
            ' A code is reported invalid only if it is non-empty and its query returned zero rows.
            ' The message shows the code as the user typed it, for example "State 'zz' is
            ' invalid." after "ZZ" found nothing.
            If Not (rowsStateCode1.Tables(0) Is Nothing And rowsStateCode2.Tables(0) Is Nothing) AndAlso
               ((rowsStateCode1.Tables(0).Rows.Count < 1) And Not (String.IsNullOrEmpty(formVm.StateCode1))) Then
                RetErrors.Add("Valid State|f17a", $"State '{formVm.StateCode1}' is invalid.")
            End If

            If Not (rowsStateCode1.Tables(0) Is Nothing And rowsStateCode2.Tables(0) Is Nothing) AndAlso
               ((rowsStateCode2.Tables(0).Rows.Count < 1) And Not (String.IsNullOrEmpty(formVm.StateCode2))) Then
                RetErrors.Add("Valid State|f17b", $"State '{formVm.StateCode2}' is invalid.")
            End If
            ' Uncorrected-form rules.
            If Not formVm.IsCorrected Then
                ' Blank means Nothing or whitespace only; box 4 is not in this list, so a form
                ' with only federal tax withheld and box 9 unchecked still gets this error.
                If Not formVm.HasPayerMadeDirectSalesGt5000 And String.IsNullOrWhiteSpace(formVm.Rents) And String.IsNullOrWhiteSpace(formVm.Royalties) And String.IsNullOrWhiteSpace(formVm.OtherIncome) And String.IsNullOrWhiteSpace(formVm.FishingBoatProceeds) And String.IsNullOrWhiteSpace(formVm.PmtMedicalAndHealthCare) And String.IsNullOrWhiteSpace(formVm.NonEmployeeCompensation) And String.IsNullOrWhiteSpace(formVm.PmtSubstituteInLieuOfDivOrInt) And String.IsNullOrWhiteSpace(formVm.CropInsuranceProceeds) And String.IsNullOrWhiteSpace(formVm.PmtExcessGoldenParachute) And String.IsNullOrWhiteSpace(formVm.PmtGrossProceedsToAttorney) Then
                    RetErrors.Add("Valid Box 9 unchecked and without an amount entered|f1", "Box 9 is unchecked; you must enter an amount in either Boxes 1, 2, 3, 5, 6, 7, 8, 10, 13, 14.")
                ElseIf formVm.HasPayerMadeDirectSalesGt5000 Then
                    ' With box 9 checked, any positive amount in the nine other boxes is an error;
                    ' the box 7 minimum of 5000 is checked in both paths, under a key separate
                    ' from the corrected-form f7 key.
                    If Val(formVm.Rents) > 0 Or Val(formVm.Royalties) > 0 Or Val(formVm.OtherIncome) > 0 Or Val(formVm.FishingBoatProceeds) > 0 Or Val(formVm.PmtMedicalAndHealthCare) > 0 Or Val(formVm.PmtSubstituteInLieuOfDivOrInt) > 0 Or Val(formVm.CropInsuranceProceeds) > 0 Or Val(formVm.PmtExcessGoldenParachute) > 0 Or Val(formVm.PmtGrossProceedsToAttorney) > 0 Then
                        RetErrors.Add("Valid Box 9 checked and other amount entered|f1", "You have checked Box 9; Boxes 1, 2, 3, 5, 6, 8, 10, 13, 14 must be blank.")
                        If Val(formVm.NonEmployeeCompensation) > 0 AndAlso Val(formVm.NonEmployeeCompensation) < 5000 Then
                            RetErrors.Add("Valid Box 9 checked and with Box 7 entered|f7", "You have checked Box 9; Box 7 must be at least $5000.")
                        End If
                    ElseIf Val(formVm.NonEmployeeCompensation) > 0 AndAlso Val(formVm.NonEmployeeCompensation) < 5000 Then
                        RetErrors.Add("Valid Box 9 checked and with Box 7 entered|f7", "You have checked Box 9; Box 7 must be at least $5000.")
                    End If
                End If

                ' Always make sure the Section 409A income is not more then the non-employee compensation 
                If Val(formVm.Section409AIncome) > 0 AndAlso Val(formVm.Section409AIncome) > Val(formVm.NonEmployeeCompensation) Then
                    ' Here a blank box 7 reads as 0 through Val, so any positive 15b fails, which
                    ' is stricter than the corrected-form rule; the key matches the corrected
                    ' branch, but only one branch runs.
                    RetErrors.Add("Valid Section409B|f15b", "Box 15b - Section 409A Income cannot be greater than the amount entered in Box 7 - Nonemployee compensation.")
                End If
            End If

            ' State 1 rules apply only when box 16a holds non-blank text; an entry there requires
            ' both a payer state number and a state code.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld1) Then
                If (String.IsNullOrWhiteSpace(formVm.StateId1) OrElse String.IsNullOrWhiteSpace(formVm.StateCode1)) Then
                    RetErrors.Add("Valid not full state information|f17aNum", "Please select State and enter Payer's State No. in Box 17a.")
                End If

                If Not String.IsNullOrEmpty(formVm.StateIncome1) Then
                    ' Withholding may equal income but not exceed it; for example, 300 withheld
                    ' against 250 income fails. Income holding only spaces passes the emptiness
                    ' test and reads as 0 through Val.
                    If Val(formVm.StateTaxWithheld1) > Val(formVm.StateIncome1) Then
                        RetErrors.Add("Valid not full state income|f18a", "Amount in Box 16a must be less than or equal to amount in Box 18a.")
                    End If
                Else
                    RetErrors.Add("Valid not full state income|f18a", "There is an amount in Box 16, but no amount in Box 18; You must enter an amount in Box 18.")
                End If
            End If

            ' Same rules for the second state line, using the 16b, 17b and 18b field codes.
            If Not String.IsNullOrWhiteSpace(formVm.StateTaxWithheld2) Then
                If (String.IsNullOrWhiteSpace(formVm.StateId2) OrElse String.IsNullOrWhiteSpace(formVm.StateCode2)) Then
                    ' Uses the indexer where the first state line uses Add, so this message
                    ' overwrites any existing value under the same key.
                    RetErrors("Valid not full state information|f17bNum") = "Please select State and enter Payer's State No. in Box 17b."
                End If
                If Not String.IsNullOrEmpty(formVm.StateIncome2) Then
                    If Val(formVm.StateTaxWithheld2) > Val(formVm.StateIncome2) Then
                        RetErrors.Add("Valid not full state income|f18b", "Amount in Box 16b must be less than or equal to amount in Box 18b.")
                    End If
                Else
                    RetErrors.Add("Valid not full state income|f18b", "There is an amount in Box 16, but no amount in Box 18; You must enter an amount in Box 18.")
                End If
            End If

        End Sub

        ''' <summary>
        ''' Used for imported forms, where payer validation is not run; recipient and form messages
        ''' still accumulate in RetErrors.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099MiscVm) As Dictionary(Of String, String)

            ValidRecipient(formVm.CurrRecipientVm)
            ValidForm(formVm)

            Return RetErrors

        End Function

    End Class

End Namespace
