' Builds SQL text for selecting 1098-T filers, recipients and forms, decrypts identifiers held in
' the shared Dt table, and turns those rows into a spreadsheet for electronic filing. The query
' functions only return SQL strings; the caller runs them and fills Dt. Prepare1098T then decrypts
' the R_SSN and FEDERALID columns in place. Efile1098T copies Dt into a private dataset, empties
' Dt, builds one form object per row through GetTaxData, and writes them to an Excel file. Because
' Dt and BPrintError are Shared, every instance reads and clears the same table and error flag.
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' View model for 1098-T e-filing. The BaseVm overrides are stubs; the work happens in the query
''' builders and the export methods below.
''' </summary>
Public Class EfileTax1098T
    Inherits BaseVm

    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Shared across all instances. Callers fill it from the SQL built below, and Efile1098T
    ''' empties it once it has taken a copy.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Efile1098T sets this to True when an export fails. Nothing in this file sets it back to
    ''' False, so callers must reset it before a new run if they test it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Public Filers As New System.Collections.Generic.List(Of FilerVm)
    ''' <summary>
    ''' Holds the private copy of Dt for one export. GetTaxData reads rows only from Tables(0).
    ''' </summary>
    Private _dataset1 As DataSet
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Efile1098T clears this on both the success path and the failure path.
    ''' </summary>
    Protected DtListbox As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Each constructor stores only its own argument. The other reference stays Nothing.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub
    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' This override and the others through Update return Nothing, so any BaseVm caller gets no
    ''' validation errors, messages or data from this class.
    ''' </summary>
    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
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

    Public Overrides Function GetPayerData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function Update() As System.Collections.Generic.Dictionary(Of String, String)
        Return Nothing
    End Function
    'Get Filer by 1098t form type
    Public Function GetFilerByFormType(ByRef isEfiled As Int32) As String
        ' Returns query text and runs nothing. The joins yield one row per non-corrected 1098-T
        ' form belonging to a US filer whose entity type is 'C'. isEfiled is passed ByRef but is
        ' never changed.
        Try
            Dim sSqlStatement As String

            sSqlStatement = "SELECT f.Id, bus.EntityName1 
                    FROM Filer f 
                    INNER JOIN Recipient r ON f.id = r.FilerId 
                    INNER JOIN IrsFormData1098t frm ON r.Id = frm.RecipientId 
                    INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId 
                    WHERE bus.AddressCountryCode = 'US' 
                    AND bus.EntityType = 'C' 
                    AND frm.IsCorrected = 0 "
            ' An isEfiled of 0 keeps only forms not yet e-filed, and 1 keeps only e-filed forms.
            ' Any other value, for example 2, adds no filter, so both kinds are returned.
            If isEfiled = 0 Then
                sSqlStatement = sSqlStatement &
                                " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                sSqlStatement = sSqlStatement &
                              " And frm.IsEFile = 1 "
            End If
            ' The joins give one row per form, so a filer with three forms would appear three
            ' times. GROUP BY reduces that to one row per filer Id and name.
            sSqlStatement = sSqlStatement &
                " GROUP BY f.Id, bus.EntityName1;"
            Return sSqlStatement

        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try

    End Function

    'Get Recipients per filer by form type
    Public Function GetRecipientByFormType(ByRef filerId As Int32, ByRef isEfiled As Int32,
                                           ByRef sort As String) As String
        Try
            Dim sSqlStatement As String
            ' The appended clauses use the aliases r and f, so the base text from RecipientsByForm
            ' must define both and must end where another INNER JOIN is valid.
            sSqlStatement = BaseExcelExport.RecipientsByForm()

            sSqlStatement = sSqlStatement & " INNER JOIN IrsFormData1098t frm ON r.Id = frm.RecipientId "

            ' filerId is an Int32, so only its numeric text is added to the WHERE clause.
            sSqlStatement = sSqlStatement &
                            " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId" +
                            " WHERE frm.IsCorrected = 0 and f.id = " & filerId

            If isEfiled = 0 Then
                sSqlStatement = sSqlStatement &
                                " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                sSqlStatement = sSqlStatement &
                              " And frm.IsEFile = 1 "
            End If
            ' A sort value that matches none of the listed options falls back to TaxId, the same
            ' as "TIN". "Company Name" sorts by EntityName2.
            If sort = "TIN" Then
                sSqlStatement = sSqlStatement + " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                sSqlStatement = sSqlStatement + " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                sSqlStatement = sSqlStatement + " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                sSqlStatement = sSqlStatement + " ORDER BY bus.EntityName2"
            Else
                sSqlStatement = sSqlStatement + " ORDER BY bus.TaxId"
            End If

            Return sSqlStatement

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try

    End Function

    'Get form 1098-T by form id
    Public Function Prepare1098TByRecipients(ByRef formId As String) As String
        ' Long.Parse turns text such as " 42 " into 42 before it goes into the SQL. Text that is
        ' not a number, such as "abc", throws, and the Catch returns Nothing without showing a
        ' message.
        Try
            Dim sSqlStatement As String
            sSqlStatement = "select viewIrs.* FROM viewForm1098tPerRecipientPerFiler viewIrs 
                    WHERE viewIrs.IsCorrected = 0 And viewIrs.Id = " & Long.Parse(formId)
            Return sSqlStatement

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    'Get form 1098-T by filer id
    Public Function Prepare1098TByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        ' filerId is parsed the same way and compared with CompFedId. If it cannot be parsed, the
        ' method returns Nothing.
        Try
            Dim sSqlStatement As String
            sSqlStatement = "select viewIrs.* FROM viewForm1098tPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & Long.Parse(filerId)

            ' isEfiled arrives as text and is converted for the comparison with 0 and 1. For "0"
            ' or "1" a filter and a closing semicolon are added; any other numeric text adds no
            ' filter.
            If isEfiled = 0 Then
                sSqlStatement = sSqlStatement &
                                " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                sSqlStatement = sSqlStatement &
                              " And viewIrs.IsEFile = 1;"
            End If
            Return sSqlStatement

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes the rows of the shared table but keeps its columns for the next fill.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Run this once for each fill of Dt. Each call replaces R_SSN and FEDERALID with the decrypted
    ''' form of their current text, and GetTaxData copies both values onto the form unchanged.
    ''' </summary>
    Public Sub Prepare1098T()
        For i = 0 To Dt.Rows.Count - 1
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Returns the path of the temp spreadsheet on success and String.Empty on any failure. After a
    ''' failure, BPrintError is True and the reason is in the log.
    ''' </summary>
    Public Function Efile1098T() As String
        Try
            'Declare filename string
            Dim sFilename As String
            Dim sPathFile As String
            'Initialize dataset
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            'Copy datatable
            Dim dtSource1098 As DataTable = Dt.Copy()

            'Add Dt datatable to dataset
            _dataset1.Tables.Add(dtSource1098)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            'Prepare the filename
            sFilename = "1098T_forEfile.xlsx"
            ' The temp file name is the EfileSpreadsheet setting with a "1098T-" prefix.
            sPathFile = System.IO.Path.Combine(BaseVm.UserTempPath, "1098T-" & BaseVm.EfileSpreadsheet)

            'Prepare 1098T data
            Dim taxDataList As New Generic.List(Of Object)

            'Collect Tax data
            taxDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)

            'Try one more time
            If taxDataList Is Nothing Then
                ' GetTaxData returns Nothing on any exception, so this makes a second attempt over
                ' the same rows. A second Nothing throws, and the Catch below reports and logs
                ' that failure.
                taxDataList = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            If taxDataList Is Nothing Then
                Throw New InvalidOperationException("1098-T tax data could not be collected. See the log for details.")
            End If

            Dim exportExcel As New ImportExport.Efile.ExportExcelData
            ' The two Nothing arguments are optional export settings that are left unset.
            exportExcel.Export(taxDataList, sPathFile, Nothing, Nothing)
            MyMsg.FlushMemory()
            ' The destination name is fixed and overwrite is True, so each run replaces the
            ' previous file in the e-file folder.
            System.IO.File.Copy(sPathFile, System.IO.Path.Combine(BaseVm.EfileFolderPath, sFilename), True)
            ' Frees the copied rows once the file exists. The returned path still points at the
            ' temp file.
            _dataset1.Tables(0).Clear()
            Return sPathFile

        Catch ex As Exception
            ' Any failure before this point lands here, including a failed file copy, so a
            ' spreadsheet may already sit in the temp folder even though String.Empty is returned.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare Tax Data")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            'Clear dataset
            _dataset1.Tables(0).Clear()
            MyMsg.FlushMemory()
            ' Records the inner exception message when there is one and an empty string otherwise.
            BaseExcelExport.WriteLog("1098-T Create Data List", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return String.Empty
        End Try
    End Function
#Region "Private Methods"
    ''' <summary>
    ''' Builds one late-bound form object per row, reading rows 0 through numberOfForms - 1 of
    ''' _dataset1.Tables(0). Any exception is logged and Nothing is returned, and the forms built so
    ''' far are dropped.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)

        Dim forms As New Generic.List(Of Object)
        Dim filerCountry As String = String.Empty
        Dim recCountry As String = String.Empty

        Dim taxYear As Int16 = Convert.ToInt16(BaseVm.SoftwareTaxYear)
        Dim taxForm As Object = Nothing
        Dim ein As String
        Dim filerName1 As String
        Dim filerAddress1 As String
        Dim filerAddress2 As String
        Dim filerCity As String
        Dim filerState As String
        Dim filerZip As String

        Dim phone As String

        Dim contactName As String
        Dim contactEmail As String
        Dim rTin As String
        Dim rFname As String
        Dim rMname As String
        Dim rLname As String
        Dim rSuffix As String
        Dim rAddress1 As String
        Dim rAddress2 As String
        Dim rCity As String
        Dim rState As String
        Dim rZip As String

        Dim recPhone As String
        Dim recEmail As String
        Dim isVoid As Boolean
        Dim isCorrected As Boolean
        Dim isValidSsn As Boolean
        Dim isAcademicPeriod As Boolean
        Dim isHalfTime As Boolean
        Dim isGraduate As Boolean
        Dim acctNum As String
        Dim tuition As String
        Dim adjusted As String
        Dim grants As String
        Dim amtAdjustPriorYear As String
        Dim amtRefund As String

        Try
            For number = 0 To numberOfForms - 1
                'Create new instance
                taxForm = FireFormInterfaces.FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1098_T")
                ' Resetting the countries for each row stops a country from the previous row being
                ' carried over when this row's zip is blank.
                filerCountry = String.Empty
                recCountry = String.Empty

                'Set the filer values
                ein = _dataset1.Tables(0).Rows(number)("FEDERALID").ToString()
                filerName1 = _dataset1.Tables(0).Rows(number)("P_NAME2").ToString()
                filerAddress1 = _dataset1.Tables(0).Rows(number)("P_ADDRLN1").ToString()
                filerAddress2 = _dataset1.Tables(0).Rows(number)("P_ADDRLN2").ToString()
                filerCity = _dataset1.Tables(0).Rows(number)("FilerCity").ToString()
                filerState = _dataset1.Tables(0).Rows(number)("FilerState").ToString()
                filerZip = _dataset1.Tables(0).Rows(number)("FilerZip").ToString()

                ' The zip column is expected to begin with a four-character country prefix. For
                ' "US, 12345", GetLeft gives "US, ", the Replace leaves "US", and Remove leaves
                ' "12345". A non-blank zip shorter than four characters makes Remove throw, and
                ' the whole list is then discarded.
                If Not String.IsNullOrEmpty(filerZip.Trim()) Then
                    filerCountry = StringUtil.GetLeft(filerZip, 4)
                    filerCountry = Replace(filerCountry, ", ", "")
                    filerZip = filerZip.Remove(0, 4)
                End If

                phone = _dataset1.Tables(0).Rows(number)("Phone").ToString()
                contactName = _dataset1.Tables(0).Rows(number)("CompContactName").ToString()
                contactEmail = _dataset1.Tables(0).Rows(number)("CompContactEmail").ToString()

                'Set the Recipient values
                rTin = _dataset1.Tables(0).Rows(number)("R_SSN").ToString()
                rFname = _dataset1.Tables(0).Rows(number)("R_FNAME").ToString()
                rMname = _dataset1.Tables(0).Rows(number)("R_MNAME").ToString()
                rLname = _dataset1.Tables(0).Rows(number)("R_LNAME").ToString()
                rSuffix = _dataset1.Tables(0).Rows(number)("R_SUFFIX").ToString()
                rAddress1 = _dataset1.Tables(0).Rows(number)("RecAddress1").ToString()
                rAddress2 = _dataset1.Tables(0).Rows(number)("RecAddress2").ToString()
                rCity = _dataset1.Tables(0).Rows(number)("RecCity").ToString()
                rState = _dataset1.Tables(0).Rows(number)("RecState").ToString()
                rZip = _dataset1.Tables(0).Rows(number)("RecZip").ToString()

                ' The recipient zip is split the same way as the filer zip.
                If Not String.IsNullOrEmpty(rZip.Trim()) Then
                    recCountry = StringUtil.GetLeft(rZip, 4)
                    recCountry = Replace(recCountry, ", ", "")
                    rZip = rZip.Remove(0, 4)
                End If

                ' When the state is blank, the city value is also used as the state.
                If String.IsNullOrEmpty(rState.Trim()) Then
                    rState = rCity
                End If

                recPhone = _dataset1.Tables(0).Rows(number)("RecPhone").ToString()
                recEmail = _dataset1.Tables(0).Rows(number)("RecEmail").ToString()

                ' A CType from text to Boolean accepts "True" or "False" and numeric text such as
                ' "1". A DBNull value becomes "", which throws and ends the whole collection.
                isVoid = CType(_dataset1.Tables(0).Rows(number)("IsVoid").ToString(), Boolean)
                isCorrected = CType(_dataset1.Tables(0).Rows(number)("IsCorrected").ToString(), Boolean)
                isValidSsn = CType(_dataset1.Tables(0).Rows(number)("IsValidSsn").ToString(), Boolean)
                isAcademicPeriod = CType(_dataset1.Tables(0).Rows(number)("IsAcademicPeriod").ToString(), Boolean)
                isHalfTime = CType(_dataset1.Tables(0).Rows(number)("IsHalfTime").ToString(), Boolean)
                isGraduate = CType(_dataset1.Tables(0).Rows(number)("IsGraduate").ToString(), Boolean)
                acctNum = _dataset1.Tables(0).Rows(number)("ACCT_NO").ToString()
                tuition = _dataset1.Tables(0).Rows(number)("Tuition").ToString()
                adjusted = _dataset1.Tables(0).Rows(number)("Adjusted").ToString()
                grants = _dataset1.Tables(0).Rows(number)("Grants").ToString()
                amtAdjustPriorYear = _dataset1.Tables(0).Rows(number)("AmtAdjustPriorYear").ToString()
                amtRefund = _dataset1.Tables(0).Rows(number)("AmtRefund").ToString()

                'Assign values to properties
                If Not String.IsNullOrEmpty(ein) Then
                    taxForm.FILERS_employer_ID_no_ = ein
                End If

                If Not String.IsNullOrEmpty(filerName1) Then
                    ' The filer name is trimmed and then cut to 80 characters.
                    taxForm.FILERS_Name1_ = StringUtil.GetLeft(filerName1.Trim(), 80)
                End If
                If Not String.IsNullOrEmpty(filerAddress1) Then
                    taxForm.FILERS_address_1_ = filerAddress1.Trim()
                End If
                If Not String.IsNullOrEmpty(filerAddress2) Then
                    taxForm.FILERS_address_2_ = filerAddress2.Trim()
                End If
                If Not String.IsNullOrEmpty(filerCity) Then
                    taxForm.FILERS_city_ = filerCity.Trim()
                End If
                If Not String.IsNullOrEmpty(filerState) Then
                    taxForm.FILERS_state_ = filerState.Trim()
                End If
                If Not String.IsNullOrEmpty(filerCountry) Then
                    taxForm.FILERS_country_ = filerCountry.Trim()
                End If
                If Not String.IsNullOrEmpty(filerZip) Then
                    taxForm.FILERS_zip_ = filerZip.Trim()
                End If
                If Not String.IsNullOrEmpty(phone) Then
                    taxForm.FILERS_telephone_number_ = phone
                End If
                If Not String.IsNullOrEmpty(contactName) Then
                    taxForm.FILERS_contact_name_ = contactName
                End If
                If Not String.IsNullOrEmpty(contactEmail) Then
                    taxForm.FILERS_email_ = contactEmail
                End If
                If Not String.IsNullOrEmpty(rTin) Then
                    taxForm.STUDENTS_TIN_ = rTin
                End If
                ' Boolean flags are always assigned, unlike the text fields.
                taxForm.TIN_verification_ = isValidSsn
                ' Recipient names are trimmed before the empty test, so whitespace-only values are
                ' skipped. First and last names are cut to 40 characters, the middle name to one
                ' initial, and the suffix to 4 characters.
                If Not String.IsNullOrEmpty(rFname.Trim()) Then
                    taxForm.STUDENTS_Name1_ = StringUtil.GetLeft(rFname.Trim(), 40)
                End If
                If Not String.IsNullOrEmpty(rMname.Trim()) Then
                    taxForm.STUDENTS_middle_ = StringUtil.GetLeft(rMname.Trim(), 1)
                End If
                If Not String.IsNullOrEmpty(rLname.Trim()) Then
                    taxForm.STUDENTS_Name2_ = StringUtil.GetLeft(rLname.Trim(), 40)
                End If
                If Not String.IsNullOrEmpty(rSuffix.Trim()) Then
                    taxForm.STUDENTS_suffix_ = StringUtil.GetLeft(rSuffix.Trim(), 4)
                End If
                If Not String.IsNullOrEmpty(rAddress1.Trim()) Then
                    taxForm.STUDENTS_address_1_ = rAddress1.Trim()
                End If
                If Not String.IsNullOrEmpty(rAddress2.Trim()) Then
                    taxForm.STUDENTS_address_2_ = rAddress2.Trim()
                End If
                If Not String.IsNullOrEmpty(rCity) Then
                    taxForm.STUDENTS_city_ = rCity.Trim()
                End If
                If Not String.IsNullOrEmpty(rState) Then
                    taxForm.STUDENTS_state_ = rState.Trim()
                End If
                If Not String.IsNullOrEmpty(recCountry) Then
                    taxForm.STUDENTS_country_ = recCountry.Trim()
                End If

                If Not String.IsNullOrEmpty(rZip) Then
                    taxForm.STUDENTS_zip_ = rZip.Trim()
                End If

                If Not String.IsNullOrEmpty(recPhone) Then
                    taxForm.Recipient_phone_ = recPhone.Trim()
                End If
                If Not String.IsNullOrEmpty(recEmail) Then
                    taxForm.Recipient_email_ = recEmail.Trim()
                End If
                ' VOID_ and CORRECTED_ come straight from the row. The SQL builders above only
                ' select rows where IsCorrected is 0.
                taxForm.VOID_ = isVoid
                taxForm.CORRECTED_ = isCorrected

                If Not String.IsNullOrEmpty(acctNum) Then
                    taxForm.Service_Provider_Acct_No_ = acctNum.Trim()
                End If
                ' The IsAcademicPeriod column drives the includes_amounts_ checkbox.
                taxForm.includes_amounts_ = isAcademicPeriod
                taxForm.half_time_student_ = isHalfTime
                taxForm.graduate_student_ = isGraduate

                If Not String.IsNullOrEmpty(tuition) Then
                    ' Amounts arrive as text and are converted by PrintTaxForms.GetNumber before
                    ' they are assigned.
                    taxForm.Payments_received_ = PrintTaxForms.GetNumber(tuition)
                End If
                If Not String.IsNullOrEmpty(adjusted) Then
                    taxForm.Adjustments_prior_year_ = PrintTaxForms.GetNumber(adjusted)
                End If
                If Not String.IsNullOrEmpty(grants) Then
                    taxForm.Scholarships_grants_ = PrintTaxForms.GetNumber(grants)
                End If

                If Not String.IsNullOrEmpty(amtAdjustPriorYear) Then
                    taxForm.Adjustments_scholarships_ = PrintTaxForms.GetNumber(amtAdjustPriorYear)
                End If
                If Not String.IsNullOrEmpty(amtRefund) Then
                    taxForm.contract_reimb_refund_ = PrintTaxForms.GetNumber(amtRefund)
                End If

                'Add form to the list
                forms.Add(taxForm)
                MyMsg.FlushMemory()

            Next

            Return forms
        Catch ex As Exception
            BaseExcelExport.WriteLog("1098-T Collect Data", ex.Message, ex.StackTrace, If(ex.InnerException IsNot Nothing, ex.InnerException.Message, String.Empty))
            Return Nothing
        End Try

    End Function
#End Region


End Class
