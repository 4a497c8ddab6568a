' Builds SQL text for picking 1099-C filers, recipients and form rows, and turns rows loaded into
' the shared Dt table into form objects exported to a spreadsheet for electronic filing. The query
' methods only return strings; running them and filling Dt happens elsewhere. Prepare1099C
' decrypts the filer and recipient TIN columns of Dt in place, so it has to run before Efile1099C
' for GetTaxData to see plain TINs. Efile1099C snapshots Dt into a private DataSet, clears Dt, has
' GetTaxData map each snapshot row onto a year-specific form object, then writes the list to a
' workbook and copies it into the e-file folder.
Imports ImportExport.Efile
Imports LanraNix.Utilities

Public Class EfileTax1099C : Inherits BaseVm


    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Holds the snapshot of Dt that GetTaxData reads by row index; a new DataSet replaces it on
    ''' each Efile1099C call.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by every instance, so rows loaded through one instance are what Prepare1099C and
    ''' Efile1099C of any instance work on; Efile1099C empties it once it has taken its copy.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Shared failure flag that Efile1099C sets to True in its error path; nothing in this class
    ''' sets it back to False.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable

    Public StrWhere As String = "0"

    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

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

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function
    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Returns SQL listing filers that have uncorrected 1099-C forms, limited to US, type 'C'
    ''' business entities; on an exception it shows a message box and returns Nothing.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            ' The CASE yields the entity name alone when the first name is empty or NULL,
            ' otherwise first name, last name and entity name joined by spaces, with IFNULL
            ' turning missing parts into empty text.
            Dim strSQL As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099c frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "
            ' isEfiled of 0 keeps only forms not yet e-filed and 1 keeps only e-filed ones; any
            ' other value adds no filter, so both kinds are listed.
            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If
            ' Each filer joins to one row per form, so grouping collapses them to one row per
            ' filer.
            strSQL = strSQL & " GROUP BY f.Id, EntityName1;"
            Return strSQL
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL for the recipients of one filer's uncorrected 1099-C forms, filtered by e-file
    ''' status like GetFilerByFormType and ordered by the chosen sort.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            ' The base text from BaseExcelExport.RecipientsByForm has to expose the aliases r and
            ' f, because the joins and WHERE added here refer to them.
            Dim strSQL As String = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1099C frm ON r.Id = frm.RecipientId "
            strSQL = strSQL & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId
            If isEfiled = 0 Then
                strSQL = strSQL & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSQL = strSQL & " And frm.IsEFile = 1 "
            End If
            ' Sort text must match exactly; "TIN", an empty string or any unrecognized value all
            ' order by TaxId, and "Company Name" orders by EntityName2.
            If sort = "TIN" Then
                strSQL = strSQL & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSQL = strSQL & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSQL = strSQL & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strSQL = strSQL & " ORDER BY bus.EntityName2"
            Else
                strSQL = strSQL & " ORDER BY bus.TaxId"
            End If
            Return strSQL
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL selecting the uncorrected view rows of a single form, matched on the view's Id
    ''' column.
    ''' </summary>
    Public Function Prepare1099CByRecipients(ByRef formId As String) As String
        Try
            Dim strSQL As String = "select viewIrs.* FROM viewForm1099CPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId
            Return strSQL
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL selecting every uncorrected view row for one filer, matched on the view's
    ''' CompFedId column.
    ''' </summary>
    Public Function Prepare1099CByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strSql As String = "select viewIrs.* FROM viewForm1099CPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            ' isEfiled is a String compared with a number, so VB converts it numerically; "0" and
            ' "1" filter, other numbers add no filter, and non-numeric text throws, which the
            ' Catch turns into Nothing.
            If isEfiled = 0 Then
                ' The terminating semicolon is only appended when one of the two filters applies.
                strSql = strSql + " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                strSql = strSql + " And viewIrs.IsEFile = 1;"
            End If
            Return strSql
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub
    ''' <summary>
    ''' Replaces the encrypted R_SSN and FEDERALID values in every row of the shared Dt with their
    ''' decrypted text, in place, so the later snapshot in Efile1099C carries plain TINs.
    ''' </summary>
    Public Sub Prepare1099C()
        For idx = 0 To Dt.Rows.Count - 1
            Dt.Rows(idx)("R_SSN") = Utilities.DataEncryption.Decrypt(Dt.Rows(idx)("R_SSN").ToString)
            Dt.Rows(idx)("FEDERALID") = Utilities.DataEncryption.Decrypt(Dt.Rows(idx)("FEDERALID").ToString)
        Next
    End Sub


    ''' <summary>
    ''' Exports the rows currently in Dt as 1099-C e-file data and returns the written workbook
    ''' path, or String.Empty after a failure that has been shown, flagged in BPrintError and
    ''' logged.
    ''' </summary>
    Public Function Efile1099C() As String

        Try
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' Dt is copied before it and DtListbox are cleared, so the snapshot survives the Clear
            ' and the shared table is empty for the next load.
            Dim nDataTable = Dt.Copy()
            _dataset1.Tables.Add(nDataTable)

            DtListbox.Clear()
            Dt.Clear()

            Utilities.MyMsg.FlushMemory()

            Dim templateWorkbook As String = "1099C_forEfile.xlsx"
            Dim destFileName As String = IO.Path.Combine(UserTempPath, "1099C-" & EfileSpreadsheet)
            Dim list As New List(Of Object)
            ' A Nothing result from GetTaxData, meaning it logged an exception, gets one more
            ' attempt; a second Nothing becomes an exception handled by the Catch below.
            list = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If list Is Nothing Then
                list = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If list Is Nothing Then
                Throw New InvalidOperationException("1099-C tax data could not be collected. See the log for details.")
            End If

            Dim excelExport As New ExportExcelData
            excelExport.Export(list, destFileName, Nothing, Nothing)
            Utilities.MyMsg.FlushMemory()
            ' The exported file is also copied into EfileFolderPath under the fixed name
            ' 1099C_forEfile.xlsx, overwriting any earlier copy there.
            IO.File.Copy(destFileName, IO.Path.Combine(EfileFolderPath, templateWorkbook), True)
            _dataset1.Tables(0).Clear()
            Return destFileName

        Catch ex As Exception
            ' Every failure empties the shared tables and the snapshot, so no rows from a failed
            ' run remain for a later export.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            Utilities.MyMsg.FlushMemory()
            BaseExcelExport.WriteLog("1099-C Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Builds one form object per snapshot row, for the first numberOfForms rows of _dataset1's
    ''' first table, copying creditor, debtor and amount columns onto the object's properties by
    ''' late binding.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)
        Dim list As List(Of Object) = New List(Of Object)
        Dim creditorTin, creditorFirstName, creditorLastName As String
        Dim creditorCountry As String = String.Empty
        Dim debtorCountry As String = String.Empty
        Dim creditorName1 As String
        Dim creditorAddress1, creditorAddress2, creditorCity As String
        Dim creditorState As String
        Dim creditorZip, creditorPhone, creditorContact As String
        Dim indx As Integer
        Dim cstrAccount_No As String
        Dim cstrDtIdentifiable As String
        Dim cstrAmtDebtDischarged As String
        Dim cstrInterestIncluded As String
        Dim cstrDebtDescription1, cstrDebtDescription2, cstrDebtDescription3 As String
        Dim cstrEventCode As String
        Dim cstrFairMarketValue As String
        ' SoftwareTaxYear picks which year's 1099-C form type GetNewFromInterfaceName creates for
        ' every row.
        Dim TaxYear As Int16 = Convert.ToInt16(SoftwareTaxYear)
        Dim bVoid, bCorrected As Boolean
        Dim bDebtorLiable As Boolean
        Try
            For indx = 0 To numberOfForms - 1
                ' Both countries are reset per row so a value parsed from an earlier row never
                ' carries over to a row whose ZIP column is blank.
                creditorCountry = String.Empty
                debtorCountry = String.Empty
                Dim form1099 As Object = FireFormInterfaces.FireFormTypes.GetNewFromInterfaceName(TaxYear, "I_1099_C")
                creditorTin = _dataset1.Tables(0).Rows(indx).Item("FEDERALID").ToString               'TIN
                creditorFirstName = _dataset1.Tables(0).Rows(indx).Item("P_firstname").ToString            'First name
                creditorLastName = _dataset1.Tables(0).Rows(indx).Item("P_lastname").ToString             'Last name
                creditorName1 = _dataset1.Tables(0).Rows(indx).Item("P_NAME2").ToString                   'Business name
                creditorAddress1 = _dataset1.Tables(0).Rows(indx).Item("P_ADDRLN1").ToString
                creditorAddress2 = _dataset1.Tables(0).Rows(indx).Item("P_ADDRLN2").ToString     'Address line 2
                creditorCity = _dataset1.Tables(0).Rows(indx).Item("FilerCity").ToString
                creditorState = _dataset1.Tables(0).Rows(indx).Item("FilerState").ToString
                creditorZip = _dataset1.Tables(0).Rows(indx).Item("FilerZip").ToString
                ' A non-blank ZIP column carries a four-character country prefix: its first four
                ' characters, minus any ", ", become the country and the rest the ZIP; for "US,
                ' 12345" the country is "US" and the ZIP "12345".
                If Not String.IsNullOrEmpty(creditorZip.Trim) Then                      'Zip code
                    creditorCountry = StringUtil.GetLeft(creditorZip, 4)
                    creditorCountry = Replace(creditorCountry, ", ", "")
                    creditorZip = creditorZip.Remove(0, 4)
                End If
                creditorPhone = _dataset1.Tables(0).Rows(indx).Item("Phone").ToString
                creditorContact = _dataset1.Tables(0).Rows(indx).Item("CompContactName").ToString
                Dim creditorEmail As String = _dataset1.Tables(0).Rows(indx).Item("CompContactEmail").ToString
                Dim cstrRecipientTIN As String = _dataset1.Tables(0).Rows(indx).Item("R_SSN").ToString            'SSN
                Dim cstrFirstName_II As String = _dataset1.Tables(0).Rows(indx).Item("R_FNAME").ToString    'First name
                Dim cstrMiddleName_II As String = _dataset1.Tables(0).Rows(indx).Item("R_MNAME").ToString   'Middle name
                Dim cstrLastName_II As String = _dataset1.Tables(0).Rows(indx).Item("R_LNAME").ToString     'Last name
                Dim cstrSuffix_II As String = _dataset1.Tables(0).Rows(indx).Item("R_SUFFIX").ToString    'Suffix
                Dim cstrBusinessName_II As String = _dataset1.Tables(0).Rows(indx).Item("R_NAME2").ToString  'Business Name
                Dim cstrAddress1_II As String = _dataset1.Tables(0).Rows(indx).Item("RecAddress1").ToString
                Dim cstrAddress2_II As String = _dataset1.Tables(0).Rows(indx).Item("RecAddress2").ToString
                Dim cstrCity_II As String = _dataset1.Tables(0).Rows(indx).Item("RecCity").ToString
                Dim cstrState_II As String = _dataset1.Tables(0).Rows(indx).Item("RecState").ToString                'Cust state code 
                Dim cstrZipcode_II As String = _dataset1.Tables(0).Rows(indx).Item("RecZip").ToString                'Zip code
                If Not String.IsNullOrEmpty(cstrZipcode_II.Trim) Then
                    debtorCountry = StringUtil.GetLeft(cstrZipcode_II, 4)
                    debtorCountry = Replace(debtorCountry, ", ", "")
                    cstrZipcode_II = cstrZipcode_II.Remove(0, 4)
                End If
                ' When the debtor state is blank, the city value is used as the state.
                If String.IsNullOrEmpty(cstrState_II.Trim) Then
                    cstrState_II = cstrCity_II
                End If
                Dim cstrRecipientTelephoneNumber_II As String = _dataset1.Tables(0).Rows(indx).Item("RecPhone").ToString
                Dim cstrRecipientEmail As String = _dataset1.Tables(0).Rows(indx).Item("RecEmail").ToString
                ' The text is converted to Boolean by VB, so "True", "False" or numeric text work;
                ' other text throws and ends the whole method with Nothing.
                bVoid = _dataset1.Tables(0).Rows(indx).Item("IsVoid").ToString                                                  'Void
                bCorrected = _dataset1.Tables(0).Rows(indx).Item("IsCorrected").ToString                                        'Corrected
                cstrAccount_No = _dataset1.Tables(0).Rows(indx).Item("ACCT_NO").ToString                                        'Account No

                bDebtorLiable = _dataset1.Tables(0).Rows(indx).Item("IsLiable").ToString
                cstrDtIdentifiable = _dataset1.Tables(0).Rows(indx).Item("EventDate").ToString                             'Date identifiable
                cstrAmtDebtDischarged = _dataset1.Tables(0).Rows(indx).Item("AmtDebt").ToString
                cstrInterestIncluded = _dataset1.Tables(0).Rows(indx).Item("Interest").ToString                            'Interest
                cstrDebtDescription1 = _dataset1.Tables(0).Rows(indx).Item("Description1").ToString                        'Description1
                cstrDebtDescription2 = _dataset1.Tables(0).Rows(indx).Item("Description2").ToString                        'Description2
                ' Both descriptions are joined with a space; when both are empty the result is "
                ' ", which the later Trim check treats as empty, so the description property is
                ' left unset.
                cstrDebtDescription3 = cstrDebtDescription1 & " " & cstrDebtDescription2
                cstrEventCode = _dataset1.Tables(0).Rows(indx).Item("EventCode").ToString                                   'Event code
                cstrFairMarketValue = _dataset1.Tables(0).Rows(indx).Item("Market").ToString                                'Fair Market Value

                'mappings from fields in the form1099 view (views/viewForm1099) 
                form1099.CREDITORS_federal_ID_no_ = creditorTin
                form1099.CREDITORS_firstname_ = StringUtil.GetLeft(creditorFirstName.Trim, 40)
                form1099.CREDITORS_lastname_ = StringUtil.GetLeft(creditorLastName.Trim, 40)
                form1099.CREDITORS_Name1_ = StringUtil.GetLeft(creditorName1.Trim, 40)
                form1099.CREDITORS_address1_ = creditorAddress1.Trim
                form1099.CREDITORS_address2_ = creditorAddress2.Trim
                form1099.CREDITORS_city_ = creditorCity.Trim
                form1099.CREDITORS_state_ = creditorState.Trim
                form1099.CREDITORS_country_ = creditorCountry.Trim
                form1099.CREDITORS_ZIP_code_ = creditorZip.Trim
                form1099.CREDITORS_telephone_number_ = creditorPhone
                ' Optional values are only assigned when present, so the form object keeps
                ' whatever default it was created with for missing contact, address, phone, email,
                ' date and amount fields.
                If Not String.IsNullOrEmpty(creditorContact) Then
                    form1099.CREDITORS_contact_name_ = creditorContact
                End If
                If Not String.IsNullOrEmpty(creditorEmail) Then
                    form1099.Creditors_email_ = creditorEmail
                End If
                form1099.DEBTORS_TIN_ = cstrRecipientTIN
                form1099.DEBTORS_Name1_ = StringUtil.GetLeft(cstrFirstName_II.Trim, 40)
                form1099.DEBTORS_middle_ = StringUtil.GetLeft(cstrMiddleName_II.Trim, 1)
                form1099.DEBTORS_Name2_ = StringUtil.GetLeft(cstrLastName_II.Trim, 40)
                form1099.DEBTORS_suffix_ = StringUtil.GetLeft(cstrSuffix_II.Trim, 4)
                form1099.DEBTORS_businessname_ = StringUtil.GetLeft(cstrBusinessName_II.Trim, 40)
                If Not String.IsNullOrEmpty(cstrAddress1_II.Trim) Then
                    form1099.DEBTORS_Address1_ = cstrAddress1_II.Trim
                End If
                If Not String.IsNullOrEmpty(cstrAddress2_II.Trim) Then
                    form1099.DEBTORS_Address2_ = cstrAddress2_II.Trim
                End If
                form1099.DEBTORS_city_ = cstrCity_II.Trim
                form1099.DEBTORS_state_ = cstrState_II.Trim
                form1099.DEBTORS_country_ = debtorCountry.Trim
                form1099.DEBTORS_ZIP_ = cstrZipcode_II.Trim
                If Not String.IsNullOrEmpty(cstrRecipientTelephoneNumber_II) Then
                    form1099.Recipient_phone_ = cstrRecipientTelephoneNumber_II.Trim
                End If
                If Not String.IsNullOrEmpty(cstrRecipientEmail) Then
                    form1099.Recipient_email_ = cstrRecipientEmail.Trim
                End If
                form1099.VOID_ = bVoid
                form1099.CORRECTED_ = bCorrected
                form1099.Account_number_ = cstrAccount_No.Trim
                form1099.Debtor_liable_ = bDebtorLiable

                If Not String.IsNullOrEmpty(cstrDtIdentifiable) Then
                    form1099.Date_identifiable_ = cstrDtIdentifiable
                End If
                If Not String.IsNullOrEmpty(cstrAmtDebtDischarged) Then
                    ' Amount columns arrive as text and are converted by PrintTaxForms.GetNumber
                    ' before assignment.
                    form1099.Amount_debt_discharged_ = PrintTaxForms.GetNumber(cstrAmtDebtDischarged)
                End If
                If Not String.IsNullOrEmpty(cstrInterestIncluded) Then
                    form1099.Interest_included_ = PrintTaxForms.GetNumber(cstrInterestIncluded)
                End If
                If Not String.IsNullOrEmpty(cstrDebtDescription3.Trim) Then
                    form1099.Debt_description1_ = Trim(cstrDebtDescription3)
                End If
                form1099.Identifiable_event_code_ = cstrEventCode.Trim
                If Not String.IsNullOrEmpty(cstrFairMarketValue) Then
                    form1099.Fair_market_value_ = PrintTaxForms.GetNumber(cstrFairMarketValue)
                End If

                ' Forms are appended in row order, so the exported list follows the order of the
                ' rows in Dt.
                list.Add(form1099)
                Utilities.MyMsg.FlushMemory()
            Next
            Return list
        Catch ex As Exception
            BaseExcelExport.WriteLog("1099-C Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.Message))
            Return Nothing
        End Try
    End Function

End Class
