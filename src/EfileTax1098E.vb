' Builds SQL text that selects 1098-E filers, recipients and form rows, then turns the rows a
' caller has loaded into the shared table Dt into tax-library form objects and exports them as an
' e-file spreadsheet. The query methods only return strings; running them and filling Dt happens
' elsewhere. Prepare1098E replaces the R_SSN and FEDERALID columns of Dt with the output of
' DataEncryption.Decrypt, and GetTaxData passes those columns through unchanged, so whether it
' runs before Efile1098E decides which form of each TIN reaches the file. Dt and BPrintError are
' Shared, so every instance reads and clears the same rows and error flag.
Imports System.IO
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml
Imports TaxSoftware.Library

Public Class EfileTax1098E
    Inherits BaseVm
    ''' <summary>
    ''' Set only by the MdiHostVm constructor.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Set only by the FilerVm constructor.
    ''' </summary>
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Holds the private copy of Dt made by Efile1098E; GetTaxData reads rows only from its first
    ''' table, so it must be filled before GetTaxData runs.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared across all instances; cleared by ClearDtTable and by Efile1098E on both success and
    ''' failure, so rows must be reloaded before each export.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Set to True when Efile1098E fails; nothing here resets it to False.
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
    ''' <summary>
    ''' Each BaseVm override from here through Update returns Nothing and touches no state.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return Nothing
    End Function


    Public Overrides Function CancelEdit() As String
        Return Nothing
    End Function

    Public Overrides Function Add() As String
        Return Nothing
    End Function

    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    Public Overrides Function GetData() As String
        Return Nothing
    End Function
    Public Overrides Function GetData(id As Integer) As String
        Return Nothing
    End Function
    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Return Nothing
    End Function


    Public Overrides Function Update() As Dictionary(Of String, String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns a query listing each US filer with EntityType 'C' that has at least one uncorrected
    ''' 1098-E form. GROUP BY collapses the one row per form produced by the joins into one row per
    ''' filer. isEfiled 0 keeps only forms not yet e-filed, 1 keeps only e-filed forms, and any
    ''' other value applies no e-file filter. isEfiled is passed ByRef but never changed.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfiled As Integer) As String
        Try
            ' The display name falls back to EntityName1 when the first name is empty or null;
            ' otherwise it joins three parts with spaces, so first 'Ann', last null and entity
            ' 'Acme' gives 'Ann  Acme' with two spaces, because IFNULL turns the missing last name
            ' into an empty string.
            Dim query = $"SELECT f.Id, 
                    CASE 
                    WHEN bus.PersNameFirst = '' OR bus.PersNameFirst IS NULL then bus.EntityName1
                    ELSE bus.PersNameFirst || ' ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.EntityName1, '')
                    END EntityName1 
                    FROM Filer f 
                    INNER JOIN Recipient r ON f.id = r.FilerId 
                    INNER JOIN IrsFormData1098E frm ON r.Id = frm.RecipientId 
                    INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                    WHERE bus.AddressCountryCode = 'US' 
                    AND bus.EntityType = 'C' 
                    AND frm.IsCorrected = 0 "


            If isEfiled = 0 Then
                query &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                query &= " And frm.IsEFile = 1 "
            End If

            query &= " GROUP BY f.Id, bus.EntityName1;"

            Return query
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer, ByRef sort As String) As String
        Try
            Dim query As String

            ' The appended joins and WHERE clause use the aliases r and f, so the SQL returned by
            ' RecipientsByForm must define both.
            query = BaseExcelExport.RecipientsByForm() & " INNER JOIN IrsFormData1098E frm ON r.Id = frm.RecipientId "
            ' filerId is concatenated straight into the SQL as a number, not passed as a
            ' parameter.
            query = query & " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " & filerId

            If isEfiled = 0 Then
                query = query & " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                query = query & " And frm.IsEFile = 1 "
            End If
            ' Any sort value not listed, including Nothing, falls back to TIN order, the same as
            ' "TIN"; "Company Name" sorts by EntityName2.
            If sort = "TIN" Then
                query = query & " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                query = query & " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                query = query & " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                query = query & " ORDER BY bus.EntityName2"
            Else
                query = query & " ORDER BY bus.TaxId"
            End If

            Return query
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns a query for one uncorrected form row from the view, matched on its Id; formId is
    ''' inserted as raw text, so it has to be a numeric literal for the SQL to be valid.
    ''' </summary>
    Public Function Prepare1098EByRecipients(ByRef formId As String) As String
        Try
            Dim query = "select viewIrs.* FROM viewForm1098ePerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & formId

            Return query
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns a query for every uncorrected form row of one filer, matched on CompFedId. isEfiled
    ''' is a String compared with 0 and 1, so VB converts it to a number; "0" or "1" adds the
    ''' filter, while a non-numeric value throws and the Catch returns Nothing. The trailing
    ''' semicolon is added only when a filter is added.
    ''' </summary>
    Public Function Prepare1098EByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim query = "select viewIrs.* FROM viewForm1098ePerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            If isEfiled = 0 Then
                query &= " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                query &= " And viewIrs.IsEFile = 1;"
            End If

            Return query
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub ClearDtTable()
        ' Removes the rows but keeps the columns, so a later fill reuses the same schema.
        Dt.Clear()
    End Sub

    Public Sub Prepare1098E()
        ' Each row of Dt is rewritten in place; the loop stops at Rows.Count - 1, so an empty
        ' table is a no-op.
        For i = 0 To Dt.Rows.Count - 1
            Dt.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i).Item("R_SSN").ToString())
            Dt.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i).Item("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Returns the path of the spreadsheet in the user temp folder on success, or String.Empty on
    ''' any failure, so callers can tell the cases apart by the empty string.
    ''' </summary>
    Public Function Efile1098E() As String
        Try
            ' Create Dataset table out of datareader
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()

            ' DataTable.Copy takes both schema and rows, so clearing the shared Dt a few lines
            ' later does not remove the rows that are about to be exported.
            Dim dt1 = Dt.Copy

            _dataset1.Tables.Add(dt1)
            DtListbox.Clear()
            Dt.Clear()

            MyMsg.FlushMemory()

            Dim fileName = "1098E_forEfile.xlsx"
            ' The working file goes to the temp folder under a "1098E-" prefix; a copy under
            ' fileName is placed in EfileFolderPath afterwards.
            Dim saveFilePath As String = Path.Combine(UserTempPath, "1098E-" & EfileSpreadsheet)

            Dim efileTaxData As New List(Of Object)
            ' get tax data collection based on tax library interfaces
            efileTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)

            ' try again if first attempt failed.
            If efileTaxData Is Nothing Then
                ' GetTaxData logs and returns Nothing on any exception, so one retry is made
                ' before giving up; a second failure throws into the Catch below, which reports
                ' it.
                efileTaxData = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If efileTaxData Is Nothing Then
                Throw New InvalidOperationException("1098-E tax data could not be collected. See the log for details.")
            End If
            Dim exporter As New ImportExport.Efile.ExportExcelData
            ' export tax data to spreadsheet
            exporter.Export(efileTaxData, saveFilePath, Nothing, Nothing)

            MyMsg.FlushMemory()

            ' Overwrite is True, so a spreadsheet left by an earlier export is replaced.
            File.Copy(saveFilePath, Path.Combine(EfileFolderPath, fileName), True)

            _dataset1.Tables(0).Clear()

            Return saveFilePath
        Catch ex As Exception
            ' On failure the message is shown, the shared error flag is raised, all tables are
            ' emptied and the exception, with any inner message, is written to the log.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            BaseExcelExport.WriteLog("1098-E Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds one late-bound tax-library object per row, created from the interface name "I_1098_E"
    ''' for the software tax year, and sets its properties from the row. Empty source values are
    ''' skipped, so those properties keep whatever the new object holds. Any exception on any row
    ''' discards the whole list and returns Nothing after logging.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim interfaceData As New List(Of Object)
        Dim tin As String
        Dim firstName As String
        Dim lastName As String
        Dim name2 As String
        Dim addrLine1 As String
        Dim addrLine2 As String
        Dim city As String
        Dim state As String
        Dim zip As String
        Dim country As String = String.Empty
        Dim phone As String
        Dim filerContactName As String
        Dim filerContactEmail As String
        Dim recTIN As String
        Dim recFirstName As String
        Dim recMiddleName As String
        Dim recLastName As String
        Dim recSuffix As String
        Dim recName2 As String
        Dim recAddrLine1 As String
        Dim recAddrLine2 As String
        Dim recCity As String
        Dim recState As String
        Dim recZip As String
        Dim recCountry As String = String.Empty
        Dim recPhone As String
        Dim recEmail As String
        Dim isVoid As Boolean
        Dim isCorrected As Boolean
        Dim isFeeIncluded As Boolean
        Dim accountNum As String
        Dim interestAmount As String

        ' Create 1098-E form interfaces in list collection
        Dim taxYear As Short = Convert.ToInt16(SoftwareTaxYear)
        Try

            For i = 0 To numberOfForms - 1
                Dim tax As Object = FireFormInterfaces.FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1098_E")

                tin = _dataset1.Tables(0).Rows(i).Item("FEDERALID").ToString
                firstName = _dataset1.Tables(0).Rows(i).Item("P_firstname").ToString
                lastName = _dataset1.Tables(0).Rows(i).Item("P_lastname").ToString
                name2 = _dataset1.Tables(0).Rows(i).Item("P_NAME2").ToString
                addrLine1 = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN1").ToString
                addrLine2 = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN2").ToString
                city = _dataset1.Tables(0).Rows(i).Item("FilerCity").ToString
                state = _dataset1.Tables(0).Rows(i).Item("FilerState").ToString
                zip = _dataset1.Tables(0).Rows(i).Item("FilerZip").ToString
                country = String.Empty

                ' The stored ZIP carries a country prefix in its first four characters: for "US,
                ' 12345" the country becomes "US" once ", " is removed, and Remove(0, 4) leaves
                ' "12345". A non-empty value shorter than four characters makes Remove throw,
                ' which fails the whole batch.
                If Not String.IsNullOrEmpty(zip.Trim) Then
                    country = StringUtil.GetLeft(zip, 4)
                    country = Replace(country, ", ", "")
                    zip = zip.Remove(0, 4)
                End If

                phone = _dataset1.Tables(0).Rows(i).Item("Phone").ToString
                filerContactName = _dataset1.Tables(0).Rows(i).Item("CompContactName").ToString
                filerContactEmail = _dataset1.Tables(0).Rows(i).Item("CompContactEmail").ToString
                recTIN = _dataset1.Tables(0).Rows(i).Item("R_SSN").ToString
                recFirstName = _dataset1.Tables(0).Rows(i).Item("R_FNAME").ToString
                recMiddleName = _dataset1.Tables(0).Rows(i).Item("R_MNAME").ToString
                recLastName = _dataset1.Tables(0).Rows(i).Item("R_LNAME").ToString
                recSuffix = _dataset1.Tables(0).Rows(i).Item("R_SUFFIX").ToString
                recName2 = _dataset1.Tables(0).Rows(i).Item("R_NAME2").ToString
                recAddrLine1 = _dataset1.Tables(0).Rows(i).Item("RecAddress1").ToString
                recAddrLine2 = _dataset1.Tables(0).Rows(i).Item("RecAddress2").ToString
                recCity = _dataset1.Tables(0).Rows(i).Item("RecCity").ToString
                recState = _dataset1.Tables(0).Rows(i).Item("RecState").ToString
                recZip = _dataset1.Tables(0).Rows(i).Item("RecZip").ToString
                recCountry = String.Empty

                If Not String.IsNullOrEmpty(recZip.Trim) Then
                    recCountry = StringUtil.GetLeft(recZip, 4)
                    recCountry = Replace(recCountry, ", ", "")
                    recZip = recZip.Remove(0, 4)
                End If

                ' When the recipient has no state, the city value is sent in the state field
                ' instead.
                If String.IsNullOrEmpty(recState.Trim) Then
                    recState = recCity
                End If

                recPhone = _dataset1.Tables(0).Rows(i).Item("RecPhone").ToString
                recEmail = _dataset1.Tables(0).Rows(i).Item("RecEmail").ToString
                ' CBool parses the text form of the column, so "True", "False" or numeric text
                ' work, while a null column gives an empty string and throws, failing the whole
                ' batch.
                isVoid = CBool(_dataset1.Tables(0).Rows(i).Item("IsVoid").ToString)
                isCorrected = CBool(_dataset1.Tables(0).Rows(i).Item("IsCorrected").ToString)
                isFeeIncluded = CBool(_dataset1.Tables(0).Rows(i).Item("FeeIncluded").ToString)
                accountNum = _dataset1.Tables(0).Rows(i).Item("ACCT_NO").ToString
                interestAmount = _dataset1.Tables(0).Rows(i).Item("INTEREST").ToString

                If Not String.IsNullOrEmpty(tin) Then
                    tax.LENDERS_TIN_ = tin
                End If
                ' Lender names are trimmed and cut to 40 characters. The emptiness checks here
                ' test the untrimmed value, so a whitespace-only name passes and is assigned as an
                ' empty string.
                If Not String.IsNullOrEmpty(firstName) Then
                    tax.LENDERS_firstname_ = StringUtil.GetLeft(firstName.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(lastName) Then
                    tax.LENDERS_lastname_ = StringUtil.GetLeft(lastName.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(name2) Then
                    tax.LENDERS_name1_ = StringUtil.GetLeft(name2.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(addrLine1) Then
                    tax.LENDERS_street_address1_ = addrLine1.Trim
                End If
                If Not String.IsNullOrEmpty(addrLine2) Then
                    tax.LENDERS_street_address2_ = addrLine2.Trim
                End If
                If Not String.IsNullOrEmpty(city) Then
                    tax.LENDERS_city_ = city.Trim
                End If
                If Not String.IsNullOrEmpty(state) Then
                    tax.LENDERS_state_ = state.Trim
                End If
                If Not String.IsNullOrEmpty(country) Then
                    tax.LENDERS_country_ = country.Trim
                End If
                If Not String.IsNullOrEmpty(zip) Then
                    tax.LENDERS_postal_code_ = zip.Trim
                End If
                If Not String.IsNullOrEmpty(phone) Then
                    tax.LENDERS_telephone_number_ = phone
                End If
                If Not String.IsNullOrEmpty(filerContactName) Then
                    tax.LENDERS_contact_name_ = filerContactName
                End If
                If Not String.IsNullOrEmpty(filerContactEmail) Then
                    tax.LENDERS_email_ = filerContactEmail
                End If
                If Not String.IsNullOrEmpty(recTIN) Then
                    tax.BORROWERS_TIN_ = recTIN
                End If
                ' Recipient checks trim before testing, so whitespace-only values are skipped.
                ' Names and business name are cut to 40 characters, the middle name to 1 and the
                ' suffix to 4.
                If Not String.IsNullOrEmpty(recFirstName.Trim) Then
                    tax.BORROWERS_name1_ = StringUtil.GetLeft(recFirstName.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(recMiddleName.Trim) Then
                    tax.BORROWERS_middle_ = StringUtil.GetLeft(recMiddleName.Trim, 1)
                End If
                If Not String.IsNullOrEmpty(recLastName.Trim) Then
                    tax.BORROWERS_name2_ = StringUtil.GetLeft(recLastName.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(recSuffix.Trim) Then
                    tax.BORROWERS_suffix_ = StringUtil.GetLeft(recSuffix.Trim, 4)
                End If
                If Not String.IsNullOrEmpty(recName2.Trim) Then
                    tax.BORROWERS_businessname_ = StringUtil.GetLeft(recName2.Trim, 40)
                End If
                If Not String.IsNullOrEmpty(recAddrLine1.Trim) Then
                    tax.BORROWERS_address1_ = recAddrLine1.Trim
                End If
                If Not String.IsNullOrEmpty(recAddrLine2.Trim) Then
                    tax.BORROWERS_address2_ = recAddrLine2.Trim
                End If
                If Not String.IsNullOrEmpty(recCity) Then
                    tax.BORROWERS_city_ = recCity.Trim
                End If
                If Not String.IsNullOrEmpty(recState) Then
                    tax.BORROWERS_state_ = recState.Trim
                End If
                If Not String.IsNullOrEmpty(recCountry) Then
                    tax.BORROWERS_country_ = recCountry.Trim
                End If
                If Not String.IsNullOrEmpty(recZip) Then
                    tax.BORROWERS_ZIP_ = recZip.Trim
                End If
                If Not String.IsNullOrEmpty(recPhone) Then
                    tax.BORROWERS_phone_ = recPhone.Trim
                End If
                If Not String.IsNullOrEmpty(recEmail) Then
                    tax.BORROWERS_email_ = recEmail.Trim
                End If
                ' VOID_ and CORRECTED_ are assigned on every row, even when False, unlike the
                ' optional text fields.
                tax.VOID_ = isVoid
                tax.CORRECTED_ = isCorrected
                If Not String.IsNullOrEmpty(accountNum) Then
                    tax.Account_number_ = accountNum.Trim
                End If
                ' The FeeIncluded flag is assigned on every row to loan_origination_fees_.
                tax.loan_origination_fees_ = isFeeIncluded
                If Not String.IsNullOrEmpty(interestAmount) Then
                    ' The interest text is converted by PrintTaxForms.GetNumber before it is
                    ' assigned, not passed as a string.
                    tax.Student_loan_interest_ = PrintTaxForms.GetNumber(interestAmount)
                End If

                interfaceData.Add(tax)
                ' Memory is flushed after each form object, so large batches pay this cost once
                ' per row.
                MyMsg.FlushMemory()
            Next
            Return interfaceData
        Catch ex As Exception
            BaseExcelExport.WriteLog("1098-E Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return Nothing
        End Try


    End Function
End Class
