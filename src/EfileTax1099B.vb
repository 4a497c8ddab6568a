' Builds the 1099-B e-file spreadsheet from database rows. The query builders only return SQL
' text: one picks filers, one picks a filer's recipients, and two pick form rows from
' viewForm1099BPerRecipientPerFiler. The class works on whatever rows are in the Shared table Dt.
' Prepare1099B decrypts the payer and recipient TIN columns of Dt in place. Efile1099B then
' snapshots Dt and empties it, has GetTaxData turn each row into a year-specific 1099-B form
' object, exports that list to a workbook in the temp folder, and copies the workbook into the
' e-file folder. Dt and BPrintError are Shared, so every instance reads and clears the same data.
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums.Types
Imports System.IO
Imports ImportExport.Efile
Imports FireFormInterfaces

''' <summary>
''' Only the query builders, ClearDtTable, Prepare1099B and Efile1099B carry working logic here;
''' each one that touches Dt changes state seen by every instance.
''' </summary>
Public Class EfileTax1099B
Inherits BaseVm
    ''' <summary>
    ''' Set only by the MdiHostVm constructor; it stays Nothing when an instance is built through
    ''' either of the other constructors.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm

    ''' <summary>
    ''' Set only by the FilerVm constructor; the other constructors leave it Nothing.
    ''' </summary>
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' One table for the whole process, not per instance. Prepare1099B rewrites its TIN columns,
    ''' and Efile1099B copies it and then clears it. Reload it before each new export.
    ''' </summary>
    Public Shared Dt As New DataTable()

    '  Global datatable to read the Query output for E-File forms
    Public Shared BPrintError As Boolean = False
    ' Tracks whether an error occurred while printing in the Background print thread
    'The source data we're pulling from
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable()
    ''' <summary>
    ''' Efile1099B clears it together with Dt, both at the start of an export and on failure.
    ''' </summary>
    Protected DtListbox As New DataTable()

    Public StrWhere As String = "0"

    ''' <summary>
    ''' Host-window constructor; it leaves CurrFilerVm unset.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Filer constructor; it leaves _currMdiHostVm unset.
    ''' </summary>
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
    ''' Returns query text and does not run it. isEfiled 0 keeps only untransmitted forms and 1
    ''' keeps only transmitted ones. Any other value adds no IsEFile filter, so both kinds are
    ''' listed. Only US-addressed filers whose EntityType is 'C' and that have an uncorrected 1099-B
    ''' are selected. The ByRef parameter is read but never changed.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try

            ' The display name uses || and IFNULL, as SQLite does. When the first name is blank or
            ' NULL, only EntityName1 is shown. Otherwise the name is first, last and entity name
            ' joined by single spaces, with NULL parts turned into empty text. For example, first
            ' 'F', last NULL and entity 'E' gives 'F  E' with a double space.
            Dim strFilers As String = "SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                        INNER JOIN Recipient r ON f.id = r.FilerId 
                        INNER JOIN IrsFormData1099b frm ON r.Id = frm.RecipientId 
                        INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                        WHERE bus.AddressCountryCode = 'US' 
                        AND bus.EntityType = 'C'
                        AND frm.IsCorrected = 0 "

            If isEfiled = 0 Then strFilers += " And frm.IsEFile = 0 " 'not transmitted
            If isEfiled = 1 Then strFilers += " And frm.IsEFile = 1 " 'transmitted

            ' The joins produce one row per 1099-B form, so grouping collapses a filer with many
            ' recipients or forms into a single row.
            strFilers += " GROUP BY f.Id, EntityName1;"

            Return strFilers
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The appended clauses use the aliases r and f, so the text returned by
    ''' BaseExcelExport.RecipientsByForm must already define them. filerId is an Integer and is
    ''' concatenated straight into the WHERE clause. isEfiled follows the same 0/1/other rule as
    ''' GetFilerByFormType.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim strRecipients As String
            strRecipients = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1099B frm ON r.Id = frm.RecipientId "
            strRecipients += " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId

            If isEfiled = 0 Then strRecipients += " And frm.IsEFile = 0 " 'not transmitted
            If isEfiled = 1 Then strRecipients += " And frm.IsEFile = 1 " 'transmitted

            ' Sort names must match exactly, including case. Any other value, Nothing included (VB
            ' compares it as empty text), falls through to ordering by TaxId. "Company Name" sorts
            ' on EntityName2, not EntityName1.
            If sort = "TIN" Then
                strRecipients += " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strRecipients += " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strRecipients += " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                strRecipients += " ORDER BY bus.EntityName2"
            Else
                strRecipients += " ORDER BY bus.TaxId"
            End If

            Return strRecipients
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects a single uncorrected form row from the view by its Id, with no transmitted filter.
    ''' On any exception it returns Nothing without showing a message.
    ''' </summary>
    Public Function Prepare1099BByRecipients(ByRef formId As String) As String
        Try
            Dim sqlstr As String

            sqlstr = "select viewIrs.* FROM viewForm1099BPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId
            Return sqlstr
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Selects every uncorrected form row whose CompFedId equals filerId. isEfiled is a String
    ''' compared with a number, so VB converts it to a number: "0" and "1" add the matching filter
    ''' and any other number adds none. Non-numeric text raises a cast error, which the Catch turns
    ''' into Nothing.
    ''' </summary>
    Public Function Prepare1099BByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim sqlstr As String
            sqlstr = "select viewIrs.* FROM viewForm1099BPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            ' The closing semicolon is appended only together with a filter, so the unfiltered
            ' text ends without one.
            If isEfiled = 0 Then sqlstr += " And viewIrs.IsEFile = 0;"
            If isEfiled = 1 Then sqlstr += " And viewIrs.IsEFile = 1;"
            Return sqlstr
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Clears the rows of the Shared Dt but keeps its columns, so every instance sees an empty
    ''' table afterwards.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Overwrites R_SSN and FEDERALID in every row of Dt with DataEncryption.Decrypt of their
    ''' current text. Call it once per fill of Dt; a second pass would pass already-decrypted values
    ''' to Decrypt again. On an empty table the loop does not run.
    ''' </summary>
    Public Sub Prepare1099B()
        For i As Integer = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next i
    End Sub

    ''' <summary>
    ''' Returns the temp-folder workbook path on success and an empty string on failure, so callers
    ''' can check for an empty result. A failure also shows a message box, sets BPrintError and
    ''' writes a log entry. Whatever the outcome, Dt is empty afterwards.
    ''' </summary>
    Public Function Efile1099B() As String
        Try
            Dim strErrorText As String
            Dim strName As String
            Dim strFullPath As String

            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            ' The copy lets Dt be cleared at once while _dataset1 keeps the rows that GetTaxData
            ' reads by index.
            Dim dtInput As DataTable = Dt.Copy()
            _dataset1.Tables.Add(dtInput)

            DtListbox.Clear()
            ' Dt is cleared before any export work starts, so retrying after a failure needs Dt to
            ' be loaded again.
            Dt.Clear()

            MyMsg.FlushMemory()

            ' The e-file copy always gets this fixed name, so each export overwrites the previous
            ' file in EfileFolderPath.
            strName = "1099B_forEfile.xlsx"

            strFullPath = Path.Combine(UserTempPath, "1099B-" & EfileSpreadsheet)

            Dim oTaxData As New List(Of Object)
            ' GetTaxData returns Nothing if any single row fails, discarding every form. It is
            ' retried once on the same snapshot, and if it fails again the exception raised here
            ' sends control to the Catch below.
            oTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If oTaxData Is Nothing Then oTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If oTaxData Is Nothing Then Throw New InvalidOperationException("1099-B tax data could not be collected. See the log for details.")

            Dim xp As New ExportExcelData
            ' The whole form list is written to the temp path; the copy into the e-file folder
            ' follows, overwriting any existing file.
            xp.Export(oTaxData, strFullPath, Nothing, Nothing)
            MyMsg.FlushMemory()

            ''Now copy to Efile directory
            File.Copy(strFullPath, Path.Combine(EfileFolderPath, strName), True)

            ' Empties the snapshot only after the copy has succeeded; the Catch clears it too, so
            ' no rows stay behind either way.
            _dataset1.Tables(0).Clear()

            Return strFullPath


        Catch ex As Exception
            ' Everything the export touched is cleared before the details are logged, so a failed
            ' run leaves no rows in Dt, DtListbox or the snapshot.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()

            ' This label differs from GetTaxData's "1099-B Collect Data", so the log shows which
            ' stage failed.
            Dim strsubname As String = "1099-B Create Data List"

            Dim strerrmsg As String = ex.Message
            Dim strstack As String = ex.StackTrace
            Dim strinner As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                strinner = ex.InnerException.Message
            End If

            Call BaseExcelExport.WriteLog(strsubname, strerrmsg, strstack, strinner)
            Return String.Empty
        End Try

    End Function
    ''' <summary>
    ''' Builds one form object per row, reading rows 0 to numberOfForms - 1 of _dataset1.Tables(0),
    ''' so numberOfForms must not exceed that table's row count. Any exception logs the details and
    ''' returns Nothing instead of a partial list. Such exceptions include a missing column, a flag
    ''' that CBool cannot convert, and a property the form object lacks.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)

        Dim lst As New List(Of Object)
        Dim countrycode As String = String.Empty
        Dim R_countrycode As String = String.Empty
        Dim recipientAddress As String = String.Empty
        Dim RecipientZip As String = String.Empty
        Dim recipientCity As String = String.Empty
        Dim recipientState As String = String.Empty
        Dim R_Name1 As String = String.Empty
        Dim R_Name2 As String = String.Empty
        Dim R_firstname As String = String.Empty
        Dim R_MidName As String = String.Empty
        Dim R_lastname As String = String.Empty
        Dim R_Suffix As String
        Dim r_secondaryname As String
        Dim r_address1 As String
        Dim r_address2 As String
        Dim r_city As String
        Dim r_state As String
        Dim r_zip As String
        Dim r_phone As String
        Dim r_country As String = String.Empty
        Dim r_email As String
        Dim zip5 As String = String.Empty
        Dim V_ssn_ein As String
        Dim filerssnein As String
        Dim filerfirstname As String
        Dim filerlastname As String
        Dim filercompany As String
        Dim filerAddress1 As String
        Dim filerAddress2 As String
        Dim filerCity As String
        Dim filerState As String
        Dim filerZip As String
        Dim filerCountry As String = String.Empty
        Dim filerPhone As String
        Dim filerContact As String
        Dim filerEmail As String
        Dim v_void As Boolean
        Dim v_corrected As Boolean
        Dim V_fatca As Boolean
        Dim V_tin_IsDiff As Boolean
        Dim v_ShortTerm As Boolean
        Dim v_LongTerm As Boolean
        Dim v_Ordinary As Boolean
        Dim v_IrsReported As Boolean
        Dim V_acctnbr As String
        Dim v_cusip As String
        Dim v_formcode As String
        Dim v_propertydescription As String
        Dim v_dateacquired As String
        Dim v_datesold As String
        Dim v_proceeds As String
        Dim v_costbasis As String
        Dim v_accruedmarketdiscount As String
        Dim v_washsales As String
        Dim v_fedwithheld As String
        Dim v_noncoveredsecurity As Boolean
        Dim v_grossproceeds As Boolean
        Dim v_netproceeds As Boolean
        Dim v_LossNotAlllowed As Boolean
        Dim v_ClosedContract As String
        Dim v_OpenContractPrior As String
        Dim v_OpenContractCurrent As String
        Dim v_AggregateProfit As String
        Dim v_Collectibles As Boolean
        Dim v_QOF As Boolean
        Dim v_Bartering As String
        Dim v_State1 As String
        Dim v_StateIDNbr1 As String
        Dim v_StateTax1 As String
        Dim v_State2 As String
        Dim v_StateIDNbr2 As String
        Dim v_StateTax2 As String
        ' This conversion runs before the Try, so a SoftwareTaxYear that is not a whole number
        ' within Int16 range throws straight to Efile1099B instead of being logged here.
        Dim year As Short = Convert.ToInt16(SoftwareTaxYear)

        Try
            'Loop for each line of data in the database                                    
            For intRowIndex As Integer = 0 To numberOfForms - 1

                Dim form As Object

                ' The form is typed Object, so every property assignment below is late-bound and
                ' is checked only at run time against the class made for this year.
                form = FireFormTypes.GetNewFromInterfaceName(year, "I_1099_B")

                filerssnein = _dataset1.Tables(0).Rows(intRowIndex)("FEDERALID").ToString()

                filerfirstname = _dataset1.Tables(0).Rows(intRowIndex)("P_firstname").ToString()
                filerlastname = _dataset1.Tables(0).Rows(intRowIndex)("P_lastname").ToString()

                filercompany = _dataset1.Tables(0).Rows(intRowIndex)("P_NAME2").ToString()
                filerAddress1 = _dataset1.Tables(0).Rows(intRowIndex)("P_ADDRLN1").ToString()
                filerAddress2 = _dataset1.Tables(0).Rows(intRowIndex)("P_ADDRLN2").ToString()

                filerCity = _dataset1.Tables(0).Rows(intRowIndex)("FilerCity").ToString()
                filerState = _dataset1.Tables(0).Rows(intRowIndex)("FilerState").ToString()
                filerZip = _dataset1.Tables(0).Rows(intRowIndex)("FilerZip").ToString()

                ' Reset for each row, so a row with a blank payer zip gets an empty payer country
                ' rather than the previous row's value.
                countrycode = String.Empty
                ' A non-blank zip is read as a four-character prefix followed by the zip. The
                ' prefix loses any ", ", so "US, " becomes "US", and Remove(0, 4) turns "US,
                ' 12345" into "12345". A zip with one to three characters makes Remove throw,
                ' which fails the whole batch.
                If Not String.IsNullOrEmpty(filerZip.Trim()) Then
                    countrycode = StringUtil.GetLeft(filerZip, 4)

                    countrycode = Replace(countrycode, ", ", "")
                    'remove just 4 digits not comma or space
                    filerZip = filerZip.Remove(0, 4)
                End If

                filerPhone = _dataset1.Tables(0).Rows(intRowIndex)("Phone").ToString()
                filerContact = _dataset1.Tables(0).Rows(intRowIndex)("CompContactName").ToString()
                filerEmail = _dataset1.Tables(0).Rows(intRowIndex)("CompContactEmail").ToString()

                'RECIPIENT
                V_ssn_ein = _dataset1.Tables(0).Rows(intRowIndex)("R_SSN").ToString()
                R_firstname = _dataset1.Tables(0).Rows(intRowIndex)("R_FNAME").ToString()
                R_MidName = _dataset1.Tables(0).Rows(intRowIndex)("R_MNAME").ToString()
                R_lastname = _dataset1.Tables(0).Rows(intRowIndex)("R_LNAME").ToString()
                R_Suffix = _dataset1.Tables(0).Rows(intRowIndex)("R_SUFFIX").ToString()
                r_secondaryname = _dataset1.Tables(0).Rows(intRowIndex)("R_NAME2").ToString()
                r_address1 = _dataset1.Tables(0).Rows(intRowIndex)("RecAddress1").ToString()
                r_address2 = _dataset1.Tables(0).Rows(intRowIndex)("RecAddress2").ToString()
                r_city = _dataset1.Tables(0).Rows(intRowIndex)("RecCity").ToString()
                r_state = _dataset1.Tables(0).Rows(intRowIndex)("RecState").ToString()
                r_zip = _dataset1.Tables(0).Rows(intRowIndex)("RecZip").ToString()

                ' Same 4-character split as the payer zip. R_countrycode and countrycode are
                ' reset for each row, so a row with a blank zip gets an empty country code.
                R_countrycode = String.Empty
                ' Same rule as the payer zip: a non-blank recipient zip shorter than four
                ' characters makes Remove throw and fails the whole list.
                If Not String.IsNullOrEmpty(r_zip.Trim()) Then
                    R_countrycode = StringUtil.GetLeft(r_zip, 4)
                    R_countrycode = Replace(R_countrycode, ", ", "")
                    'remove just 4 digits not comma or space
                    r_zip = r_zip.Remove(0, 4)
                End If

                ' When the state is blank or only spaces, the city text is also written into the
                ' state field.
                If String.IsNullOrEmpty(r_state.Trim()) Then r_state = r_city

                r_phone = _dataset1.Tables(0).Rows(intRowIndex)("RecPhone").ToString()
                r_email = _dataset1.Tables(0).Rows(intRowIndex)("RecEmail").ToString()

                ' CBool accepts text such as "True", "False" or numbers, where any non-zero value
                ' is True. A DBNull column becomes empty text, which CBool rejects, so one null
                ' flag fails the entire export.
                v_void = CBool(_dataset1.Tables(0).Rows(intRowIndex)("IsVoid").ToString())
                v_corrected = CBool(_dataset1.Tables(0).Rows(intRowIndex)("IsCorrected").ToString())
                V_fatca = CBool(_dataset1.Tables(0).Rows(intRowIndex)("FATCA").ToString())
                V_tin_IsDiff = CBool(_dataset1.Tables(0).Rows(intRowIndex)("TIN_2").ToString()) '** May not be right

                V_acctnbr = _dataset1.Tables(0).Rows(intRowIndex)("ACCT_NO").ToString
                v_cusip = _dataset1.Tables(0).Rows(intRowIndex)("CUSIP").ToString()

                v_formcode = _dataset1.Tables(0).Rows(intRowIndex)("FORM8949Code").ToString()
                v_propertydescription = _dataset1.Tables(0).Rows(intRowIndex)("PropertyDescription").ToString()
                v_dateacquired = _dataset1.Tables(0).Rows(intRowIndex)("DateAcquired").ToString()
                v_datesold = _dataset1.Tables(0).Rows(intRowIndex)("DateSold").ToString()
                ' Amounts are kept as text here. Below, each is sent through
                ' PrintTaxForms.GetNumber only when non-empty, so a null amount leaves that form
                ' property unset rather than zero.
                v_proceeds = _dataset1.Tables(0).Rows(intRowIndex)("Proceeds").ToString()
                v_costbasis = _dataset1.Tables(0).Rows(intRowIndex)("Costs").ToString()
                v_accruedmarketdiscount = _dataset1.Tables(0).Rows(intRowIndex)("Market").ToString()
                v_washsales = _dataset1.Tables(0).Rows(intRowIndex)("WashSales").ToString()
                v_ShortTerm = CBool(_dataset1.Tables(0).Rows(intRowIndex)("ShortTerm").ToString)
                v_LongTerm = CBool(_dataset1.Tables(0).Rows(intRowIndex)("LongTerm").ToString)
                v_Ordinary = CBool(_dataset1.Tables(0).Rows(intRowIndex)("Ordinary").ToString)
                v_IrsReported = CBool(_dataset1.Tables(0).Rows(intRowIndex)("IrsReported").ToString)
                v_fedwithheld = _dataset1.Tables(0).Rows(intRowIndex)("FedTax").ToString()
                v_noncoveredsecurity = CBool(_dataset1.Tables(0).Rows(intRowIndex)("Noncovered").ToString)
                v_grossproceeds = CBool(_dataset1.Tables(0).Rows(intRowIndex)("GrossProceeds").ToString)
                v_netproceeds = CBool(_dataset1.Tables(0).Rows(intRowIndex)("NetProceeds").ToString)
                v_LossNotAlllowed = CBool(_dataset1.Tables(0).Rows(intRowIndex)("LossNotAllowed").ToString)
                v_ClosedContract = _dataset1.Tables(0).Rows(intRowIndex)("CurrentClosedContract").ToString()
                v_OpenContractPrior = _dataset1.Tables(0).Rows(intRowIndex)("PriorOpenContract").ToString()
                v_OpenContractCurrent = _dataset1.Tables(0).Rows(intRowIndex)("CurrentOpenContract").ToString()
                v_AggregateProfit = _dataset1.Tables(0).Rows(intRowIndex)("AggregateProfit").ToString()
                v_Collectibles = CBool(_dataset1.Tables(0).Rows(intRowIndex)("Collectibles").ToString)
                v_QOF = CBool(_dataset1.Tables(0).Rows(intRowIndex)("QOF").ToString)
                v_Bartering = _dataset1.Tables(0).Rows(intRowIndex)("Bartering").ToString()
                v_State1 = _dataset1.Tables(0).Rows(intRowIndex)("State1").ToString()
                v_StateIDNbr1 = _dataset1.Tables(0).Rows(intRowIndex)("StateIdNo1").ToString()
                v_StateTax1 = _dataset1.Tables(0).Rows(intRowIndex)("StateTax1").ToString()
                v_State2 = _dataset1.Tables(0).Rows(intRowIndex)("State2").ToString()
                v_StateIDNbr2 = _dataset1.Tables(0).Rows(intRowIndex)("StateIdNo2").ToString()
                v_StateTax2 = _dataset1.Tables(0).Rows(intRowIndex)("StateTax2").ToString()

                'PAYER
                form.PAYERS_TIN_ = filerssnein
                ' Payer names are trimmed and cut to 40 characters. First and last names are
                ' tested before trimming, so a value of only spaces still sets an empty name,
                ' while the company name is tested after trimming.
                If Not String.IsNullOrEmpty(filerfirstname) Then form.PAYERS_firstname_ = StringUtil.GetLeft(filerfirstname.Trim(), 40)
                If Not String.IsNullOrEmpty(filerlastname) Then form.PAYERS_lastname_ = StringUtil.GetLeft(filerlastname.Trim(), 40)
                If Not String.IsNullOrEmpty(filercompany.Trim()) Then form.PAYERS_name1_ = StringUtil.GetLeft(filercompany.Trim(), 40)

                If Not String.IsNullOrEmpty(filerAddress1.Trim()) Then form.PAYERS_address1_ = filerAddress1.Trim()
                If Not String.IsNullOrEmpty(filerAddress2.Trim()) Then form.PAYERS_address2_ = filerAddress2.Trim()

                ' City, state, country, zip and phone are always assigned, even when empty, unlike
                ' the optional address, contact and email fields.
                form.PAYERS_city_ = filerCity.Trim()
                form.PAYERS_state_ = filerState.Trim()
                form.PAYERS_country_ = countrycode.Trim()
                form.PAYERS_zip_ = filerZip.Trim()
                form.PAYERS_phone_ = filerPhone

                If Not String.IsNullOrEmpty(filerContact) Then form.PAYERS_contact_name_ = filerContact
                If Not String.IsNullOrEmpty(filerEmail) Then form.PAYERS_email_ = filerEmail

                'RECIPIENT
                form.RECIPIENTS_TIN_ = V_ssn_ein
                ' The recipient first name goes into name1 and the last name into name2. The
                ' middle name is cut to its first character, so a middle name of "Lee" becomes
                ' "L", and the suffix is cut to four characters.
                form.RECIPIENTS_name1_ = StringUtil.GetLeft(R_firstname.Trim(), 40)
                form.RECIPIENTS_middle_ = StringUtil.GetLeft(R_MidName.Trim(), 1)
                form.RECIPIENTS_name2_ = StringUtil.GetLeft(R_lastname.Trim(), 40)
                form.RECIPIENTS_suffix_ = StringUtil.GetLeft(R_Suffix.Trim(), 4)
                form.RECIPIENTS_businessname_ = StringUtil.GetLeft(r_secondaryname.Trim(), 40)
                ' Recipient address lines are trimmed but not truncated, unlike the name fields
                ' above.
                form.RECIPIENTS_address1_ = r_address1.Trim()
                form.RECIPIENTS_address2_ = r_address2.Trim()
                form.RECIPIENTS_city_ = r_city.Trim()
                form.RECIPIENTS_state_ = r_state.Trim()
                form.RECIPIENTS_country_ = R_countrycode.Trim()
                form.RECIPIENTS_ZIP_ = r_zip.Trim()
                If Not String.IsNullOrEmpty(r_phone) Then form.RECIPIENTS_phone_ = r_phone.Trim()
                If Not String.IsNullOrEmpty(r_email) Then form.RECIPIENTS_email_ = r_email.Trim()
                ' Flags are assigned whatever their value, so a False in the row is written to the
                ' form as an explicit False.
                form.VOID_ = v_void
                form.CORRECTED_ = v_corrected
                form.FATCA_filiing_requirement_ = V_fatca
                form._2nd_TIN_not_ = V_tin_IsDiff
                form.Account_number_ = V_acctnbr.Trim() 'Not sure this aligns right
                form.CUSIP_number_ = v_cusip             'And cusip_no could be multiples.
                form.Applicable_checkbox_ = v_formcode.Trim
                form.Description_property_ = v_propertydescription.Trim
                ' Dates are passed on as the row's raw text with no parsing, and only when
                ' non-empty.
                If Not String.IsNullOrEmpty(v_dateacquired) Then form.Date_acquired_ = v_dateacquired
                If Not String.IsNullOrEmpty(v_datesold) Then form.Date_sold_ = v_datesold
                If Not String.IsNullOrEmpty(v_proceeds) Then form.Proceeds_ = PrintTaxForms.GetNumber(v_proceeds)
                If Not String.IsNullOrEmpty(v_costbasis) Then form.Cost_other_basis_ = PrintTaxForms.GetNumber(v_costbasis)
                If Not String.IsNullOrEmpty(v_accruedmarketdiscount) Then form.Accrued_market_discount_ = PrintTaxForms.GetNumber(v_accruedmarketdiscount)
                If Not String.IsNullOrEmpty(v_washsales) Then form.Wash_loss_disallowed_ = PrintTaxForms.GetNumber(v_washsales)
                If Not String.IsNullOrEmpty(v_fedwithheld) Then form.Federal_tax_withheld_ = PrintTaxForms.GetNumber(v_fedwithheld)
                form.Short_term_gain_or_loss_ = v_ShortTerm
                form.Long_term_gain_or_loss_ = v_LongTerm
                form.Ordinary_ = v_Ordinary
                form.Collectibles_ = v_Collectibles
                form.QOF_ = v_QOF
                form.noncovered_security_ = v_noncoveredsecurity
                form.Gross_proceeds_ = v_grossproceeds
                form.Net_proceeds_ = v_netproceeds
                form.loss_not_allowed_1d_ = v_LossNotAlllowed
                form.basis_reported_toIRS_ = v_IrsReported
                ' The contract and bartering amounts follow the same rule as the other amounts:
                ' converted when present and left unset when empty.
                If Not String.IsNullOrEmpty(v_ClosedContract) Then form.Profit_loss_closed_contracts_ = PrintTaxForms.GetNumber(v_ClosedContract)
                If Not String.IsNullOrEmpty(v_OpenContractPrior) Then form.loss_open_contracts_17_ = PrintTaxForms.GetNumber(v_OpenContractPrior)
                If Not String.IsNullOrEmpty(v_OpenContractCurrent) Then form.loss_open_contracts_18_ = PrintTaxForms.GetNumber(v_OpenContractCurrent)
                If Not String.IsNullOrEmpty(v_AggregateProfit) Then form.Aggregate_profit_loss_contracts_ = PrintTaxForms.GetNumber(v_AggregateProfit)
                If Not String.IsNullOrEmpty(v_Bartering) Then form.Bartering_ = PrintTaxForms.GetNumber(v_Bartering)
                ' The form has two state slots, a and b. The names and ID numbers are always
                ' written (trimmed), while each withheld amount is set only when present.
                form.State_name1_ = v_State1.Trim()
                form.State_identification_a_ = v_StateIDNbr1.Trim()
                If Not String.IsNullOrEmpty(v_StateTax1) Then form.State_tax_withheld_a_ = PrintTaxForms.GetNumber(v_StateTax1)
                form.State_name2_ = v_State2.Trim()
                form.State_identification_b_ = v_StateIDNbr2.Trim()
                If Not String.IsNullOrEmpty(v_StateTax2) Then form.State_tax_withheld_b_ = PrintTaxForms.GetNumber(v_StateTax2)

                ' On success the list holds exactly numberOfForms objects, in the same order as
                ' the snapshot rows.
                lst.Add(form)

                MyMsg.FlushMemory()
            Next

            Return lst

        Catch ex As Exception

            ' The log entry carries the exception's message, stack trace and the inner exception's
            ' message if there is one. Returning Nothing lets Efile1099B decide to retry or stop.
            Dim strsubname As String = "1099-B Collect Data"

            Dim strerrmsg As String = ex.Message
            Dim strstack As String = ex.StackTrace
            Dim strinner As String = String.Empty
            If ex.InnerException IsNot Nothing Then
                strinner = ex.InnerException.Message
            End If

            Call BaseExcelExport.WriteLog(strsubname, strerrmsg, strstack, strinner)
            Return Nothing
        End Try
    End Function

End Class
