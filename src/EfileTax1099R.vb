' Builds SQL query text for listing 1099-R filers, their recipients and the per-form view rows,
' then turns the rows held in the shared Dt into 1099-R objects and writes them to an Excel file
' for e-filing. The query methods only return strings and never run them. Prepare1099R decrypts
' the TIN columns of Dt in place. Efile1099R then copies Dt into a private DataSet, empties Dt,
' and has GetTaxData map each copied row to an "I_1099_R" object. The result is exported to a temp
' spreadsheet and copied into the e-file folder. Dt and the BPrintError flag are Shared, so every
' instance reads and changes the same table and flag.
Imports System.IO
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports FireFormInterfaces
Imports FireFormInterfaces.FireFormTypes
Imports LanraNix.Utilities.MyMsg
Imports ImportExport
Imports ImportExport.Efile
Imports TaxSoftware

Public Class EfileTax1099R
    Inherits BaseVm
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Working copy rebuilt on each Efile1099R call; GetTaxData reads only its first table, so
    ''' GetTaxData gives correct rows only after Efile1099R has filled it.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared across all instances. Prepare1099R rewrites two columns of it in place, and
    ''' Efile1099R copies it and then clears it, so a second batch starts from an empty table.
    ''' </summary>
    Public Shared Dt As New DataTable
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Cleared by Efile1099R on both its success and failure paths, together with Dt.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Shared failure flag; Efile1099R sets it to True when the export fails, and nothing in this
    ''' class sets it back to False.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Public StrWhere As String = "0"

    Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Keeps the filer view model; the other two constructors leave CurrFilerVm as Nothing.
    ''' </summary>
    Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Sub New()

    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns SQL text without running it. An isEfiled of 0 keeps only forms not yet e-filed, 1
    ''' keeps only e-filed forms, and any other value (for example 2) adds no IsEFile condition, so
    ''' both kinds are listed. The ByRef argument is never changed. On an exception the message is
    ''' shown and Nothing is returned, so callers must allow for a Nothing query.
    ''' </summary>
    Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            ' Lists US filers of entity type C that have at least one uncorrected 1099-R; the
            ' GROUP BY collapses a filer with many recipients or forms to one row. A NULL last name
            ' or entity name is treated as empty, so the display name is still built when a first
            ' name is present.
            Dim strQuery As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099R frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "
            If isEfiled = 0 Then ' If searching Efiled
                strQuery &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strQuery &= " And frm.IsEFile = 1 "
            End If
            ' Grouping on both the id and the computed display name means a filer's many
            ' recipients and forms come back as a single row.
            strQuery &= " GROUP BY f.Id, EntityName1;"

            Return strQuery
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds on the base text from BaseExcelExport.RecipientsByForm, which the appended joins
    ''' expect to already define the aliases r and f. filerId is put into the text as a number, and
    ''' isEfiled filters the same way as in GetFilerByFormType (0, 1, or no filter).
    ''' </summary>
    Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim strQuery As String = BaseExcelExport.RecipientsByForm()
            strQuery &= " INNER JOIN IrsFormData1099R frm ON r.Id = frm.RecipientId "
            ' The WHERE clause starts here, so the base text must end before any WHERE of its own
            ' or the combined SQL would have two.
            strQuery &= " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then
                strQuery &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strQuery &= " And frm.IsEFile = 1 "
            End If
            ' Unknown sort labels fall back to tax id order. For example, sort = "Zip" yields
            ' ORDER BY bus.TaxId, the same as "TIN". "Company Name" sorts on EntityName2, not
            ' EntityName1.
            If sort = "TIN" Then
                strQuery &= " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strQuery &= " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strQuery &= " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strQuery &= " ORDER BY bus.EntityName2"
            Else
                strQuery &= " ORDER BY bus.TaxId"
            End If

            Return strQuery
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects every view column for the single form whose Id matches formId; formId is put into
    ''' the SQL text exactly as passed.
    ''' </summary>
    Function Prepare1099RByRecipients(ByRef formId As String) As String
        Try
            Dim strQuery As String = "select viewIrs.* FROM viewForm1099RPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId

            Return strQuery
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' isEfiled is a String compared with the numbers 0 and 1, so VB converts it to a number first.
    ''' "0" and "1" add the matching IsEFile filter and a closing semicolon. "2" adds no filter and
    ''' leaves the text without a semicolon. A non-numeric value such as "yes" throws
    ''' InvalidCastException, which is caught, and the method returns Nothing. Rows are matched on
    ''' CompFedId rather than on a filer row id.
    ''' </summary>
    Public Function Prepare1099RByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strQuery As String = "select viewIrs.* FROM viewForm1099RPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            If isEfiled = 0 Then ' If searching Efiled
                strQuery &= " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                strQuery &= " And viewIrs.IsEFile = 1;"
            End If

            Return strQuery
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the shared table, which empties it for every instance, not only this one.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub
    ''' <summary>
    ''' Decrypts the recipient and payer TIN columns in place on every row of Dt. It must run once
    ''' before Efile1099R, because GetTaxData copies those two columns unchanged into the export.
    ''' Running it twice passes already decrypted text to Decrypt a second time.
    ''' </summary>
    Public Sub Prepare1099R()
        For i As Integer = 0 To Dt.Rows.Count - 1
            'Decrypt SSN fields
            Dt.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i).Item("R_SSN").ToString)
            Dt.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i).Item("FEDERALID").ToString)
        Next
    End Sub
    '
    Function Efile1099R() As String
        ' Returns the path of the generated temp spreadsheet. On any failure it shows the message,
        ' sets BPrintError, clears the tables, logs the error and returns String.Empty, so callers
        ' tell success from failure by an empty result.
        Try
            'clear old Dt 
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            ' Copying is required because Dt is cleared two lines later; the copy keeps both the
            ' schema and the rows that GetTaxData reads.
            Dim dataTable As DataTable = Dt.Copy
            _dataset1.Tables.Add(dataTable)

            DtListbox.Clear()
            Dt.Clear()

            Dim strTemplateSpreadsheet As String
            Dim strSpreadsheetFilePath As String
            FlushMemory()
            strTemplateSpreadsheet = "1099R_forEfile.xlsx"
            ' The temp file name is "1099R-" followed by EfileSpreadsheet, placed in the user temp
            ' folder.
            strSpreadsheetFilePath = Path.Combine(UserTempPath, "1099R-" & EfileSpreadsheet)

            Dim result = New List(Of Object)
            ' GetTaxData returns Nothing if any row fails, which drops the whole batch rather than
            ' only the bad row. It is tried a second time, and if that also fails the exception
            ' below sends control to the catch block so the error is reported and logged.
            result = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If result Is Nothing Then
                result = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If result Is Nothing Then
                Throw New InvalidOperationException("1099-R tax data could not be collected. See the log for details.")
            End If
            Dim export As ExportExcelData = New ExportExcelData
            export.Export(result, strSpreadsheetFilePath, Nothing, Nothing)
            FlushMemory()
            ' Overwrite is True, so each run replaces the previous file of this fixed template
            ' name in the e-file folder.
            File.Copy(strSpreadsheetFilePath, Path.Combine(EfileFolderPath, strTemplateSpreadsheet), True)
            ' Empties the working copy once the file is written, so the decrypted rows stay in
            ' memory no longer than the export needs.
            _dataset1.Tables(0).Clear()
            Return strSpreadsheetFilePath
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            FlushMemory()
            BaseExcelExport.WriteLog("1099-R Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Maps rows 0 to numberOfForms - 1 of the working copy to new form objects, one per row. The
    ''' objects are typed As Object, so each property assignment below is late-bound and resolved at
    ''' run time. Any exception on any row is logged and Nothing is returned, discarding the objects
    ''' already built.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim result As New List(Of Object)
        Dim payerTin, payerFirstName, payerLastName, payerName1, payerStreet1, payerStreet2, payerCity, payerState, payerZCode As String
        Dim payerCountry As String = String.Empty
        Dim payerPhone, payerContactName, payerContactEmail As String
        Dim recipientTIN, recipientFirstName, recipientMiddleName, recipientLastName, recipientSuffix, recipientName1 As String
        Dim recipientAddr1, recipientAddr2, recipientCity, recipientState, recipientZip As String
        Dim recipientCountry As String = String.Empty
        Dim recipientPhone, recipientEmail As String
        Dim isVoid, isCorrected, isffatca As Boolean
        Dim grossDistribution, taxableDistribution, capitalGain, federalIncome, employeeContribution, netUnrealized, distributionCode, excessEarnings, otherAmount, otherPercent, percentDistribution, totalContribution As String
        Dim stTaxWithheld1, stTaxWithheld2, state1, state2, stateID1, stateID2, stateDistribution1, stateDistribution2 As String
        Dim localTaxHeld1, localTaxHeld2, local1, local2, localDistribution1, localDistribution2 As String
        Dim amountAllocableToIRR, firstDesignatedYearOfRothContribution, dateOfPayment As String
        Dim IsStateFiling1, IsStateFiling2 As Boolean
        Dim AccNumber As String
        Dim IsTotalDistribution, IsNotDetermined, IsIRASEPSIMPLE, Trumpaccount As Boolean

        'get Current year from configuration file
        Dim currentTaxYear As Short = Convert.ToInt16(SoftwareTaxYear)
        ' The tax year conversion above sits outside this Try. A non-numeric SoftwareTaxYear
        ' therefore escapes to the caller's handler instead of being logged here and turned into
        ' Nothing.
        Try
            For i As Integer = 0 To numberOfForms - 1
                'FORM 1099-R 
                Dim e1099RR As Object = GetNewFromInterfaceName(currentTaxYear, "I_1099_R")
                payerTin = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString
                payerFirstName = _dataset1.Tables(0).Rows(i)("P_firstname").ToString
                payerLastName = _dataset1.Tables(0).Rows(i)("P_lastname").ToString
                payerName1 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString
                payerStreet1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString
                payerStreet2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString
                payerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString
                payerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString
                payerZCode = _dataset1.Tables(0).Rows(i)("FilerZip").ToString
                payerCountry = String.Empty
                ' The stored zip carries a country prefix in its first four characters. Taking
                ' GetLeft as the leftmost four characters, "US, 12345" gives the country "US, ",
                ' the Replace turns it into "US", and Remove(0, 4) leaves "12345". A non-blank
                ' value shorter than four characters makes Remove throw, which fails the whole
                ' batch.
                If Not String.IsNullOrEmpty(payerZCode.Trim) Then
                    payerCountry = StringUtil.GetLeft(payerZCode, 4)
                    payerCountry = Replace(payerCountry, ", ", "")
                    payerZCode = payerZCode.Remove(0, 4)
                End If
                payerPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString
                payerContactName = _dataset1.Tables(0).Rows(i)("CompContactName").ToString
                payerContactEmail = _dataset1.Tables(0).Rows(i)("CompContactEmail").ToString
                recipientTIN = _dataset1.Tables(0).Rows(i)("R_SSN").ToString
                recipientFirstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString
                recipientMiddleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString
                recipientLastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString
                recipientSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString
                recipientName1 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString
                recipientAddr1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString
                recipientAddr2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString
                recipientCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString
                recipientState = _dataset1.Tables(0).Rows(i)("RecState").ToString
                recipientZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString
                recipientCountry = String.Empty
                ' Same four-character country prefix split as for the payer zip, with the same
                ' exception on non-blank values shorter than four characters.
                If Not String.IsNullOrEmpty(recipientZip.Trim) Then
                    recipientCountry = StringUtil.GetLeft(recipientZip, 4)
                    recipientCountry = Replace(recipientCountry, ", ", "")
                    recipientZip = recipientZip.Remove(0, 4)
                End If
                ' When the recipient state is blank, the city value is used as the state.
                If String.IsNullOrEmpty(recipientState.Trim) Then recipientState = recipientCity
                recipientPhone = _dataset1.Tables(0).Rows(i)("RecPhone").ToString
                recipientEmail = _dataset1.Tables(0).Rows(i)("RecEmail").ToString
                ' CBool on text accepts "True"/"False" and numeric strings such as "0" or "1". A
                ' NULL column becomes an empty string, which CBool rejects with
                ' InvalidCastException, failing the whole batch; the same applies to every flag
                ' read this way below.
                isVoid = CBool(_dataset1.Tables(0).Rows(i)("IsVoid").ToString)
                isCorrected = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString)
                isffatca = CBool(_dataset1.Tables(0).Rows(i)("FATCA").ToString)
                AccNumber = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString
                IsTotalDistribution = CBool(_dataset1.Tables(0).Rows(i)("IsTotalDistribution").ToString)
                IsNotDetermined = CBool(_dataset1.Tables(0).Rows(i)("IsNotDetermined").ToString)
                IsIRASEPSIMPLE = CBool(_dataset1.Tables(0).Rows(i)("IsIRASEPSIMPLE").ToString)
                Trumpaccount = CBool(_dataset1.Tables(0).Rows(i)("IsTrumpAccount").ToString)
                grossDistribution = _dataset1.Tables(0).Rows(i)("AmtGrossDistribution").ToString
                taxableDistribution = _dataset1.Tables(0).Rows(i)("AmtTaxable").ToString
                capitalGain = _dataset1.Tables(0).Rows(i)("AmtCapitalGain").ToString
                federalIncome = _dataset1.Tables(0).Rows(i)("AmtFederalTax").ToString
                employeeContribution = _dataset1.Tables(0).Rows(i)("AmtInsurance").ToString
                netUnrealized = _dataset1.Tables(0).Rows(i)("AmtSecurities").ToString
                distributionCode = _dataset1.Tables(0).Rows(i)("DistributionCode").ToString
                excessEarnings = _dataset1.Tables(0).Rows(i)("AmtEarningsExcess").ToString
                otherAmount = _dataset1.Tables(0).Rows(i)("AmtOther").ToString
                otherPercent = _dataset1.Tables(0).Rows(i)("PercentOther").ToString
                percentDistribution = _dataset1.Tables(0).Rows(i)("YourPercentage").ToString
                totalContribution = _dataset1.Tables(0).Rows(i)("AmtTotalContribution").ToString
                stTaxWithheld1 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld1").ToString
                stTaxWithheld2 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld2").ToString
                state1 = _dataset1.Tables(0).Rows(i)("State1").ToString
                state2 = _dataset1.Tables(0).Rows(i)("State2").ToString
                stateID1 = _dataset1.Tables(0).Rows(i)("StateIdNo1").ToString
                stateID2 = _dataset1.Tables(0).Rows(i)("StateIdNo2").ToString
                stateDistribution1 = _dataset1.Tables(0).Rows(i)("StateDistribution1").ToString
                stateDistribution2 = _dataset1.Tables(0).Rows(i)("StateDistribution2").ToString
                localTaxHeld1 = _dataset1.Tables(0).Rows(i)("LocalTaxWithheld1").ToString
                localTaxHeld2 = _dataset1.Tables(0).Rows(i)("LocalTaxWithheld2").ToString
                local1 = _dataset1.Tables(0).Rows(i)("Local1").ToString
                local2 = _dataset1.Tables(0).Rows(i)("Local2").ToString
                localDistribution1 = _dataset1.Tables(0).Rows(i)("LocalDistribution1").ToString
                localDistribution2 = _dataset1.Tables(0).Rows(i)("LocalDistribution2").ToString

                amountAllocableToIRR = _dataset1.Tables(0).Rows(i)("AmtToIRR").ToString
                firstDesignatedYearOfRothContribution = _dataset1.Tables(0).Rows(i)("FirstYearOfRoth").ToString
                dateOfPayment = _dataset1.Tables(0).Rows(i)("PaymentDate").ToString
                IsStateFiling1 = CBool(_dataset1.Tables(0).Rows(i)("IsStateFiling1").ToString)
                IsStateFiling2 = CBool(_dataset1.Tables(0).Rows(i)("IsStateFiling2").ToString)
                'Header Information
                e1099RR.PAYERS_TIN_ = payerTin
                ' Payer first and last names are set only when present and are cut to 40
                ' characters after trimming; the name line below is always set, with the same
                ' 40-character cap.
                If Not String.IsNullOrEmpty(payerFirstName) Then
                    e1099RR.PAYERS_firstname_ = StringUtil.GetLeft(payerFirstName.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(payerLastName) Then
                    e1099RR.PAYERS_lastname_ = StringUtil.GetLeft(payerLastName.Trim, 40)
                End If
                e1099RR.PAYERS_name_1_ = StringUtil.GetLeft(payerName1.Trim, 40)
                e1099RR.PAYERS_street_address_1_ = payerStreet1.Trim
                If Not String.IsNullOrEmpty(payerStreet2.Trim) Then
                    e1099RR.PAYERS_street_address_2_ = payerStreet2.Trim
                End If
                e1099RR.PAYERS_city_ = payerCity.Trim
                e1099RR.PAYERS_state_ = payerState.Trim
                e1099RR.PAYERS_country_ = payerCountry.Trim
                e1099RR.PAYERS_postal_code_ = payerZCode.Trim
                e1099RR.PAYERS_telephone_no_ = payerPhone
                If Not String.IsNullOrEmpty(payerContactName) Then
                    e1099RR.PAYERS_contact_name_ = payerContactName
                End If
                If Not String.IsNullOrEmpty(payerContactEmail) Then
                    e1099RR.Payers_email_ = payerContactEmail
                End If

                'Recipient Information
                e1099RR.RECIPIENTS_TIN_ = recipientTIN
                ' Recipient name parts are trimmed and capped at fixed widths: 40 characters for
                ' first, last and business name, 1 for the middle initial and 4 for the suffix.
                ' These are always set, even when empty.
                e1099RR.RECIPIENTS_first_name_ = StringUtil.GetLeft(recipientFirstName.Trim, 40)
                e1099RR.RECIPIENTS_middle_ = StringUtil.GetLeft(recipientMiddleName.Trim, 1)
                e1099RR.RECIPIENTS_last_name_ = StringUtil.GetLeft(recipientLastName.Trim, 40)
                e1099RR.RECIPIENTS_suffix_ = StringUtil.GetLeft(recipientSuffix.Trim, 4)
                e1099RR.RECIPIENTS_businessname_ = StringUtil.GetLeft(recipientName1.Trim, 40)
                e1099RR.RECIPIENTS_street_address_1_ = recipientAddr1.Trim
                e1099RR.RECIPIENTS_street_address_2_ = recipientAddr2.Trim
                e1099RR.RECIPIENTS_city_ = recipientCity.Trim
                e1099RR.RECIPIENTS_state_ = recipientState.Trim
                e1099RR.RECIPIENTS_country_ = recipientCountry.Trim
                e1099RR.RECIPIENTS_ZIP_ = recipientZip.Trim
                If Not String.IsNullOrEmpty(recipientPhone) Then
                    e1099RR.Recipient_phone_ = recipientPhone.Trim
                End If
                If Not String.IsNullOrEmpty(recipientEmail) Then
                    e1099RR.Recipient_email_ = recipientEmail.Trim
                End If
                e1099RR.VOID_ = isVoid
                e1099RR.CORRECTED_ = isCorrected
                e1099RR.FATCA_filiing_requirement_ = isffatca
                e1099RR.Total_distribution_ = IsTotalDistribution
                e1099RR.Taxable_amount_notDetermined_ = IsNotDetermined
                e1099RR.IRA_SEP_Simple_ = IsIRASEPSIMPLE
                e1099RR.Trump_account_ = Trumpaccount
                e1099RR.Account_number_ = AccNumber
                ' Amounts are converted with PrintTaxForms.GetNumber only when the column text is
                ' non-empty; an empty column leaves that property as the new object created it.
                If Not String.IsNullOrEmpty(grossDistribution) Then
                    e1099RR.Gross_distribution_ = PrintTaxForms.GetNumber(grossDistribution)
                End If
                If Not String.IsNullOrEmpty(taxableDistribution) Then
                    e1099RR.Taxable_amount_ = PrintTaxForms.GetNumber(taxableDistribution)
                End If
                If Not String.IsNullOrEmpty(capitalGain) Then
                    e1099RR.Capital_gain_ = PrintTaxForms.GetNumber(capitalGain)
                End If
                If Not String.IsNullOrEmpty(federalIncome) Then
                    e1099RR.Federal_income_ = PrintTaxForms.GetNumber(federalIncome)
                End If
                If Not String.IsNullOrEmpty(employeeContribution) Then
                    e1099RR.Employee_contributions_ = PrintTaxForms.GetNumber(employeeContribution)
                End If
                If Not String.IsNullOrEmpty(netUnrealized) Then
                    e1099RR.Net_unrealized_appreciation_ = PrintTaxForms.GetNumber(netUnrealized)
                End If
                If Not String.IsNullOrEmpty(distributionCode) Then
                    e1099RR.Distribution_codes1_ = distributionCode.Trim
                End If
                If Not String.IsNullOrEmpty(excessEarnings) Then
                    e1099RR.Earnings_on_excess_contrib_ = PrintTaxForms.GetNumber(excessEarnings)
                End If
                If Not String.IsNullOrEmpty(otherAmount) Then
                    e1099RR.Other_ = PrintTaxForms.GetNumber(otherAmount)
                End If
                ' The other-percentage is passed through as text, while the distribution
                ' percentage just below is converted with CInt. CInt rounds to the nearest even
                ' number, so "12.5" becomes 12 and "13.5" becomes 14, and non-numeric text throws.
                If Not String.IsNullOrEmpty(otherPercent) Then
                    e1099RR.Other_percentage_ = otherPercent
                End If
                If Not String.IsNullOrEmpty(percentDistribution) Then
                    e1099RR.Percentage_of_distribution_ = CInt(percentDistribution)
                End If
                If Not String.IsNullOrEmpty(totalContribution) Then
                    e1099RR.Total_employee_contributions_ = PrintTaxForms.GetNumber(totalContribution)
                End If
                'State (a)
                If Not String.IsNullOrEmpty(amountAllocableToIRR) Then
                    e1099RR.Amt_allocable_IRR_ = PrintTaxForms.GetNumber(amountAllocableToIRR) 'Box 14 Amount allocable to IRR within 5 years
                End If
                If Not String.IsNullOrEmpty(firstDesignatedYearOfRothContribution) Then
                    ' CInt turns the year text into an integer, so text such as "2020" is
                    ' accepted, but any non-numeric value throws and fails the batch.
                    e1099RR._1styear_desig_RothContrib_ = CInt(firstDesignatedYearOfRothContribution) 'Box 15 First-year of designated Roth contribution
                End If
                If Not String.IsNullOrEmpty(dateOfPayment) Then
                    e1099RR.Date_of_PMT_ = dateOfPayment  'Box 16 Date of payment
                End If
                ' For state slot a, the filing flag, state code and state id are always assigned
                ' (trimmed, possibly empty), while the amounts and locality name are set only when
                ' present; slot b below follows the same rule.
                e1099RR.State_filing_a_ = IsStateFiling1
                e1099RR.StatePayers_state_a1_ = state1.Trim
                e1099RR.State_No_a_ = stateID1.Trim
                If Not String.IsNullOrEmpty(stateDistribution1) Then
                    e1099RR.State_distribution_a_ = PrintTaxForms.GetNumber(stateDistribution1)
                End If
                If Not String.IsNullOrEmpty(stTaxWithheld1) Then
                    e1099RR.State_tax_withheld_a_ = PrintTaxForms.GetNumber(stTaxWithheld1)
                End If
                If Not String.IsNullOrEmpty(localTaxHeld1) Then
                    e1099RR.Local_tax_withheld_a_ = PrintTaxForms.GetNumber(localTaxHeld1)
                End If
                If Not String.IsNullOrEmpty(local1) Then
                    e1099RR.name_of_locality_a_ = local1.Trim
                End If
                If Not String.IsNullOrEmpty(localDistribution1) Then
                    e1099RR.local_distribution_a_ = PrintTaxForms.GetNumber(localDistribution1)
                End If
                'State (b)
                e1099RR.State_filing_b_ = IsStateFiling2
                e1099RR.StatePayers_state_b1_ = state2.Trim
                e1099RR.State_No_b_ = stateID2.Trim
                If Not String.IsNullOrEmpty(stateDistribution2) Then
                    e1099RR.State_distribution_b_ = PrintTaxForms.GetNumber(stateDistribution2)
                End If
                If Not String.IsNullOrEmpty(stTaxWithheld2) Then
                    e1099RR.State_tax_withheld_b_ = PrintTaxForms.GetNumber(stTaxWithheld2)
                End If
                If Not String.IsNullOrEmpty(localTaxHeld2) Then
                    e1099RR.Local_tax_withheld_b_ = PrintTaxForms.GetNumber(localTaxHeld2)
                End If
                If Not String.IsNullOrEmpty(local2) Then
                    e1099RR.name_of_locality_b_ = local2.Trim
                End If
                If Not String.IsNullOrEmpty(localDistribution2) Then
                    e1099RR.local_distribution_b_ = PrintTaxForms.GetNumber(localDistribution2)
                End If

                ' The finished object joins the result list, and memory is flushed after each row;
                ' the list is returned only if every row succeeded.
                result.Add(e1099RR)
                FlushMemory()
            Next
            Return result

        Catch ex As Exception
            BaseExcelExport.WriteLog("1099-R Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return Nothing
        End Try

    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

End Class
