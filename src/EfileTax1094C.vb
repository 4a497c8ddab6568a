' Turns the 1094-C rows held in the shared table Dt into late-bound 1094-C form objects and writes
' them to an e-file spreadsheet. Prepare1094C expects Dt to already hold rows, and rewrites each
' federal ID and filer state in place. Efile1094C then copies Dt into a private DataSet, clears Dt
' and asks GetTaxData to build one I_1094_C object per copied row. The objects are appended to the
' shared EfileFormsVm.Result1095C list, exported to Excel under the user temp path and copied into
' the e-file folder. Option Strict Off is needed because the forms are typed As Object, so every
' property assignment on them is late-bound. Prepare1094CByFiler separately builds the SQL text
' that selects uncorrected rows for one filer.
Option Strict Off
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.DataTable
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Interface
Imports ImportExport.Efile
Imports FireFormInterfaces
Imports System.IO
Imports System.Globalization


''' <summary>
''' Dt, DtTaxStates, DtTax and BPrintError are Shared, so every instance of this view model reads
''' and clears the same tables and flag. The per-instance fields hold only the host or filer passed
''' to a constructor and working tables.
''' </summary>
Public Class EfileTax1094C
    Inherits BaseVm

    ''' <summary>
    ''' Assigned only by the MdiHostVm constructor. It stays Nothing when the object is built
    ''' through either of the other two constructors.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm

    Public Sub New(currentMdiHostVm As MdiHostVm)
        Me._currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Assigned only by the FilerVm constructor and left Nothing otherwise. It is Protected, so
    ''' derived classes can read the filer passed in.
    ''' </summary>
    Protected CurrFilerVm As FilerVm

    Public Sub New(currentFilerVm As FilerVm)
        Me.CurrFilerVm = currentFilerVm
    End Sub

    ''' <summary>
    ''' Leaves both _currMdiHostVm and CurrFilerVm as Nothing. None of the e-file methods in this
    ''' class read either field, so this form is enough for Prepare1094C and Efile1094C.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Holds the selected 1094-C rows shared across all instances. Prepare1094C rewrites its
    ''' FEDERALID and FilerState values in place. Efile1094C copies it and then empties it, so the
    ''' rows must be present before Efile1094C runs. DataTable.Clear removes rows but keeps the
    ''' columns, so later loads reuse the same schema.
    ''' </summary>
    Public Shared Dt As New DataTable
    Public Shared DtTaxStates As DataTable
    Public Shared DtTax As DataTable

#Region "Variables"

    ''' <summary>
    ''' Efile1094C sets this to True when building or exporting fails. Nothing in this class sets it
    ''' back to False, so it stays True across later calls until other code resets it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' Rebuilt by each Efile1094C call from a copy of Dt. GetTaxData reads every value from
    ''' Tables(0) of this set, so GetTaxData depends on Efile1094C having filled it first.
    ''' </summary>
    Private _dataset1 As DataSet
    Public Vm As EfileFormsVm

    Protected DtWorking As New DataTable
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Efile1094C empties this table before building forms and again on failure, so it never
    ''' carries rows from an earlier e-file run.
    ''' </summary>
    Protected DtListbox As New DataTable

    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable

    Public StrWhere As String = "0"
    Public Filers As New List(Of FilerVm)

#End Region

    ''' <summary>
    ''' Returns a new, empty dictionary on every call, so callers never receive any entries from
    ''' this view model's validation.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' May not need this.
    ''' </summary>
    Public Overrides Function CancelEdit() As String
    End Function

    Public Overrides Function Add() As String
    End Function

    Public Overrides Function Delete() As String
    End Function

    Public Overrides Function GetData() As String
    End Function
    Public Overrides Function GetData(id As Integer) As String
    End Function
    Public Overrides Function GetPayerData(id As Integer) As String
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
    End Function

#Region "Efile"
    ''' <summary>
    ''' Returns SQL text rather than running it. The text selects rows of
    ''' viewForm1094CPerRecipientPerFiler with IsCorrected = 0 for one CompFedId. The ByRef
    ''' parameter is only read, never written back.
    ''' </summary>
    Public Function Prepare1094CByFiler(ByRef filerId As String) As String
        'Build the 1094-C selection query for the filer.
        Try
            ' NumberStyles.Integer allows leading and trailing white space and a leading sign, so
            ' " 00123 " parses to 123. Text with letters, an empty string, Nothing or a value
            ' beyond Long's range throws here and ends in the Catch.
            Dim filerNumber As Long = Long.Parse(filerId, NumberStyles.Integer, CultureInfo.InvariantCulture)
            ' Only the parsed Long is appended, formatted with the invariant culture, so the
            ' filter always holds plain digits. For example, an id of "00123" yields "...
            ' viewIrs.CompFedId = 123" with the leading zeros gone.
            Dim strSql = "select viewIrs.* FROM viewForm1094CPerRecipientPerFiler viewIrs WHERE 
                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " + filerNumber.ToString(CultureInfo.InvariantCulture)
            Return strSql
        Catch ex As Exception
            ' Any parse failure returns Nothing instead of a string, so callers must check for
            ' Nothing before running the query.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Because Dt is Shared, this empties the selection for every instance at once. The column
    ''' definitions remain.
    ''' </summary>
    Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Rewrites the rows of Dt in place before export. Each FEDERALID value is replaced by its
    ''' decrypted form, and each FilerState value is replaced by what BaseIrsFormVm.ValidState
    ''' returns. Running it twice on the same rows would pass already decrypted values to Decrypt
    ''' again, so call it once per load.
    ''' </summary>
    Sub Prepare1094C()

        Try
            'Decrypt FederalId & format State
            For i As Integer = 0 To Dt.Rows.Count - 1
                ' The row index walks Dt directly, so the rewritten values are what Efile1094C
                ' later copies and GetTaxData writes to Employer_identification_number_.
                Dt.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i).Item("FEDERALID").ToString)
                ' The normalized state read back in GetTaxData as fstate is only set on the form
                ' when this value is non-empty.
                Dt.Rows(i).Item("FilerState") = BaseIrsFormVm.ValidState(Dt.Rows(i).Item("FilerState").ToString)
            Next

        Catch ex As Exception
            ' One failing row stops the loop, shows the message in a critical box and then empties
            ' Dt. Rows already decrypted are discarded with the rest, so a following Efile1094C
            ' call finds zero rows.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Prepare 1094-C")
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the export and returns the full path of the spreadsheet in the user temp folder, or
    ''' String.Empty on any failure. Dt is always empty when this returns, whether it succeeds or
    ''' fails. The 1094-C objects are appended to EfileFormsVm.Result1095C, which this method never
    ''' clears, so entries already in that list are exported as well.
    ''' </summary>
    Function Efile1094C() As String
        'Create 1095-C for Efile
        Try
            'Dt holds the selected 1094-C forms.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' DataTable.Copy copies both schema and rows, so clearing Dt a few lines below does
            ' not affect the table GetTaxData reads.
            _dataset1.Tables.Add(Dt.Copy)

            Dim inputFileName As String
            Dim filePath As String
            DtListbox.Clear()
            ' Dt is cleared before the forms are built, so the shared selection is gone even if
            ' GetTaxData or the export fails later.
            Dt.Clear()

            ' The row count of the copied table is passed in, so GetTaxData visits exactly as many
            ' rows as Tables(0) holds.
            EfileFormsVm.Result1094C = GetTaxData(_dataset1.Tables.Item(0).Rows.Count)
            If EfileFormsVm.Result1094C Is Nothing Then
                ' GetTaxData returns Nothing after logging any exception, and it is called once
                ' more with the same rows. If the second call also returns Nothing and there is at
                ' least one row, indexing Result1094C in the loop below throws and the Catch marks
                ' the run as failed.
                EfileFormsVm.Result1094C = GetTaxData(_dataset1.Tables.Item(0).Rows.Count)
            End If

            ' Result1094C holds one object per row in row order, so index i always exists when
            ' GetTaxData succeeded. With zero rows the loop body never runs and an empty export
            ' still follows.
            For i As Integer = 0 To _dataset1.Tables.Item(0).Rows.Count - 1
                EfileFormsVm.Result1095C.Add(EfileFormsVm.Result1094C(i)) 'Copy the 1094 into the list so the selected 1095 forms can be added.
            Next

            'Need this for the menu
            inputFileName = "1095C_forEfile.xlsx"
            ' The temp file name is "1095C-" followed by BaseVm.EfileSpreadsheet under
            ' BaseVm.UserTempPath, while inputFileName is the fixed name used for the copy in the
            ' e-file folder.
            filePath = Path.Combine(BaseVm.UserTempPath, "1095C-" + BaseVm.EfileSpreadsheet)

            Dim exporter = New ExportExcelData()
            ' Exports the whole Result1095C list, including anything it held before this call, to
            ' filePath. The two Nothing arguments are passed through unchanged.
            exporter.Export(EfileFormsVm.Result1095C, filePath, Nothing, Nothing)
            MyMsg.FlushMemory()

            ' Overwrite is True, so an existing 1095C_forEfile.xlsx in the e-file folder is
            ' replaced. A missing folder or a locked target throws into the Catch even though the
            ' temp file was already written.
            File.Copy(filePath, Path.Combine(BaseVm.EfileFolderPath, inputFileName), True)

            ' Returns the temp path, not the copied path, so callers that open the result read the
            ' file under UserTempPath.
            Return filePath
        Catch ex As Exception
            ' Any exception from the copy, the export or the retry path sets the shared
            ' BPrintError flag. It also empties DtListbox and Dt and returns String.Empty, which
            ' callers can test instead of catching.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Builds one late-bound 1094-C form object per row of _dataset1.Tables(0), from row 0 to
    ''' numberOfForms - 1. The list keeps the rows' order. Fields are mostly set only when their
    ''' source text is non-empty, so an unset field keeps whatever default the new form object has.
    ''' Any exception for any row discards the whole batch, writes a log entry and returns Nothing.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer) As List(Of Object)

        'get result_data
        Dim ResultList As List(Of Object) = New List(Of Object)

        Dim federalid As String
        Dim fname, fname2 As String
        Dim faddr As String
        Dim faddr2 As String
        Dim fcity As String
        Dim fstate As String
        Dim fzip As String
        ' Declared with an initial value, but it is reset to String.Empty at the start of each
        ' row, so no country carries over from one form to the next.
        Dim fcountry As String = String.Empty

        Dim tphone As String
        Dim fcontactfname As String
        Dim fcontactmi As String
        Dim fcontactlname As String
        Dim fcontactsuffix As String
        Dim contactphone As String

        Dim iea As String
        Dim ieaName1 As String
        Dim ieaName2 As String
        Dim eaaddr As String
        Dim eacity As String
        Dim eastate As String
        Dim eazip As String
        ' Reset to String.Empty per row, like fcountry, so a row without a provider postal value
        ' leaves Designated_Govt_Entity_Country_code_ unset.
        Dim eacountry As String = String.Empty

        Dim eafname As String
        Dim eami As String
        Dim eales As String
        Dim easuf As String
        Dim eaphone As String

        Dim iscorrected As Boolean

        ' Counts are kept as the column's text and written to the form unchanged. Nothing here
        ' parses them as numbers, so "12" and " 12" both reach the form as read.
        Dim totalCount As String
        Dim isAuth As Boolean

        Dim aleTotalCount, aleGroup As String

        Dim is98 As Boolean
        Dim isQO As Boolean

        'Lines 6-17

        Dim has12MonthsMECoffer As String
        ' The all-months values plus twelve monthly groups of four values each are read per row as
        ' text and mapped to the form. Missing or empty columns simply leave the matching form
        ' fields unset.
        Dim totalFtePerMonth As String
        Dim totalEmployeePerMonth As String
        Dim has12MonthsALE As String

        Dim hasJanMECoffer As String
        Dim totalFteJan As String
        Dim totalEmployeeJan As String
        Dim hasJanALE As String

        Dim hasFebMECoffer As String
        Dim totalFteFeb As String
        Dim totalEmployeeFeb As String
        Dim hasFebALE As String

        Dim hasMarMECoffer As String
        Dim totalFteMar As String
        Dim totalEmployeeMar As String
        Dim hasMarALE As String

        Dim hasAprMECoffer As String
        Dim totalFteApr As String
        Dim totalEmployeeApr As String
        Dim hasAprALE As String

        Dim hasMayMECoffer As String
        Dim totalFteMay As String
        Dim totalEmployeeMay As String
        Dim hasMayALE As String

        Dim hasJunMECoffer As String
        Dim totalFteJun As String
        Dim totalEmployeeJun As String
        Dim hasJunALE As String

        Dim hasJulMECoffer As String
        Dim totalFteJul As String
        Dim totalEmployeeJul As String
        Dim hasJulALE As String

        Dim hasAugMECoffer As String
        Dim totalFteAug As String
        Dim totalEmployeeAug As String
        Dim hasAugALE As String

        Dim hasSepMECoffer As String
        Dim totalFteSep As String
        Dim totalEmployeeSep As String
        Dim hasSepALE As String

        Dim hasOctMECoffer As String
        Dim totalFteOct As String
        Dim totalEmployeeOct As String
        Dim hasOctALE As String

        Dim hasNovMECoffer As String
        Dim totalFteNov As String
        Dim totalEmployeeNov As String
        Dim hasNovALE As String

        Dim hasDecMECoffer As String
        Dim totalFteDec As String
        Dim totalEmployeeDec As String
        Dim hasDecALE As String

        ' Short because FireFormTypes.GetNewFromInterfaceName takes the tax year this way, and it
        ' chooses the form type for that year.
        Dim taxYear As Short

        'Get the tax year.
        taxYear = Convert.ToInt16(BaseVm.SoftwareTaxYear)

        ' The year conversion above runs outside this Try, so a SoftwareTaxYear that
        ' Convert.ToInt16 cannot handle throws straight to Efile1094C's Catch and is not written
        ' to the log below.
        Try
            ' numberOfForms must not exceed the row count of Tables(0). Efile1094C passes exactly
            ' that count, so every index i refers to an existing row.
            For i As Integer = 0 To numberOfForms - 1 '                                    <---- For each form
                ' A fresh form object is created for each row, so no value from an earlier form
                ' can leak into the next. Every assignment on it below is late-bound, and a
                ' property the object lacks throws MissingMemberException at run time.
                Dim form1094C As Object = FireFormTypes.GetNewFromInterfaceName(taxYear, "I_1094_C")
                ' A DBNull value turns into an empty string through ToString, and converting "" to
                ' Boolean throws InvalidCastException. An empty IsCorrected therefore aborts the
                ' whole batch, not just this row.
                iscorrected = CType(_dataset1.Tables(0).Rows(i).Item("IsCorrected").ToString, Boolean)
                ' When Prepare1094C ran first, this value is already decrypted. Otherwise the
                ' stored text is written to the form as it is.
                federalid = _dataset1.Tables(0).Rows(i).Item("FEDERALID").ToString
                fname = _dataset1.Tables(0).Rows(i).Item("P_NAME").ToString
                fname2 = _dataset1.Tables(0).Rows(i).Item("P_NAME2").ToString
                faddr = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN1").ToString
                faddr2 = _dataset1.Tables(0).Rows(i).Item("P_ADDRLN2").ToString
                fcity = _dataset1.Tables(0).Rows(i).Item("FilerCity").ToString
                fstate = _dataset1.Tables(0).Rows(i).Item("FilerState").ToString
                fzip = _dataset1.Tables(0).Rows(i).Item("FilerZip").ToString
                ' Cleared here so that a row with an empty FilerZip gets no country from the
                ' previous row.
                fcountry = String.Empty

                If Not String.IsNullOrEmpty(fzip) Then
                    ' The first four characters are treated as a country prefix, and any ", "
                    ' inside them is removed. If the prefix is "US, ", the replace leaves "US".
                    fcountry = StringUtil.GetLeft(fzip, 4)
                    fcountry = Replace(fcountry, ", ", "") ' this will remove the comma if there is one.
                    ' String.Remove(0, 4) drops those four characters from the ZIP, so "US, 12345"
                    ' leaves "12345". A non-empty value shorter than four characters throws
                    ' ArgumentOutOfRangeException and aborts every form in the batch.
                    fzip = fzip.Remove(0, 4)
                End If

                ' The same Phone column feeds both ALE_Phone_Number_ and
                ' Contact_telephone_number_, so both form fields always carry the same number.
                tphone = _dataset1.Tables(0).Rows(i).Item("Phone").ToString

                fcontactfname = _dataset1.Tables(0).Rows(i).Item("FilerContactFirstName").ToString
                fcontactmi = _dataset1.Tables(0).Rows(i).Item("FilerContactMI").ToString
                fcontactlname = _dataset1.Tables(0).Rows(i).Item("FilerContactLastName").ToString
                fcontactsuffix = _dataset1.Tables(0).Rows(i).Item("FilerContactSuffix").ToString
                contactphone = _dataset1.Tables(0).Rows(i).Item("Phone").ToString

                ' The Provider columns fill the designated government entity section of the form.
                ' ieaName2 has no source column and is always empty.
                iea = _dataset1.Tables(0).Rows(i).Item("ProviderEin").ToString
                ieaName1 = _dataset1.Tables(0).Rows(i).Item("ProviderName").ToString
                ieaName2 = String.Empty
                eaaddr = _dataset1.Tables(0).Rows(i).Item("ProviderStreet").ToString
                eacity = _dataset1.Tables(0).Rows(i).Item("ProviderCity").ToString
                eastate = _dataset1.Tables(0).Rows(i).Item("ProviderState").ToString
                eazip = _dataset1.Tables(0).Rows(i).Item("ProviderPostal").ToString
                eacountry = String.Empty

                If Not String.IsNullOrEmpty(eazip) Then
                    ' The provider postal value uses a three-character prefix, and any "|" inside
                    ' it is removed. If the prefix is "US|", the replace leaves "US".
                    eacountry = StringUtil.GetLeft(eazip, 3)
                    eacountry = Replace(eacountry, "|", "") ' this will remove the pipe if there is one.
                    ' Remove(0, 3) turns "US|12345" into "12345". As with the filer ZIP, a
                    ' non-empty value shorter than three characters throws and aborts the batch.
                    eazip = eazip.Remove(0, 3)
                End If


                eafname = _dataset1.Tables(0).Rows(i).Item("ProviderContactFirstName").ToString
                eami = _dataset1.Tables(0).Rows(i).Item("ProviderContactMI").ToString
                eales = _dataset1.Tables(0).Rows(i).Item("ProviderContactLastName").ToString
                easuf = _dataset1.Tables(0).Rows(i).Item("ProviderContactSuffix").ToString
                eaphone = _dataset1.Tables(0).Rows(i).Item("ProviderPhone").ToString


                Dim eatitle As String = _dataset1.Tables(0).Rows(i).Item("ContactTitle").ToString

                totalCount = _dataset1.Tables(0).Rows(i).Item("TotalFormCount").ToString
                ' Like IsCorrected, this conversion, and the IsQualifyingOffer and Is98percent
                ' conversions below, throw on an empty column value. All three must hold Boolean
                ' text for any form to be built.
                isAuth = CType(_dataset1.Tables(0).Rows(i).Item("IsAuthoritative").ToString, Boolean)

                aleTotalCount = _dataset1.Tables(0).Rows(i).Item("TotalFormForALE").ToString
                ' Kept as text so that it can be compared with "True" and "False" below. An empty
                ' value ticks neither aggregated-group box.
                aleGroup = _dataset1.Tables(0).Rows(i).Item("IsMemberALEgroup").ToString
                isQO = CType(_dataset1.Tables(0).Rows(i).Item("IsQualifyingOffer").ToString, Boolean)
                is98 = CType(_dataset1.Tables(0).Rows(i).Item("Is98percent").ToString, Boolean)

                ' Part I   Applicable Large Employer Member (ALE Member)
                If Not String.IsNullOrEmpty(federalid) Then
                    ' Assignments are guarded by IsNullOrEmpty, so an empty source leaves the form
                    ' field at its default rather than writing an empty string.
                    form1094C.Employer_identification_number_ = federalid
                End If
                If Not String.IsNullOrEmpty(fname.Trim) Then
                    ' The emptiness test trims fname, but the assigned text is not trimmed. "Acme"
                    ' with an empty P_NAME2 becomes "Acme " with a trailing space.
                    form1094C.ALE_Name_ = fname & " " & fname2
                End If
                If Not String.IsNullOrEmpty(faddr.Trim) Then
                    form1094C.ALE_Address_ = faddr
                End If
                If Not String.IsNullOrEmpty(faddr2.Trim) Then
                    form1094C.ALE_Address_2 = faddr2
                End If
                If Not String.IsNullOrEmpty(fcity.Trim) Then
                    form1094C.ALE_City_ = fcity
                End If
                If Not String.IsNullOrEmpty(fstate) Then
                    form1094C.State_province_ = fstate
                End If
                If Not String.IsNullOrEmpty(fcountry) Then
                    form1094C.ALE_Country_ = fcountry
                End If
                If Not String.IsNullOrEmpty(fzip) Then
                    form1094C.ALE_zipcode_ = fzip
                End If
                If Not String.IsNullOrEmpty(tphone) Then
                    form1094C.ALE_Phone_Number_ = tphone
                End If
                If Not String.IsNullOrEmpty(fcontactfname) Then
                    form1094C.Contact_Name_First_Name_ = fcontactfname.Trim
                End If
                ' These three are assigned without an emptiness test, so empty source values are
                ' written as empty strings. Each is trimmed first.
                form1094C.Contact_Middle_Initial_ = fcontactmi.Trim
                form1094C.Contact_Last_Name_ = fcontactlname.Trim
                form1094C.Contact_Suffix_ = fcontactsuffix.Trim
                If Not String.IsNullOrEmpty(contactphone) Then
                    form1094C.Contact_telephone_number_ = contactphone
                End If

                ' Designated Government Entity
                If Not String.IsNullOrEmpty(iea) Then
                    ' Designated entity fields follow the same rule as Part I: each one is written
                    ' only when its source text is non-empty.
                    form1094C.Designated_EIN_ = iea
                End If
                If Not String.IsNullOrEmpty(ieaName1.Trim) Then
                    ' ieaName2 is always empty, so the result is just the trimmed provider name. "
                    ' Agency " becomes "Agency".
                    form1094C.Designated_Name_ = (ieaName1 & " " & ieaName2).Trim
                End If
                If Not String.IsNullOrEmpty(eaaddr.Trim) Then
                    form1094C.Designated_Address_ = eaaddr.Trim
                End If
                If Not String.IsNullOrEmpty(eacity) Then
                    form1094C.Designated_Govt_Entity_City_Town_ = eacity
                End If
                If Not String.IsNullOrEmpty(eacountry) Then
                    form1094C.Designated_Govt_Entity_Country_code_ = eacountry
                End If
                If Not String.IsNullOrEmpty(eastate) Then
                    form1094C.Designated_Govt_Entity_State_Province_ = eastate
                End If
                If Not String.IsNullOrEmpty(eazip) Then
                    form1094C.ZIP_code_ = eazip
                End If
                If Not String.IsNullOrEmpty(eafname) Then
                    form1094C.Govt_Entity_First_name_ = eafname
                End If
                If Not String.IsNullOrEmpty(eami) Then
                    form1094C.Govt_Entity_Middle_name_ = eami
                End If
                If Not String.IsNullOrEmpty(eales) Then
                    form1094C.Govt_Entity_Last_name_ = eales
                End If
                If Not String.IsNullOrEmpty(easuf) Then
                    form1094C.Govt_Entity_Sufix_ = easuf
                End If
                If Not String.IsNullOrEmpty(eaphone) Then
                    form1094C.Designated_Contact_phone_ = eaphone
                End If

                ' Part II   ALE Member Information
                If Not String.IsNullOrEmpty(totalCount.Trim) Then
                    ' Written as the untrimmed column text, so "25" is stored as the string "25"
                    ' and a value with surrounding spaces keeps them.
                    form1094C.Number_forms_transmittal_ = totalCount
                End If
                ' The authoritative flag, the qualifying-offer flag and the 98-percent flag are
                ' always written, so a False from the row clears any default the form object had.
                form1094C.Authoritative_ = isAuth
                If Not String.IsNullOrEmpty(aleTotalCount.Trim) Then
                    form1094C.Total_forms_on_behalf_ = aleTotalCount
                End If
                If aleGroup = "False" Then
                    ' The exact text "False" ticks the No box and "True" ticks the Yes box. The
                    ' comparison is case-sensitive, so "false" or an empty value leaves both boxes
                    ' unset.
                    form1094C.ALE_member_of_AggALE_Group_No_ = True
                End If
                If aleGroup = "True" Then
                    form1094C.ALE_member_of_AggALE_Group_Yes_ = True
                End If
                form1094C.Qualifying_Offer_Method_ = isQO
                form1094C._98_Offer_Method_ = is98

                ' Part III   Applicable Large Employer Member Information 

                'lines 7 - 17
                has12MonthsMECoffer = _dataset1.Tables(0).Rows(i).Item("P3AllMonthsEssentialOffer").ToString
                ' Column names are not uniform: April, June and July use full month names, and
                ' October uses a lowercase "section". A renamed column throws when read and aborts
                ' the batch.
                totalFtePerMonth = _dataset1.Tables(0).Rows(i).Item("P3AllMonthsSection4980hCount").ToString
                totalEmployeePerMonth = _dataset1.Tables(0).Rows(i).Item("P3AllMonthsALEmemberCount").ToString
                has12MonthsALE = _dataset1.Tables(0).Rows(i).Item("P3AllMonthsAggregatedGroup").ToString

                hasJanMECoffer = _dataset1.Tables(0).Rows(i).Item("P3JanEssentialOffer").ToString
                totalFteJan = _dataset1.Tables(0).Rows(i).Item("P3JanSection4980hCount").ToString
                totalEmployeeJan = _dataset1.Tables(0).Rows(i).Item("P3JanALEmemberCount").ToString
                hasJanALE = _dataset1.Tables(0).Rows(i).Item("P3JanAggregatedGroup").ToString


                hasFebMECoffer = _dataset1.Tables(0).Rows(i).Item("P3FebEssentialOffer").ToString
                totalFteFeb = _dataset1.Tables(0).Rows(i).Item("P3FebSection4980hCount").ToString
                totalEmployeeFeb = _dataset1.Tables(0).Rows(i).Item("P3FebALEmemberCount").ToString
                hasFebALE = _dataset1.Tables(0).Rows(i).Item("P3FebAggregatedGroup").ToString

                hasMarMECoffer = _dataset1.Tables(0).Rows(i).Item("P3MarEssentialOffer").ToString
                totalFteMar = _dataset1.Tables(0).Rows(i).Item("P3MarSection4980hCount").ToString
                totalEmployeeMar = _dataset1.Tables(0).Rows(i).Item("P3MarALEmemberCount").ToString
                hasMarALE = _dataset1.Tables(0).Rows(i).Item("P3MarAggregatedGroup").ToString

                hasAprMECoffer = _dataset1.Tables(0).Rows(i).Item("P3AprilEssentialOffer").ToString
                totalFteApr = _dataset1.Tables(0).Rows(i).Item("P3AprilSection4980hCount").ToString
                totalEmployeeApr = _dataset1.Tables(0).Rows(i).Item("P3AprilALEmemberCount").ToString
                hasAprALE = _dataset1.Tables(0).Rows(i).Item("P3AprilAggregatedGroup").ToString


                hasMayMECoffer = _dataset1.Tables(0).Rows(i).Item("P3MayEssentialOffer").ToString
                totalFteMay = _dataset1.Tables(0).Rows(i).Item("P3MaySection4980hCount").ToString
                totalEmployeeMay = _dataset1.Tables(0).Rows(i).Item("P3MayALEmemberCount").ToString
                hasMayALE = _dataset1.Tables(0).Rows(i).Item("P3MayAggregatedGroup").ToString


                hasJunMECoffer = _dataset1.Tables(0).Rows(i).Item("P3JuneEssentialOffer").ToString
                totalFteJun = _dataset1.Tables(0).Rows(i).Item("P3JuneSection4980hCount").ToString
                totalEmployeeJun = _dataset1.Tables(0).Rows(i).Item("P3JuneALEmemberCount").ToString
                hasJunALE = _dataset1.Tables(0).Rows(i).Item("P3JuneAggregatedGroup").ToString

                hasJulMECoffer = _dataset1.Tables(0).Rows(i).Item("P3JulyEssentialOffer").ToString
                totalFteJul = _dataset1.Tables(0).Rows(i).Item("P3JulySection4980hCount").ToString
                totalEmployeeJul = _dataset1.Tables(0).Rows(i).Item("P3JulyALEmemberCount").ToString
                hasJulALE = _dataset1.Tables(0).Rows(i).Item("P3JulyAggregatedGroup").ToString


                hasAugMECoffer = _dataset1.Tables(0).Rows(i).Item("P3AugEssentialOffer").ToString
                totalFteAug = _dataset1.Tables(0).Rows(i).Item("P3AugSection4980hCount").ToString
                totalEmployeeAug = _dataset1.Tables(0).Rows(i).Item("P3AugALEmemberCount").ToString
                hasAugALE = _dataset1.Tables(0).Rows(i).Item("P3AugAggregatedGroup").ToString

                hasSepMECoffer = _dataset1.Tables(0).Rows(i).Item("P3SepEssentialOffer").ToString
                totalFteSep = _dataset1.Tables(0).Rows(i).Item("P3SepSection4980hCount").ToString
                totalEmployeeSep = _dataset1.Tables(0).Rows(i).Item("P3SepALEmemberCount").ToString
                hasSepALE = _dataset1.Tables(0).Rows(i).Item("P3SepAggregatedGroup").ToString

                hasOctMECoffer = _dataset1.Tables(0).Rows(i).Item("P3OctEssentialOffer").ToString
                totalFteOct = _dataset1.Tables(0).Rows(i).Item("P3Octsection4980hCount").ToString
                totalEmployeeOct = _dataset1.Tables(0).Rows(i).Item("P3OctALEmemberCount").ToString
                hasOctALE = _dataset1.Tables(0).Rows(i).Item("P3OctAggregatedGroup").ToString


                hasNovMECoffer = _dataset1.Tables(0).Rows(i).Item("P3NovEssentialOffer").ToString
                totalFteNov = _dataset1.Tables(0).Rows(i).Item("P3NovSection4980hCount").ToString
                totalEmployeeNov = _dataset1.Tables(0).Rows(i).Item("P3NovALEmemberCount").ToString
                hasNovALE = _dataset1.Tables(0).Rows(i).Item("P3NovAggregatedGroup").ToString

                hasDecMECoffer = _dataset1.Tables(0).Rows(i).Item("P3DecEssentialOffer").ToString
                totalFteDec = _dataset1.Tables(0).Rows(i).Item("P3DecSection4980hCount").ToString
                totalEmployeeDec = _dataset1.Tables(0).Rows(i).Item("P3DecALEmemberCount").ToString
                hasDecALE = _dataset1.Tables(0).Rows(i).Item("P3DecAggregatedGroup").ToString

                If has12MonthsMECoffer = "True" Then
                    ' Only the exact strings "True" and "False" tick a box. "True" sets Yes,
                    ' "False" sets No, and an empty value or any other text leaves both unset. The
                    ' same three-way rule is repeated for each month below.
                    form1094C._12Month_MEC_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(has12MonthsMECoffer) Then
                    If has12MonthsMECoffer = "False" Then
                        form1094C._12Month_MEC_No_ = True
                    End If
                End If

                ' Part III   Applicable Large Employer Member Information 
                If Not String.IsNullOrEmpty(totalFtePerMonth.Trim) Then
                    ' Count fields are tested after trimming but assigned untrimmed, so a value of
                    ' only spaces is skipped while " 40" is written with its space.
                    form1094C._12Months_ALE_Member_FTE_Cnt_ = totalFtePerMonth
                End If
                If Not String.IsNullOrEmpty(totalEmployeePerMonth.Trim) Then
                    form1094C._12Months_Total_Employee_Cnt_ = totalEmployeePerMonth
                End If
                If Not String.IsNullOrEmpty(has12MonthsALE) Then
                    ' The aggregated-group indicator is written as the raw column text, for
                    ' example "True", with no trimming and no conversion to Boolean.
                    form1094C._12Months_Aggregated_Group_Ind_ = has12MonthsALE
                End If

                ' JAN

                If hasJanMECoffer = "True" Then
                    form1094C.Jan_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasJanMECoffer) Then
                    If hasJanMECoffer = "False" Then
                        form1094C.Jan_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteJan.Trim) Then
                    form1094C.Jan_ALE_Member_FTE_Cnt_ = totalFteJan
                End If
                If Not String.IsNullOrEmpty(totalEmployeeJan.Trim) Then
                    form1094C.Jan_Total_Employee_Cnt_ = totalEmployeeJan
                End If
                If Not String.IsNullOrEmpty(hasJanALE) Then
                    ' January follows the all-months pattern exactly: MEC Yes/No from the exact
                    ' text, then the two counts, then the raw indicator.
                    form1094C.Jan_Aggregated_Group_Ind_ = hasJanALE
                End If

                ' FEB

                If hasFebMECoffer = "True" Then
                    form1094C.Feb_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasFebMECoffer) Then
                    If hasFebMECoffer = "False" Then
                        form1094C.Feb_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteFeb.Trim) Then
                    form1094C.Feb_ALE_Member_FTE_Cnt_ = totalFteFeb
                End If
                If Not String.IsNullOrEmpty(totalEmployeeFeb.Trim) Then
                    form1094C.Feb_Total_Employee_Cnt_ = totalEmployeeFeb
                End If
                If Not String.IsNullOrEmpty(hasFebALE) Then
                    ' Each month's four source values map only to that month's four form
                    ' properties, so a wrong column in one month never affects another.
                    form1094C.Feb_Aggregated_Group_Ind_ = hasFebALE
                End If

                'MAR

                If hasMarMECoffer = "True" Then
                    form1094C.Mar_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasMarMECoffer) Then
                    If hasMarMECoffer = "False" Then
                        form1094C.Mar_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteMar.Trim) Then
                    form1094C.Mar_ALE_Member_FTE_Cnt_ = totalFteMar
                End If
                If Not String.IsNullOrEmpty(totalEmployeeMar.Trim) Then
                    form1094C.Mar_Total_Employee_Cnt_ = totalEmployeeMar
                End If
                If Not String.IsNullOrEmpty(hasMarALE) Then
                    ' The form property names vary from month to month and must match the form
                    ' type exactly, because late binding only checks them at run time.
                    form1094C.Mar_Aggregated_Group_Ind_ = hasMarALE
                End If

                'April

                If hasAprMECoffer = "True" Then
                    form1094C.Apr_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasAprMECoffer) Then
                    If hasAprMECoffer = "False" Then
                        form1094C.Apr_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteApr.Trim) Then
                    form1094C.Apr_ALE_Member_FTE_Cnt_ = totalFteApr
                End If
                If Not String.IsNullOrEmpty(totalEmployeeApr.Trim) Then
                    form1094C.Apr_Total_Employee_Cnt_ = totalEmployeeApr
                End If
                If Not String.IsNullOrEmpty(hasAprALE) Then
                    ' April's indicator property ends in "_1" instead of "_", unlike most months.
                    ' A misspelled name throws MissingMemberException here and the whole batch
                    ' returns Nothing.
                    form1094C.Apr_Aggregated_Group_Ind_1 = hasAprALE
                End If

                'MAY

                If hasMayMECoffer = "True" Then
                    form1094C.May_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasMayMECoffer) Then
                    If hasMayMECoffer = "False" Then
                        form1094C.May_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteMay.Trim) Then
                    form1094C.May_ALE_Member_FTE_Cnt_ = totalFteMay
                End If
                If Not String.IsNullOrEmpty(totalEmployeeMay.Trim) Then
                    form1094C.May_Total_Employee_Cnt_ = totalEmployeeMay
                End If
                If Not String.IsNullOrEmpty(hasMayALE) Then
                    form1094C.May_Aggregated_Group_Ind_ = hasMayALE
                End If

                'JUNE

                If hasJunMECoffer = "True" Then
                    ' June uses "June_" for the MEC properties but "Jun_" for the counts and the
                    ' indicator, so the two prefixes differ within one month.
                    form1094C.June_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasJunMECoffer) Then
                    If hasJunMECoffer = "False" Then
                        form1094C.June_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteJun.Trim) Then
                    form1094C.Jun_ALE_Member_FTE_Cnt_ = totalFteJun
                End If
                If Not String.IsNullOrEmpty(totalEmployeeJun.Trim) Then
                    form1094C.Jun_Total_Employee_Cnt_ = totalEmployeeJun
                End If
                If Not String.IsNullOrEmpty(hasJunALE) Then
                    form1094C.Jun_Aggregated_Group_Ind_ = hasJunALE
                End If

                'JUL

                If hasJulMECoffer = "True" Then
                    form1094C.Jul_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasJulMECoffer) Then
                    If hasJulMECoffer = "False" Then
                        form1094C.Jul_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteJul.Trim) Then
                    form1094C.Jul_ALE_Member_FTE_Cnt_ = totalFteJul
                End If
                If Not String.IsNullOrEmpty(totalEmployeeJul.Trim) Then
                    form1094C.Jul_Total_Employee_Cnt_ = totalEmployeeJul
                End If
                If Not String.IsNullOrEmpty(hasJulALE) Then
                    form1094C.Jul_Aggregated_Group_Ind_ = hasJulALE
                End If

                'AUG

                If hasAugMECoffer = "True" Then
                    form1094C.Aug_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasAugMECoffer) Then
                    If hasAugMECoffer = "False" Then
                        form1094C.Aug_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteAug.Trim) Then
                    form1094C.Aug_ALE_Member_FTE_Cnt_ = totalFteAug
                End If
                If Not String.IsNullOrEmpty(totalEmployeeAug.Trim) Then
                    form1094C.Aug_Total_Employee_Cnt_ = totalEmployeeAug
                End If
                If Not String.IsNullOrEmpty(hasAugALE) Then
                    ' August's indicator property also ends in "_1", like April's.
                    form1094C.Aug_Aggregated_Group_Ind_1 = hasAugALE
                End If

                'SEP

                If hasSepMECoffer = "True" Then
                    ' September's form properties all use the "Sept_" prefix, while its source
                    ' columns use "Sep".
                    form1094C.Sept_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasSepMECoffer) Then
                    If hasSepMECoffer = "False" Then
                        form1094C.Sept_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteSep.Trim) Then
                    form1094C.Sept_ALE_Member_FTE_Cnt_ = totalFteSep
                End If
                If Not String.IsNullOrEmpty(totalEmployeeSep.Trim) Then
                    form1094C.Sept_Total_Employee_Cnt_ = totalEmployeeSep
                End If
                If Not String.IsNullOrEmpty(hasSepALE) Then
                    form1094C.Sept_Aggregated_Group_Ind_ = hasSepALE
                End If

                'OCT

                If hasOctMECoffer = "True" Then
                    form1094C.Oct_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasOctMECoffer) Then
                    If hasOctMECoffer = "False" Then
                        form1094C.Oct_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteOct.Trim) Then
                    form1094C.Oct_ALE_Member_FTE_Cnt_ = totalFteOct
                End If
                If Not String.IsNullOrEmpty(totalEmployeeOct.Trim) Then
                    form1094C.Oct_Total_Employee_Cnt_ = totalEmployeeOct
                End If
                If Not String.IsNullOrEmpty(hasOctALE) Then
                    form1094C.Oct_Aggregated_Group_Ind_ = hasOctALE
                End If

                'NOV

                If hasNovMECoffer = "True" Then
                    form1094C.Nov_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasNovMECoffer) Then
                    If hasNovMECoffer = "False" Then
                        form1094C.Nov_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteNov.Trim) Then
                    form1094C.Nov_ALE_Member_FTE_Cnt_ = totalFteNov
                End If
                If Not String.IsNullOrEmpty(totalEmployeeNov.Trim) Then
                    form1094C.Nov_Total_Employee_Cnt_ = totalEmployeeNov
                End If
                If Not String.IsNullOrEmpty(hasNovALE) Then
                    form1094C.Nov_Aggregated_Group_Ind_ = hasNovALE
                End If

                'DEC

                If hasDecMECoffer = "True" Then
                    form1094C.Dec_MEC_Offer_Yes_ = True
                ElseIf Not String.IsNullOrEmpty(hasDecMECoffer) Then
                    If hasDecMECoffer = "False" Then
                        form1094C.Dec_MEC_Offer_No_ = True
                    End If
                End If

                If Not String.IsNullOrEmpty(totalFteDec.Trim) Then
                    form1094C.Dec_ALE_Member_FTE_Cnt_ = totalFteDec
                End If
                If Not String.IsNullOrEmpty(totalEmployeeDec.Trim) Then
                    form1094C.Dec_Total_Employee_Cnt_ = totalEmployeeDec
                End If
                If Not String.IsNullOrEmpty(hasDecALE) Then
                    ' After December every Part III field for this row has been either set or left
                    ' at its default, before Part IV is read.
                    form1094C.Dec_Aggregated_Group_Ind_ = hasDecALE
                End If


                '' Part IV Other Entities with Controlling or Relevant Entity Interest
                Dim memberName36 As String = _dataset1.Tables(0).Rows(i).Item("P4L36Name").ToString
                Dim memberEin36 As String = _dataset1.Tables(0).Rows(i).Item("P4L36EIN").ToString

                Dim memberName37 As String = _dataset1.Tables(0).Rows(i).Item("P4L37Name").ToString
                Dim memberEin37 As String = _dataset1.Tables(0).Rows(i).Item("P4L37EIN").ToString

                Dim memberName38 As String = _dataset1.Tables(0).Rows(i).Item("P4L38Name").ToString
                Dim memberEin38 As String = _dataset1.Tables(0).Rows(i).Item("P4L38EIN").ToString

                Dim memberName39 As String = _dataset1.Tables(0).Rows(i).Item("P4L39Name").ToString
                Dim memberEin39 As String = _dataset1.Tables(0).Rows(i).Item("P4L39EIN").ToString

                Dim memberName40 As String = _dataset1.Tables(0).Rows(i).Item("P4L40Name").ToString
                Dim memberEin40 As String = _dataset1.Tables(0).Rows(i).Item("P4L40EIN").ToString

                Dim memberName41 As String = _dataset1.Tables(0).Rows(i).Item("P4L41Name").ToString
                Dim memberEin41 As String = _dataset1.Tables(0).Rows(i).Item("P4L41EIN").ToString

                Dim memberName42 As String = _dataset1.Tables(0).Rows(i).Item("P4L42Name").ToString
                Dim memberEin42 As String = _dataset1.Tables(0).Rows(i).Item("P4L42EIN").ToString

                Dim memberName43 As String = _dataset1.Tables(0).Rows(i).Item("P4L43Name").ToString
                Dim memberEin43 As String = _dataset1.Tables(0).Rows(i).Item("P4L43EIN").ToString

                Dim memberName44 As String = _dataset1.Tables(0).Rows(i).Item("P4L44Name").ToString
                Dim memberEin44 As String = _dataset1.Tables(0).Rows(i).Item("P4L44EIN").ToString

                Dim memberName45 As String = _dataset1.Tables(0).Rows(i).Item("P4L45Name").ToString
                Dim memberEin45 As String = _dataset1.Tables(0).Rows(i).Item("P4L45EIN").ToString

                Dim memberName46 As String = _dataset1.Tables(0).Rows(i).Item("P4L46Name").ToString
                Dim memberEin46 As String = _dataset1.Tables(0).Rows(i).Item("P4L46EIN").ToString

                Dim memberName47 As String = _dataset1.Tables(0).Rows(i).Item("P4L47Name").ToString
                Dim memberEin47 As String = _dataset1.Tables(0).Rows(i).Item("P4L47EIN").ToString

                Dim memberName48 As String = _dataset1.Tables(0).Rows(i).Item("P4L48Name").ToString
                Dim memberEin48 As String = _dataset1.Tables(0).Rows(i).Item("P4L48EIN").ToString

                Dim memberName49 As String = _dataset1.Tables(0).Rows(i).Item("P4L49Name").ToString
                Dim memberEin49 As String = _dataset1.Tables(0).Rows(i).Item("P4L49EIN").ToString

                Dim memberName50 As String = _dataset1.Tables(0).Rows(i).Item("P4L50Name").ToString
                Dim memberEin50 As String = _dataset1.Tables(0).Rows(i).Item("P4L50EIN").ToString

                Dim memberName51 As String = _dataset1.Tables(0).Rows(i).Item("P4L51Name").ToString
                Dim memberEin51 As String = _dataset1.Tables(0).Rows(i).Item("P4L51EIN").ToString

                Dim memberName52 As String = _dataset1.Tables(0).Rows(i).Item("P4L52Name").ToString
                Dim memberEin52 As String = _dataset1.Tables(0).Rows(i).Item("P4L52EIN").ToString

                Dim memberName53 As String = _dataset1.Tables(0).Rows(i).Item("P4L53Name").ToString
                Dim memberEin53 As String = _dataset1.Tables(0).Rows(i).Item("P4L53EIN").ToString

                Dim memberName54 As String = _dataset1.Tables(0).Rows(i).Item("P4L54Name").ToString
                Dim memberEin54 As String = _dataset1.Tables(0).Rows(i).Item("P4L54EIN").ToString

                Dim memberName55 As String = _dataset1.Tables(0).Rows(i).Item("P4L55Name").ToString
                Dim memberEin55 As String = _dataset1.Tables(0).Rows(i).Item("P4L55EIN").ToString

                Dim memberName56 As String = _dataset1.Tables(0).Rows(i).Item("P4L56Name").ToString
                Dim memberEin56 As String = _dataset1.Tables(0).Rows(i).Item("P4L56EIN").ToString

                Dim memberName57 As String = _dataset1.Tables(0).Rows(i).Item("P4L57Name").ToString
                Dim memberEin57 As String = _dataset1.Tables(0).Rows(i).Item("P4L57EIN").ToString

                Dim memberName58 As String = _dataset1.Tables(0).Rows(i).Item("P4L58Name").ToString
                Dim memberEin58 As String = _dataset1.Tables(0).Rows(i).Item("P4L58EIN").ToString

                Dim memberName59 As String = _dataset1.Tables(0).Rows(i).Item("P4L59Name").ToString
                Dim memberEin59 As String = _dataset1.Tables(0).Rows(i).Item("P4L59EIN").ToString

                Dim memberName60 As String = _dataset1.Tables(0).Rows(i).Item("P4L60Name").ToString
                Dim memberEin60 As String = _dataset1.Tables(0).Rows(i).Item("P4L60EIN").ToString

                Dim memberName61 As String = _dataset1.Tables(0).Rows(i).Item("P4L61Name").ToString
                Dim memberEin61 As String = _dataset1.Tables(0).Rows(i).Item("P4L61EIN").ToString

                Dim memberName62 As String = _dataset1.Tables(0).Rows(i).Item("P4L62Name").ToString
                Dim memberEin62 As String = _dataset1.Tables(0).Rows(i).Item("P4L62EIN").ToString

                Dim memberName63 As String = _dataset1.Tables(0).Rows(i).Item("P4L63Name").ToString
                Dim memberEin63 As String = _dataset1.Tables(0).Rows(i).Item("P4L63EIN").ToString

                Dim memberName64 As String = _dataset1.Tables(0).Rows(i).Item("P4L64Name").ToString
                Dim memberEin64 As String = _dataset1.Tables(0).Rows(i).Item("P4L64EIN").ToString

                Dim memberName65 As String = _dataset1.Tables(0).Rows(i).Item("P4L65Name").ToString
                Dim memberEin65 As String = _dataset1.Tables(0).Rows(i).Item("P4L65EIN").ToString

                If Not String.IsNullOrEmpty(memberName36.Trim) Then
                    ' The name and the EIN are tested separately, so an EIN can be written without
                    ' its name and a name without its EIN.
                    form1094C.Other_Name36_1_ = memberName36
                End If
                If Not String.IsNullOrEmpty(memberEin36.Trim) Then
                    form1094C.Other_EIN_36_ = memberEin36
                End If
                If Not String.IsNullOrEmpty(memberName37.Trim) Then
                    form1094C.Other_Name37_1_ = memberName37
                End If
                If Not String.IsNullOrEmpty(memberEin37.Trim) Then
                    form1094C.Other_EIN_37_ = memberEin37
                End If
                If Not String.IsNullOrEmpty(memberName38.Trim) Then
                    form1094C.Other_Name38_1_ = memberName38
                End If
                If Not String.IsNullOrEmpty(memberEin38.Trim) Then
                    form1094C.Other_EIN_38_ = memberEin38
                End If
                If Not String.IsNullOrEmpty(memberName39.Trim) Then
                    form1094C.Other_Name39_1_ = memberName39
                End If
                If Not String.IsNullOrEmpty(memberEin39.Trim) Then
                    form1094C.Other_EIN_39_ = memberEin39
                End If
                If Not String.IsNullOrEmpty(memberName40.Trim) Then
                    form1094C.Other_Name40_1_ = memberName40
                End If
                If Not String.IsNullOrEmpty(memberEin40.Trim) Then
                    form1094C.Other_EIN_40_ = memberEin40
                End If
                If Not String.IsNullOrEmpty(memberName41.Trim) Then
                    form1094C.Other_Name41_1_ = memberName41
                End If
                If Not String.IsNullOrEmpty(memberEin41.Trim) Then
                    form1094C.Other_EIN_41_ = memberEin41
                End If
                If Not String.IsNullOrEmpty(memberName42.Trim) Then
                    form1094C.Other_Name42_1_ = memberName42
                End If
                If Not String.IsNullOrEmpty(memberEin42.Trim) Then
                    form1094C.Other_EIN_42_ = memberEin42
                End If
                If Not String.IsNullOrEmpty(memberName43.Trim) Then
                    form1094C.Other_Name43_1_ = memberName43
                End If
                If Not String.IsNullOrEmpty(memberEin43.Trim) Then
                    form1094C.Other_EIN_43_ = memberEin43
                End If
                If Not String.IsNullOrEmpty(memberName44.Trim) Then
                    form1094C.Other_Name44_1_ = memberName44
                End If
                If Not String.IsNullOrEmpty(memberEin44.Trim) Then
                    form1094C.Other_EIN_44_ = memberEin44
                End If
                If Not String.IsNullOrEmpty(memberName45.Trim) Then
                    form1094C.Other_Name45_1_ = memberName45
                End If
                If Not String.IsNullOrEmpty(memberEin45.Trim) Then
                    form1094C.Other_EIN_45_ = memberEin45
                End If
                If Not String.IsNullOrEmpty(memberName46.Trim) Then
                    form1094C.Other_Name46_1_ = memberName46
                End If
                If Not String.IsNullOrEmpty(memberEin46.Trim) Then
                    form1094C.Other_EIN_46_ = memberEin46
                End If
                If Not String.IsNullOrEmpty(memberName47.Trim) Then
                    form1094C.Other_Name47_1_ = memberName47
                End If
                If Not String.IsNullOrEmpty(memberEin47.Trim) Then
                    form1094C.Other_EIN_47_ = memberEin47
                End If
                If Not String.IsNullOrEmpty(memberName48.Trim) Then
                    form1094C.Other_Name48_1_ = memberName48
                End If
                If Not String.IsNullOrEmpty(memberEin48.Trim) Then
                    form1094C.Other_EIN_48_ = memberEin48
                End If
                If Not String.IsNullOrEmpty(memberName49.Trim) Then
                    form1094C.Other_Name49_1_ = memberName49
                End If
                If Not String.IsNullOrEmpty(memberEin49.Trim) Then
                    form1094C.Other_EIN_49_ = memberEin49
                End If
                If Not String.IsNullOrEmpty(memberName50.Trim) Then
                    form1094C.Other_Name50_1_ = memberName50
                End If
                If Not String.IsNullOrEmpty(memberEin50.Trim) Then
                    form1094C.Other_EIN_50_ = memberEin50
                End If
                If Not String.IsNullOrEmpty(memberName51.Trim) Then
                    form1094C.Other_Name51_1_ = memberName51
                End If
                If Not String.IsNullOrEmpty(memberEin51.Trim) Then
                    ' Values are tested after trimming but written untrimmed, the same rule as the
                    ' Part II counts.
                    form1094C.Other_EIN_51_ = memberEin51
                End If

                If Not String.IsNullOrEmpty(memberName52.Trim) Then
                    form1094C.Other_Name52_1_ = memberName52
                End If
                If Not String.IsNullOrEmpty(memberEin52.Trim) Then
                    form1094C.Other_EIN_52_ = memberEin52
                End If
                If Not String.IsNullOrEmpty(memberName53.Trim) Then
                    form1094C.Other_Name53_1_ = memberName53
                End If
                If Not String.IsNullOrEmpty(memberEin53.Trim) Then
                    form1094C.Other_EIN_53_ = memberEin53
                End If
                If Not String.IsNullOrEmpty(memberName54.Trim) Then
                    form1094C.Other_Name54_1_ = memberName54
                End If
                If Not String.IsNullOrEmpty(memberEin54.Trim) Then
                    form1094C.Other_EIN_54_ = memberEin54
                End If
                If Not String.IsNullOrEmpty(memberName55.Trim) Then
                    form1094C.Other_Name55_1_ = memberName55
                End If
                If Not String.IsNullOrEmpty(memberEin55.Trim) Then
                    form1094C.Other_EIN_55_ = memberEin55
                End If
                If Not String.IsNullOrEmpty(memberName56.Trim) Then
                    form1094C.Other_Name56_1_ = memberName56
                End If
                If Not String.IsNullOrEmpty(memberEin56.Trim) Then
                    form1094C.Other_EIN_56_ = memberEin56
                End If
                If Not String.IsNullOrEmpty(memberName57.Trim) Then
                    form1094C.Other_Name57_1_ = memberName57
                End If
                If Not String.IsNullOrEmpty(memberEin57.Trim) Then
                    form1094C.Other_EIN_57_ = memberEin57
                End If
                If Not String.IsNullOrEmpty(memberName58.Trim) Then
                    form1094C.Other_Name58_1_ = memberName58
                End If
                If Not String.IsNullOrEmpty(memberEin58.Trim) Then
                    form1094C.Other_EIN_58_ = memberEin58
                End If
                If Not String.IsNullOrEmpty(memberName59.Trim) Then
                    form1094C.Other_Name59_1_ = memberName59
                End If
                If Not String.IsNullOrEmpty(memberEin59.Trim) Then
                    form1094C.Other_EIN_59_ = memberEin59
                End If
                If Not String.IsNullOrEmpty(memberName60.Trim) Then
                    form1094C.Other_Name60_1_ = memberName60
                End If
                If Not String.IsNullOrEmpty(memberEin60.Trim) Then
                    form1094C.Other_EIN_60_ = memberEin60
                End If
                If Not String.IsNullOrEmpty(memberName61.Trim) Then
                    form1094C.Other_Name61_1_ = memberName61
                End If
                If Not String.IsNullOrEmpty(memberEin61.Trim) Then
                    form1094C.Other_EIN_61_ = memberEin61
                End If
                If Not String.IsNullOrEmpty(memberName62.Trim) Then
                    form1094C.Other_Name62_1_ = memberName62
                End If
                If Not String.IsNullOrEmpty(memberEin62.Trim) Then
                    form1094C.Other_EIN_62_ = memberEin62
                End If
                If Not String.IsNullOrEmpty(memberName63.Trim) Then
                    form1094C.Other_Name63_1_ = memberName63
                End If
                If Not String.IsNullOrEmpty(memberEin63.Trim) Then
                    form1094C.Other_EIN_63_ = memberEin63
                End If
                If Not String.IsNullOrEmpty(memberName64.Trim) Then
                    form1094C.Other_Name64_1_ = memberName64
                End If
                If Not String.IsNullOrEmpty(memberEin64.Trim) Then

                    form1094C.Other_EIN_64_ = memberEin64
                End If
                If Not String.IsNullOrEmpty(memberName65.Trim) Then
                    form1094C.Other_Name65_1_ = memberName65
                End If
                If Not String.IsNullOrEmpty(memberEin65.Trim) Then

                    form1094C.Other_EIN_65_ = memberEin65
                End If

                ' Forms are added in row order, which is what lets Efile1094C copy them by the
                ' same index i.
                ResultList.Add(form1094C)

                ' Force garbage collection to fight memory leak
                MyMsg.FlushMemory()


            Next '                                  <------ Form

            'Add this return value at the end.
            Return ResultList

        Catch ex As Exception
            ' Logs the section label, the message, the stack trace and any inner exception
            ' message, or an empty string when there is none. No message is shown to the user
            ' here.
            BaseExcelExport.WriteLog("1094-C", ex.Message, ex.StackTrace,
                                 If(ex.InnerException IsNot Nothing, ex.InnerException.Message,
                                    String.Empty))
            ' Forms already built for earlier rows are discarded, and the caller receives Nothing
            ' rather than a partial list.
            Return Nothing
        End Try

    End Function
#End Region

End Class
