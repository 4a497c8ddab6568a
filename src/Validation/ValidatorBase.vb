' Holds the error dictionary and the shared checks that form validators build on. A derived
' validator calls ValidPayer, ValidRecipient and the field helpers, and each of them adds keyed
' messages to RetErrors; the validator then returns that dictionary. CheckAmtField rewrites a
' value (invalid text kept, zero blanked), while the length helpers only report and hand back
' their input. ValidPayer and ValidRecipient also set IsTaxIdSsn on the object they check. Several
' checks read ExcelUtil results by their leading words.
Imports System.Text.RegularExpressions


Namespace Validation
    Public MustInherit Class ValidatorBase
        Inherits ValidationStateID

        ''' <summary>
        ''' Keys are "label|field" and values are the messages. The dictionary lives as long as the
        ''' validator and is never cleared. Dictionary.Add throws ArgumentException on a key already
        ''' present, so each key can be added once per instance; CheckAmtField is the one helper
        ''' that tests ContainsKey first.
        ''' </summary>
        Protected RetErrors As Dictionary(Of String, String)

        ' Validations Done by all forms goes here
        Protected Sub New()
            RetErrors = New Dictionary(Of String, String)
        End Sub

        ''' <summary>
        ''' Labels messages "Company" for 1095B or 1095C and "Payer" otherwise. employer.TaxId must
        ''' not be Nothing, because the SSN pattern runs on it before the empty test. An empty TaxId
        ''' gives IsTaxIdSsn False plus the EIN-required message.
        ''' </summary>
        Protected Sub ValidPayer(ByRef employer As FilerVm, Optional FormType As String = Nothing)

            Dim employerType As String = "Payer"
            If (FormType = "1095B" Or FormType = "1095C") Then


                employerType = "Company"


            End If


            ' SSN check
            If Regex.IsMatch(employer.TaxId, "\d{3}-\d{2}-\d{4}") Then
                ' The pattern is unanchored, so "123-45-6789", or any text containing that shape,
                ' counts as an SSN; "12-3456789" counts as an EIN. The flag selects both the
                ' isValidTaxId rule and the wording of the invalid-id message.
                employer.IsTaxIdSsn = True
            Else
                employer.IsTaxIdSsn = False
            End If

            If String.IsNullOrWhiteSpace(employer.TaxId) Then

                RetErrors.Add("Validation EmployerEIN", employerType & "'s identification number (EIN) is required.")
            Else
                If Not ValidationTaxId.isValidTaxId(employer.TaxId, employer.IsTaxIdSsn) Then
                    RetErrors.Add("Validation_TaxId", String.Format("The {0} is not valid.", If(employer.IsTaxIdSsn, "Social Security Number", "Payer Id (EIN)")))
                End If
            End If


            If String.IsNullOrWhiteSpace(employer.EntityName1) Then
                RetErrors.Add("Validation EmployerName", employerType & "'s Name is required.")

            End If

            ' The address, city and state tests reject whitespace-only text. The ZIP and phone
            ' tests below use IsNullOrEmpty, so they accept it.
            If String.IsNullOrWhiteSpace(employer.EntityAddress.AddressLines1and2) Then
                RetErrors.Add("Validation EmployerAddress", employerType & "'s Address is required.")

            End If

            If String.IsNullOrWhiteSpace(employer.EntityAddress.City) Then
                RetErrors.Add("Validation EmployerCity", employerType & "'s city is required.")

            End If

            If String.IsNullOrWhiteSpace(employer.EntityAddress.StateOrProvince) Then
                RetErrors.Add("Validation EmployerState", employerType & "'s state is required.")

            End If

            If String.IsNullOrEmpty(employer.EntityAddress.PostalCode) Then
                RetErrors.Add("Validation EmployerZip", employerType & "'s ZIP code is required.")

            End If
            If String.IsNullOrEmpty(employer.Phone.Number) Then
                RetErrors.Add("Validation EmployerPhone", employerType & "'s phone is required.")

            End If
        End Sub

        ''' <summary>
        ''' Labels messages "Employee" for 1095B or 1095C and "Recipient" otherwise. A Nothing
        ''' FormType compares equal to "" in VB, so it takes the general path. Name, address, state
        ''' and TIN strings are read with Trim or Length, so they must be non-null. An empty string
        ''' passes the length limits and is caught by the required checks.
        ''' </summary>
        Protected Sub ValidRecipient(ByRef recipient As RecipientVM,
                    Optional FormType As String = Nothing)
            If Regex.IsMatch(recipient.TaxId, "\d{3}-\d{2}-\d{4}") Then
                recipient.IsTaxIdSsn = True
            Else
                recipient.IsTaxIdSsn = False
            End If

            Dim RecipientType As String = "Recipient"
            If (FormType = "1095B" Or FormType = "1095C") Then


                RecipientType = "Employee"


            End If
            If FormType <> "1095B" Then
                ' A first name or a second entity name is enough; both blank after Trim adds the
                ' error. The DBA rule reuses this key, but the two never both fire: this rule
                ' needs EntityName2 blank, and the DBA rule needs it non-blank.
                If (String.IsNullOrEmpty(recipient.PersonNameFirst.Trim) AndAlso
            String.IsNullOrEmpty(recipient.EntityName2.Trim)) Then
                    ' name 1 and name2 both are  are required-Ar2063
                    RetErrors.Add("Validation EmployeeFirstName|rname1,FIRSTNAME,FIRST NAME", RecipientType & "'s First Name\Alternate Name is required.")

                End If
            End If


            If recipient.PersonNameFirst.Length > 40 Then
                RetErrors.Add("Validation EmployeeFirstNameLen|rname1,FIRSTNAME,FIRST NAME", RecipientType & "'s First Name can not be more than 40 characters.")

            End If

            'rname2
            If LTrim(recipient.EntityName2).Length > 40 Then
                RetErrors.Add("Validation EmployeeCompanyNameLen|CompanyName,NAME2", RecipientType & "'s CompanyName can not be more than 40 characters.")

            End If

            'any of the dba format is invalid - AR2244
            If Not String.IsNullOrWhiteSpace(LTrim(recipient.EntityName2)) AndAlso
                        ((UCase(Left(LTrim(recipient.EntityName2), 4)) = "DBA/" Or
                      UCase(Left(LTrim(recipient.EntityName2), 4)) = "DBA " Or
                           UCase(Left(LTrim(recipient.EntityName2), 4)) = "/DBA")) AndAlso
                                   String.IsNullOrWhiteSpace(recipient.PersonNameFirst) Then

                ' Reached when EntityName2, after leading spaces, starts with "DBA/", "DBA " or
                ' "/DBA" in any case and the first name is blank. An example is "dba Corner Shop"
                ' with no first name.
                RetErrors.Add("Validation EmployeeFirstName|rname1,FIRSTNAME,FIRST NAME", "First name is required while using a DBA name.")

            End If

            If recipient.PersonNameLast.Length > 40 Then
                RetErrors.Add("Validation EmployeeLastNameLen|LastName,LAST NAME", RecipientType & "'s Last Name can not be more than 40 characters.")

            End If

            If recipient.PersonNameMiddle.Length > 1 Then
                RetErrors.Add("Validation EmployeeMiddleNameLen|MiddleName,MIDNAME,MI", RecipientType & "'s Middle Name can not be more than 1 character.")

            End If

            If recipient.PersonNameSuffix.Length > 3 Then
                RetErrors.Add("Validation EmployeePersonNameSuffixLen|Suffix", RecipientType & "'s Suffix Name can not be more than 3 characters.")

            End If

            'rphone
            If Not String.IsNullOrEmpty(recipient.Phone.Number) Then
                If recipient.Phone.Number.Length > 14 Then
                    RetErrors.Add("Validation EmployeePhoneNumberLen|rphone,PHONE", RecipientType & "'s Phone Number can not be more than 14 characters.")

                End If

            End If


            If recipient.EntityAddress.City.Length > 40 Then
                RetErrors.Add("Validation EmployeeCityLen|rcity,CITY", RecipientType & "'s City can not be more than 29 characters.")

            End If

            If recipient.EntityAddress.AddressLine1.Length > 40 Then
                RetErrors.Add("Validation EmployeeAddressLine1Len|raddress1,ADDRESS1,ADDRESS", RecipientType & "'s AddressLine1 can not be more than 40 characters.")

            End If

            If recipient.EntityAddress.AddressLine2.Length > 40 Then
                RetErrors.Add("Validation EmployeeAddressLine2Len|raddress2,ADDRESS2", RecipientType & "'s AddressLine2 can not be more than 40 characters.")

            End If

            '' EntityAddress.
            If String.IsNullOrEmpty(recipient.EntityAddress.AddressLine1) Then

                RetErrors.Add("Validation EmployeeAddress|raddress1,ADDRESS1,ADDRESS", RecipientType & "'s Address is required.")
            End If


            If String.IsNullOrEmpty(recipient.EntityAddress.City) Then
                RetErrors.Add("Validation EmployeeCity|rcity,CITY", RecipientType & "'s city is required.")

            End If

            If String.IsNullOrEmpty(recipient.EntityAddress.CountryCode) Then
                RetErrors.Add("Validation EmployeeCountry|CountryCode", RecipientType & "'s country is invalid.")

            End If
            ' The TIN tests run only when both the FormType argument and recipient.FormType are
            ' Nothing or "1095C"; any other value on either side skips them. The invalid message
            ' says SSN or TIN according to the IsTaxIdSsn flag set at the start.
            If (FormType Is Nothing Or FormType = "1095C") AndAlso (recipient.FormType Is Nothing Or recipient.FormType = "1095C") Then
                If recipient.TaxId.Length > 11 Then
                    RetErrors.Add("Validation EmployeerfinLen|rfin,TIN,SSN,BOX9_SSN", RecipientType & "'s Tax Id can not be more than 11 characters.")

                End If
                If String.IsNullOrEmpty(recipient.TaxId) Then

                    RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", RecipientType & "'s TIN is required.")

                Else
                    If Not ValidationTaxId.isValidTaxId(recipient.TaxId, recipient.IsTaxIdSsn) Then
                        If recipient.IsTaxIdSsn Then
                            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", RecipientType & "'s SSN is invalid.")
                        Else
                            RetErrors.Add("Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", RecipientType & "'s TIN is invalid.")
                        End If
                    End If
                End If
            End If


            ' A result starting "St" means the state is missing. Otherwise a US state must pass
            ' GetCountry, and other countries allow at most 15 characters. Those two rules share a
            ' key but exclude each other by country.
            Dim strValidationResult As String = ExcelUtil.CheckStateName(recipient.EntityAddress.CountryCode, recipient.EntityAddress.StateOrProvince)

            If strValidationResult.Length > 0 AndAlso strValidationResult.Substring(0, 2) = "St" Then
                RetErrors.Add("Validation State invalid|rstate,STATE", RecipientType & "'s State is required.")
            Else
                If (recipient.EntityAddress.CountryCode = "US") And Not recipient.GetCountry(recipient.EntityAddress.StateOrProvince) Then
                    RetErrors.Add("Validation strValidationResultLEn|rstate,STATE", RecipientType & "'s State is not vaild.")

                End If

                If (recipient.EntityAddress.CountryCode <> "US") And recipient.EntityAddress.StateOrProvince.Length > 15 Then
                    RetErrors.Add("Validation strValidationResultLEn|rstate,STATE", RecipientType & "'s State is not vaild.")

                End If

            End If

            ' Only the exact text "Province is required" adds an error; any other result is
            ' ignored.
            strValidationResult = ExcelUtil.CheckProvince(recipient.EntityAddress.CountryCode, recipient.EntityAddress.StateOrProvince)

            If strValidationResult.Length > 0 Then
                If strValidationResult = "Province is required" Then
                    RetErrors.Add("Validation Province invalid|Province", RecipientType & "'s Province is required.")

                End If
            End If
            ' For forms other than 1095B, a CheckZipCode result starting "Zip" marks the ZIP
            ' invalid, and a blank postal code is required. A present code also goes through
            ' CheckPostalCode, where a result starting "Post" marks it invalid.
            If FormType <> "1095B" Then
                strValidationResult = ExcelUtil.CheckZipCode(recipient.EntityAddress.CountryCode, recipient.EntityAddress.PostalCode)

                If strValidationResult.Length > 0 Then
                    If strValidationResult.Substring(0, 3) = "Zip" Then
                        RetErrors.Add("Validation Zip invalid|rzip,ZIP,POSTAL CODE", RecipientType & "'s Zip Code is invalid.")

                    End If
                End If

                If String.IsNullOrWhiteSpace(recipient.EntityAddress.PostalCode) Then
                    '  CHANGING zip to Postal Code but zip should show up if invalid or missing for US.
                    '  if missing and canada then say Postal is required. If invalid for canada, say Postal is invalid 
                    RetErrors.Add("Validation PostalCode invalid|rzip,ZIP,POSTAL CODE", RecipientType & "'s ZIP code is required.")
                Else
                    '  zip validation can be one of two things .. Zip invalid for us or missing. Only canada will get postals
                    '  or this code needs to change ..
                    strValidationResult = ExcelUtil.CheckPostalCode(recipient.EntityAddress.CountryCode, recipient.EntityAddress.PostalCode)

                    If strValidationResult.Length > 0 Then
                        If strValidationResult.Substring(0, 4) = "Post" Then
                            RetErrors.Add("Validation PostalCode invalid|PostalCode", RecipientType & "'s Postal Code is invalid.")

                        End If
                    End If
                End If
            Else
                ' For 1095B, the required test and the ZIP test run independently, and
                ' CheckPostalCode is not used. These keys end in POSTALCODE.
                If String.IsNullOrWhiteSpace(recipient.EntityAddress.PostalCode) Then
                    '  CHANGING zip to Postal Code but zip should show up if invalid or missing for US.
                    '  if missing and canada then say Postal is required. If invalid for canada, say Postal is invalid 
                    RetErrors.Add("Validation PostalCode invalid|POSTALCODE", RecipientType & "'s ZIP code is required.")
                End If
                strValidationResult = ExcelUtil.CheckZipCode(recipient.EntityAddress.CountryCode, recipient.EntityAddress.PostalCode)

                If strValidationResult.Length > 0 Then
                    If strValidationResult.Substring(0, 3) = "Zip" Then
                        RetErrors.Add("Validation Zip invalid|POSTALCODE", RecipientType & "'s Zip Code is invalid.")

                    End If
                End If
            End If

            ' Accepted forms are "(123) 456-7890", "123-456-7890", "1234567890" or empty. The
            ' patterns are anchored, so extra text such as an extension fails. A Nothing number is
            ' skipped, and any exception here is reported as an invalid phone.
            Dim strPhoneField1, strPhoneField2, strPhoneField3 As String

            strPhoneField3 = "^(\d{10})$"
            strPhoneField2 = "^(\d{3}-\d{3}-\d{4})$"
            strPhoneField1 = "^(\(\d{3}\)\s\d{3}-\d{4})$"
            Try
                Dim ValphoneField1 As New Regex(strPhoneField1)

                Dim ValphoneField3 As New Regex(strPhoneField3)
                Dim ValphoneField2 As New Regex(strPhoneField2)

                If Not (recipient.Phone.Number Is Nothing) Then

                    If Not (ValphoneField1.IsMatch(recipient.Phone.Number) Or ValphoneField2.IsMatch(recipient.Phone.Number) Or
                recipient.Phone.Number.Length = 0 Or
                    ValphoneField3.IsMatch(recipient.Phone.Number)) Then

                        RetErrors.Add("Validation_Phone|rphone,PHONE", RecipientType & "'s phone is not valid.")


                    End If
                End If

            Catch ex As Exception
                RetErrors.Add("Validation_Phone|rphone,PHONE", RecipientType & "'s phone is not valid.")


            End Try


        End Sub

        ''' <summary>
        ''' The label drops lowercase "f" and "BOX", so "BOX12b" becomes "12b" and the result is
        ''' compared with "Invalid amount in Box 12b". A match is recorded once per field and the
        ''' original text is returned; any other result replaces the value. A result that parses as
        ''' zero, such as "0.00", is returned as "" unless isAllowZero is True, so callers see zero
        ''' and empty alike. An empty strField records nothing.
        ''' </summary>
        Protected Function CheckAmtField(ByVal strValue As String, ByVal strField As String, Optional isAllowZero As Boolean = False) As String
            Dim strReturn As String = strValue
            Dim strValidationResult As String = ExcelUtil.AmountValid(strValue, strField)

            If strValidationResult = "Invalid amount in Box " & Replace(Replace(strField, "f", ""), "BOX", "") Then
                If Not String.IsNullOrEmpty(strField) AndAlso Not RetErrors.ContainsKey("InValid amount value|" & strField) Then
                    RetErrors.Add("InValid amount value|" & strField, strValidationResult)
                End If
            Else
                strReturn = strValidationResult
            End If
            Try
                Dim tmp As Decimal
                If Decimal.TryParse(strReturn, tmp) AndAlso Convert.ToDecimal(strReturn) = 0 AndAlso Not isAllowZero Then
                    strReturn = ""
                End If
            Catch ex As Exception
                strReturn = ""
            End Try

            Return strReturn
        End Function

        ''' <summary>
        ''' Only lowercase "f" is removed from the label here, so "BOX" stays in it. strValue must
        ''' be non-null.
        ''' </summary>
        Protected Function CheckStringField(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue


            If strValue.Length > 39 Then
                Dim strMsg = "Box " & Replace(strField, "f", "") & " can not be more than 39 characters."

                RetErrors.Add("InValid string value|" & strField, strMsg)
            End If

            Return strReturn
        End Function

        Protected Function CheckStateField(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue
            ' AR 1692 State can be up to 15 .. Used to 29
            If strValue.Length > 15 Then
                Dim strMsg As Object = "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " can not be more than 15 characters."

                RetErrors.Add("InValid state value|" & strField, strMsg)
            End If

            Return strReturn
        End Function

        Protected Function CheckOtherField(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue

            If strValue.Length > 20 Then
                Dim strMsg As Object = "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " can not be more than 20 characters."

                RetErrors.Add("InValid other value|" & strField, strMsg)
            End If

            Return strReturn
        End Function

        Protected Function CheckW2OtherField(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue
            If strValue.Length > 14 Then
                Dim strMsg As Object = "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " can not be more than 14 characters."

                RetErrors.Add("InValid w2other value|" & strField, strMsg)
            End If

            Return strReturn
        End Function

        Protected Function CheckINTField(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue


            If strValue.Length > 8 Then
                Dim strMsg = "Box " & Replace(strField, "f", "") & " can not be more than 8 characters."

                RetErrors.Add("InValid int value|" & strField, strMsg)
            End If

            Return strReturn
        End Function
        ''' <summary>
        ''' IsNumeric is applied to each character, so any digit fails: "Ab3" adds "should have
        ''' alphabets only". The input is returned unchanged either way.
        ''' </summary>
        Protected Function ContainsDigit(ByVal strValue As String, ByVal strField As String) As String

            Dim strReturn As String = strValue


            If strValue.Any(Function(c) IsNumeric(c)) Then
                Dim strMsg As Object = "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " should have alphabets only."

                RetErrors.Add("InValid letter value|" & strField, strMsg)
            End If

            Return strReturn
        End Function

        ' Date bounds, written as the messages show them and read with DateTime.Parse.
        Protected ReadOnly FirstDayOf1800 As String = "1/1/1800"
        Protected ReadOnly FirstDayOf1900 As String = "1/1/1900"
        Protected ReadOnly LastDayOfTheYear As String = "12/31/" & BaseVm.SoftwareTaxYear
        ''' <summary>
        ''' The date a date of birth holds when none was entered.
        ''' </summary>
        Protected ReadOnly DefaultDate As String = "1/1/1900"
        ''' <summary>
        ''' The earliest year accepted in a year box.
        ''' </summary>
        Protected Const BeginningYear As Integer = 1900

        ' Yearly limits for the tax year: the social security wage base and its 6.2% tax, the
        ' household employee threshold and the code FF (QSEHRA, family) limit. The text forms go
        ' into messages.
        Protected Const SocialWagesAmount As Decimal = 184500D
        Protected Const SocialWages As String = "$184,500.00"
        ''' <summary>
        ''' 184,500 × 0.062 = 11,439.
        ''' </summary>
        Protected Const SocialTaxAmount As Decimal = 11439D
        Protected Const SocialTax As String = "$11,439.00"
        Protected Const HouseHoldWageCap As Decimal = 3000D
        Protected Const HouseHoldWageMinimum As Decimal = 3000D
        Protected Const Code12FfAmount As Decimal = 13100D

        ''' <summary>
        ''' Like CheckAmtField without formType: formType ("W2", "1099b", "1099q" or "") names the
        ''' form and does not change the check.
        ''' </summary>
        Protected Function CheckAmtField(ByVal strValue As String, ByVal strField As String, ByVal isAllowZero As Boolean, ByVal formType As String) As String
            Return CheckAmtField(strValue, strField, isAllowZero)
        End Function

        ''' <summary>
        ''' These wrappers fix the limit and kind for CheckLength: city 40, general strings 35, and
        ''' 36 for CheckStringField1099A.
        ''' </summary>
        Protected Function CheckCityField(ByVal strValue As String, ByVal strField As String) As String
            Return CheckLength(strValue, strField, 40, "city")
        End Function

        Protected Function CheckStringField35Chars(ByVal strValue As String, ByVal strField As String) As String
            Return CheckLength(strValue, strField, 35, "string")
        End Function

        Protected Function CheckStringField1099A(ByVal strValue As String, ByVal strField As String) As String
            Return CheckLength(strValue, strField, 36, "string")
        End Function

        Protected Function CheckStringField1099Cap(ByVal strValue As String, ByVal strField As String) As String
            Return CheckLength(strValue, strField, 35, "string")
        End Function

        ''' <summary>
        ''' The rule of the length helpers: a value longer than maxLength adds "Box N can not be
        ''' more than maxLength characters." under "InValid kind value|strField". The value is
        ''' returned unchanged.
        ''' </summary>
        Protected Function CheckLength(ByVal strValue As String, ByVal strField As String, ByVal maxLength As Integer, ByVal kind As String) As String
            ' A Nothing value passes and comes back as Nothing. There is no ContainsKey test, so a
            ' failing field checked twice on one instance throws ArgumentException.
            If strValue IsNot Nothing AndAlso strValue.Length > maxLength Then
                RetErrors.Add("InValid " & kind & " value|" & strField, "Box " & Replace(Replace(strField, "f", ""), "BOX", "") & " can not be more than " & maxLength & " characters.")
            End If
            Return strValue
        End Function

        ''' <summary>
        ''' True for name@domain.tld whose top-level domain is in the list of top-level domains
        ''' (when that list can be read).
        ''' </summary>
        Protected Function ValidateEmail(ByVal email As String) As Boolean
            ' The address is trimmed before matching. The local part allows letters, digits and .
            ' _ % + ' -, and the domain needs at least one dotted label plus a final label of two
            ' or more letters.
            If email Is Nothing OrElse Not Regex.IsMatch(email.Trim(), "^[A-Za-z0-9._%+'-]+@([A-Za-z0-9-]+\.)+[A-Za-z]{2,}$") Then Return False
            ' The top-level domain is the text after the last dot, e.g. "org" for a domain ending
            ' ".org".
            Dim topLevelDomain As String = email.Trim().Substring(email.Trim().LastIndexOf("."c) + 1)
            Dim domains As DataTable
            Try
                domains = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.ChecktopDomainTable()).Tables(0)
            Catch ex As Exception
                ' If the domain table cannot be read, format alone decides.
                Return True
            End Try
            ' An empty table also accepts. Otherwise a row matches when its Domain value, trimmed
            ' and stripped of leading dots, equals the top-level domain ignoring case, so stored
            ' ".org" and "ORG" both match "org".
            Return domains.Rows.Count = 0 OrElse domains.AsEnumerable().Any(
                Function(r) String.Equals(r("Domain").ToString().Trim().TrimStart("."c), topLevelDomain, StringComparison.OrdinalIgnoreCase))
        End Function

        Protected Sub ValidateEmailFormat(ByVal email As String)
            ' The key is fixed, so a second failing call on one instance hits a duplicate key.
            If Not ValidateEmail(email) Then RetErrors.Add("Validation_Email", "The email is not valid.")
        End Sub

        ''' <summary>
        ''' The lkupStateOrProvince rows of the state or province stateCode in country; none when
        ''' the code is unknown there.
        ''' </summary>
        Protected Function ValidStateCode(ByVal country As String, ByVal stateCode As String) As DataTable
            ' Both values are bound as parameters. Tables(0) is the one result set, and zero rows
            ' means the pair is unknown.
            Dim parameters() As System.Data.SQLite.SQLiteParameter = {
                New System.Data.SQLite.SQLiteParameter("@CountryCode", country),
                New System.Data.SQLite.SQLiteParameter("@StateCode", stateCode)}
            Return LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString,
                "SELECT * FROM lkupStateOrProvince WHERE CountryCode = @CountryCode AND StateOrProvinceCode = @StateCode;", parameters).Tables(0)
        End Function

    End Class
End Namespace
