' Validates a 1099-LTC view model and records failures in RetErrors under "rule|field" keys. Valid
' runs payer, recipient and form checks in that order, and ValidImport skips the payer. ValidForm
' first passes the benefit amounts and the insured name, street and city through the field
' checkers. It then requires Box 1 or Box 2 and requires the insured TIN outright. The insured
' block (TIN, name, street, city, state, ZIP) is treated as all-or-nothing: each filled field
' raises "required" errors for the others. The Date Certified format and range checks and the Box
' 3 and Box 5 checkbox rules come last.
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.Utilities

Namespace Validation
    Public Class Validator1099Ltc
        Inherits ValidatorBase

        Public Function Valid(ByRef formVm As IrsForm1099LtcVm) As Dictionary(Of String, String)
            ValidPayer(formVm.CurrRecipientVm.ParentFilerVm, Nothing)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function

        ''' <summary>
        ''' Declared without an As clause, so it returns RetErrors typed as Object. Valid and
        ''' ValidImport ignore this return value and return RetErrors directly.
        ''' </summary>
        Public Function ValidForm(ByRef formVm As IrsForm1099LtcVm)

            ' Amount validations
            formVm.AmtGrossBenefits = CheckAmtField(formVm.AmtGrossBenefits, "BOX1", formVm.IsCorrected, "")
            formVm.AmtDeathBenefits = CheckAmtField(formVm.AmtDeathBenefits, "BOX2", formVm.IsCorrected, "")

            ' String fields
            formVm.InsuredName1 = CheckStringField(formVm.InsuredName1, "INSURED_NAME1")
            ' The name, street and city values are replaced by the checker results before the
            ' required-field tests below read them.
            formVm.InsuredName2 = CheckStringField(formVm.InsuredName2, "INSURED_NAME2")
            formVm.InsuredAddress1 = CheckStringField(formVm.InsuredAddress1, "INSURED_ADDRESS1")
            formVm.InsuredCity = CheckCityField(formVm.InsuredCity, "INSURED_CITY")

            ' Correction show corrected amount Box 1
            Dim errorMessage = String.Empty
            ' Corrected forms get wording that allows $0, since a typed zero is non-empty and
            ' satisfies the Box 1 or 2 test.
            If formVm.IsCorrected Then
                errorMessage = "Please provide an amount in box 1 or 2. You can enter $0 for an amount."
            End If


            ' The Date Certified bounds come from FirstDayOf1900 and LastDayOfTheYear, read by
            ' Date.Parse under the current culture.
            Dim dateCertifiedParsed As Date
            Dim lowestDate As Date = Date.Parse(FirstDayOf1900)
            Dim highestDate As Date = Date.Parse(LastDayOfTheYear)

            ' Box 1 or Box 2 is required
            If String.IsNullOrEmpty(formVm.AmtGrossBenefits) And
            String.IsNullOrEmpty(formVm.AmtDeathBenefits) Then
                ' Both boxes empty yields one error on the BOX1 key, with wording chosen by
                ' IsCorrected.
                If formVm.IsCorrected = False Then
                    RetErrors.Add("Validation Box 1|BOX1", "Please provide an amount in Box 1 or 2.")
                Else
                    RetErrors.Add("Validation Box 1|BOX1", errorMessage)
                End If
            End If


            ' Validate InsuredTaxId(insured tin) is required.
            If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                ' Indexer assignment overwrites an existing entry instead of throwing. That is why
                ' the repeated required checks below can write the same keys without failing.
                RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                    "INSURED'S taxpayer ID. no. is required."
            End If

            ' If any Insured fields, must validate rest of Form Recipient fields
            ' for each section of Insured fields are filled in (TIN, name, Address1, address2(2A: city, state, ZIP)--each need city, state and zip)
            If Not String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                ' This branch runs only when the TIN is non-empty, so the required-TIN entry above
                ' was not written. Within this method, Add therefore cannot meet a duplicate key
                ' here.
                If Not ValidationTaxId.IsValidTaxId(formVm.InsuredTaxId, True, False) Then
                    RetErrors.Add("Validation InsuredTaxId|INSURED_TIN",
                         "INSURED'S taxpayer ID. no. is invalid.")
                End If
                ' Validate and add error messages for
                ' InsuredName1, InsuredAddress1 and InsuredAddress2, which has InsuredCity, InsuredState and InsuredZip
                If String.IsNullOrEmpty(formVm.InsuredName1) Then
                    RetErrors("Validation InsuredName|INSURED_NAME1") =
                         "INSURED'S name is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                    RetErrors("Validation InsuredAddress1|INSURED_ADDRESS1") =
                         "INSURED'S street address is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredCity) Then
                    RetErrors("Validation InsuredAddress2|INSURED_CITY") =
                         "INSURED'S City, is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredState) Then
                    RetErrors("Validation InsuredAddress2|INSURED_STATE") =
                         "INSURED'S state is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredZip) Then
                    RetErrors("Validation InsuredAddress2|INSURED_ZIPCODE") =
                         "INSURED'S ZIP is required."
                End If
            End If


            ' If any of the Recipient fields, must validate rest of Form Recipient fields
            ' for each section of Recipient fields are filled in.  First check is of recipient name field
            If Not String.IsNullOrEmpty(formVm.InsuredName1) _
            OrElse Not String.IsNullOrEmpty(formVm.InsuredName2) Then

                ' Validate InsuredTaxId(insured tin) is required.
                If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                    ' This block opens when either name line is filled, but it never asks for
                    ' InsuredName1. Example: only InsuredName2 filled yields TIN, street, city,
                    ' state and ZIP errors, and no name error, because no other block fires.
                    RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                        "INSURED'S taxpayer ID. no. is required."
                End If

                ' Validate and add error messages for
                ' InsuredAddress1 and InsuredAddress2, which has InsuredCity, InsuredState and InsuredZip
                If String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                    RetErrors("Validation InsuredAddress1|INSURED_ADDRESS1") =
                         "INSURED'S street address is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredCity) Then
                    RetErrors("Validation InsuredAddress2|INSURED_CITY") =
                         "INSURED'S City, is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredState) Then
                    RetErrors("Validation InsuredAddress2|INSURED_STATE") =
                         "INSURED'S state is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredZip) Then
                    RetErrors("Validation InsuredAddress2|INSURED_ZIPCODE") =
                         "INSURED'S ZIP is required."
                End If
            End If

            If Not String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                ' Validate InsuredTaxId(insured tin) is required.
                If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                    RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                        "INSURED'S taxpayer ID. no. is required."
                End If

                ' Validate and add error messages for
                ' InsuredName1 and InsuredAddress2, which has InsuredCity, InsuredState and InsuredZip
                If String.IsNullOrEmpty(formVm.InsuredName1) Then
                    RetErrors("Validation InsuredName|INSURED_NAME1") =
                         "INSURED'S name is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredCity) Then
                    RetErrors("Validation InsuredAddress2|INSURED_CITY") =
                         "INSURED'S City, is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredState) Then
                    RetErrors("Validation InsuredAddress2|INSURED_STATE") =
                         "INSURED'S state is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredZip) Then
                    RetErrors("Validation InsuredAddress2|INSURED_ZIPCODE") =
                         "INSURED'S ZIP is required."
                End If
            End If

            ' The city, state and ZIP blocks repeat this pattern. Example: entering only ZIP
            ' "12345" yields TIN, name, street, city and state errors. Each key is written once,
            ' even though several blocks touch it.
            If Not String.IsNullOrEmpty(formVm.InsuredCity) Then
                ' Validate InsuredTaxId(insured tin) is required.
                If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                    RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                        "INSURED'S taxpayer ID. no. is required."
                End If

                ' Validate and add error messages for
                ' InsuredName1 and InsuredAddress1, which InsuredState and InsuredZip
                If String.IsNullOrEmpty(formVm.InsuredName1) Then
                    RetErrors("Validation InsuredName|INSURED_NAME1") =
                         "INSURED'S name is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                    RetErrors("Validation InsuredAddress1|INSURED_ADDRESS1") =
                         "INSURED'S street address is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredState) Then
                    RetErrors("Validation InsuredAddress2|INSURED_STATE") =
                         "INSURED'S state is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredZip) Then
                    RetErrors("Validation InsuredAddress2|INSURED_ZIPCODE") =
                         "INSURED'S ZIP is required."
                End If
            End If


            If Not String.IsNullOrEmpty(formVm.InsuredState) Then
                ' Validate InsuredTaxId(insured tin) is required.
                If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                    RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                        "INSURED'S taxpayer ID. no. is required."
                End If

                ' Validate and add error messages for
                ' InsuredName1 and InsuredAddress1, which InsuredCity, and InsuredState
                If String.IsNullOrEmpty(formVm.InsuredName1) Then
                    RetErrors("Validation InsuredName|INSURED_NAME1") =
                         "INSURED'S name is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                    RetErrors("Validation InsuredAddress1|INSURED_ADDRESS1") =
                         "INSURED'S street address is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredCity) Then
                    RetErrors("Validation InsuredAddress2|INSURED_CITY") =
                         "INSURED'S City, is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredZip) Then
                    RetErrors("Validation InsuredAddress2|INSURED_ZIPCODE") =
                         "INSURED'S ZIP is required."
                End If
            End If


            If Not String.IsNullOrEmpty(formVm.InsuredZip) Then
                ' Validate InsuredTaxId(insured tin) is required.
                If String.IsNullOrEmpty(formVm.InsuredTaxId) Then
                    RetErrors("Validation InsuredTaxId|INSURED_TIN") =
                        "INSURED'S taxpayer ID. no. is required."
                End If

                ' Validate and add error messages for
                ' InsuredName1 and InsuredAddress1, which InsuredCity, and InsuredState
                If String.IsNullOrEmpty(formVm.InsuredName1) Then
                    RetErrors("Validation InsuredName|INSURED_NAME1") =
                         "INSURED'S name is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredAddress1) Then
                    RetErrors("Validation InsuredAddress1|INSURED_ADDRESS1") =
                         "INSURED'S street address is required."
                End If
                If String.IsNullOrEmpty(formVm.InsuredCity) Then
                    RetErrors("Validation InsuredAddress2|INSURED_CITY") =
                         "INSURED'S City, is required."
                End If

                If String.IsNullOrEmpty(formVm.InsuredState) Then
                    RetErrors("Validation InsuredAddress2|INSURED_STATE") =
                         "INSURED'S state is required."
                End If
            End If

            'Check for empty DateCertified.
            If formVm.DateCertified.Trim().Length = 10 Or
                formVm.DateCertified.Trim().Length = 8 Or
                formVm.DateCertified.Trim().Length = 9 Or
                formVm.DateCertified.Trim().Length = 0 Then
                ' Reached only when the trimmed Date Certified has 0, 8, 9 or 10 characters, which
                ' covers "1/1/2020", "01/1/2020" and "01/01/2020". DateCertified must not be
                ' Nothing because Trim is called on it. Whitespace-only text trims to length 0 but
                ' is not empty, so it reaches TryParse, fails, and gets the format error.
                If Not String.IsNullOrEmpty(formVm.DateCertified) Then
                    'Check for valid date. Date should be past 1/1/1900 and less or equal to current year.
                    If Not Date.TryParse(formVm.DateCertified, dateCertifiedParsed) Then
                        ' TryParse reads the text under the current culture, so the accepted day
                        ' and month order follows that culture.
                        RetErrors.Add("Validation DateCertified format|DATE_CERTIFIED",
                                         "Invalid date format for Date Certified")
                    ElseIf DateTime.Compare(dateCertifiedParsed, lowestDate) < 0 Then
                        ' A date equal to the lower bound passes, because only Compare results
                        ' below 0 are rejected.
                        RetErrors.Add("Validation DateCertified format|DATE_CERTIFIED",
                                         "Date Certified must be after 01/01/1900.")
                    ElseIf Date.Compare(dateCertifiedParsed, highestDate) > 0 Then
                        ' Any date after the parsed upper bound is rejected.
                        RetErrors.Add("Validation DateCertified format|DATE_CERTIFIED",
                                         "Date Certified cannot be greater than current year.")
                    End If
                End If
            Else
                ' Any other trimmed length, for example "1/1/20" at 6 characters, is rejected
                ' without any parse attempt.
                RetErrors.Add("Validation DateCertified format|DATE_CERTIFIED",
                                        "Invalid date format for Date Certified.")
            End If

            ' check if one of the Box 3 checkbox is entered and then Date Certified is required, otherwise error
            If formVm.IsPerDiem AndAlso formVm.IsReimbursed Then
                ' Box 3 allows at most one of Per Diem and Reimbursed to be checked.
                RetErrors.Add("Validation PerDiem|BOX3_PERDIEM",
                                    "Check either Per Diem or Reimbursed amount, not both.")
            End If

            If formVm.IsChronically OrElse formVm.IsTerminally Then
                If String.IsNullOrEmpty(formVm.DateCertified) Then
                    ' This Add cannot collide with the date errors above. It runs only for an
                    ' empty Date Certified, which passes the length gate and skips parsing, so no
                    ' DATE_CERTIFIED entry was added earlier.
                    RetErrors.Add("Validation DateCertified format|DATE_CERTIFIED",
                                        "Date Certified is required when either Chronically Ill or Terminally Ill in Box 5 is checked.")
                End If
            End If


            ' Returns the same shared dictionary that Valid and ValidImport return.
            Return RetErrors
        End Function

        ''' <summary>
        ''' Recipient and form checks only, with no payer check.
        ''' </summary>
        Public Function ValidImport(ByRef formVm As IrsForm1099LtcVm) As Dictionary(Of String, String)
            ValidRecipient(formVm.CurrRecipientVm, Nothing)
            ValidForm(formVm)
            Return RetErrors
        End Function
    End Class
End Namespace
