' Imports 1099-C form data from an Excel template into the SQLite store for the current filer.
' GetExcelData copies and reads the workbook into the shared DtImportedExcel table.
' ValidateExcelData and GetImportErrorData then mark invalid rows and collect them in DtError.
' DeleteExcelErrorData drops those rows and tags the rest as new or existing recipients, Modify
' writes the recipient entities, and UpdateTaxForm writes the form rows. The Error column of
' DtImportedExcel carries state from step to step, so each step depends on the values the one
' before it left. Many steps report problems with a returned message or a message box rather than
' by throwing.
Imports System.Data.SQLite
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports System.IO
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Works on base-class state such as DtImportedExcel, DtError, StrErrorResult, FilerId and
''' tempFolderPath, which these methods read and overwrite in place.
''' </summary>
Public Class ExcelImport1099CVm
    Inherits BaseExcelImport

    ''' <summary>
    ''' Worksheet read from the workbook; the same value is written to each row's FileType column
    ''' and appears in the wrong-template message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099C"

    ''' <summary>
    ''' Number of instruction rows at the top of the template. GetExcelData adds it to the requested
    ''' record count, so 100 records means 109 rows are read, and RemoveImportInstructionRows strips
    ''' the top rows based on it.
    ''' </summary>
    Protected Property CountOfInstructionRows() As Object = 9

    ' A1:X1
    Protected Property FirstRow As String = "A1:X1"

    ''' <summary>
    ''' Twenty-four columns, A through X, which is the width of the FirstRow range; passed to
    ''' ReadExcelFile as the number of columns to read.
    ''' </summary>
    Protected Property TotalColumns As Integer = 24

    Public Shared Property Message As String

    ''' <summary>
    ''' Passed to every RecipientVm built in ValidateFields; the constructor does not set it, so it
    ''' stays Nothing unless a caller assigns it.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm


    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <returns>This function gets the data from excel file</returns>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        ' Declared before the Try so the outer Catch can reach it; if the failure comes before the
        ' copy is made, it is still empty and the Kill attempt there fails silently.
        Dim copyPathName As String = String.Empty
        Try 'in case file open
            'copy Excel file to temp directory
            If (File.Exists(tempFolderPath + "excel.xlsx")) Then
                File.Delete(tempFolderPath + "excel.xlsx")
            End If

            ' All later reads use this fixed-name copy in the temp folder, not the user's file;
            ' the delete just above clears any copy left by an earlier import.
            FileCopy(excelFileLocation, tempFolderPath + "excel.xlsx")

            copyPathName = tempFolderPath + "excel.xlsx"
            Dim ss As SpreadsheetDocument
            Try
                ' Opened read-only only to check the package Title; a file that is not a readable
                ' Open XML package returns a message instead of throwing.
                ss = SpreadsheetDocument.Open(copyPathName, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            Dim excelFileTitle As String = ss.PackageProperties.Title
            If excelFileTitle IsNot Nothing Then
                ' The package is disposed on both branches before ReadExcelFile opens the same
                ' copy, so no handle on it is left open.
                ss.Dispose()
                ' A template is accepted only when its document Title contains the text of
                ' SoftwareTaxYear; a missing Title or a different year returns the
                ' get-the-template message.
                If excelFileTitle.ToString().Contains(SoftwareTaxYear.ToString()) Then
                    ' Example: 50 requested records plus 9 instruction rows gives 59 rows read
                    ' from the sheet.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Removes rows left from an earlier import; columns added earlier by
                        ' CreateImportDataTableFields remain in the table.
                        DtImportedExcel.Clear()

                        ReadExcelFile(copyPathName, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return ("Please choose a correct " + NameOfExcelWorksheet + " template.")
                    End Try


                    ' No rows read means the sheet was empty or did not match, so none of the
                    ' steps below run.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If
                    ' Order matters: the instruction rows are removed first, then the extra
                    ' columns that later steps write into are added, then DtError gets its schema.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    ' The caller receives the result of DeleteExtraNum on DtImportedExcel, while
                    ' later methods keep working on DtImportedExcel itself.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                ss.Dispose()
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            Try
                ' Removes the temp copy after a failure; any error raised by that is ignored, so
                ' the original message still reaches the box below.
                Kill(copyPathName)

            Catch exTwo As Exception
                'swallow the exception

            End Try

            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
        Finally
            Utilities.MyMsg.FlushMemory()
        End Try

        ' An empty string tells the caller the read succeeded. Each failure above returns its own
        ' message, except the outer Catch, which shows a box and then also ends here.
        Return String.Empty
    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' Guard: with fewer rows than CountOfInstructionRows, a message is returned and
            ' nothing is removed.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            ' Remove the instruction rows
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                ' Removes from the highest index down so earlier indexes do not shift during the
                ' loop; with CountOfInstructionRows at 9, i runs from 7 to 0 and deletes the first
                ' eight rows.
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception

        End Try

        ' Returns empty even when RemoveAt threw, because the Catch above does nothing.
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' The Error column serves as a marker that the extra columns already exist, so repeated
        ' imports on the same table do not add duplicate column names, which
        ' DataColumnCollection.Add rejects.
        If Not (DtImportedExcel.Columns.Contains("Error")) Then
            Dim col1 As DataColumn = New DataColumn With
        {
        .ColumnName = "Error",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col1)

            Dim col2 As DataColumn = New DataColumn With
        {
        .ColumnName = "ClientId",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col2)

            ' ExistId receives the Id of a matching stored recipient in DeleteExcelErrorData, and
            ' Modify reads it when updating that recipient.
            Dim col5 As DataColumn = New DataColumn With {
           .ColumnName = "ExistId",
           .DataType = GetType(String)
          }
            DtImportedExcel.Columns.Add(col5)


            Dim col3 As DataColumn = New DataColumn With
        {
        .ColumnName = "isVoid",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col3)

            Dim col4 As DataColumn = New DataColumn With
        {
        .ColumnName = "IsCorrected",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col4)

            Dim col6 As DataColumn = New DataColumn With
        {
        .ColumnName = "TaxYear",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col6)

            Dim col7 As DataColumn = New DataColumn With
        {
        .ColumnName = "IsPrinted",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col7)

            Dim col8 As DataColumn = New DataColumn With
        {
        .ColumnName = "IsEfile",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col8)

            Dim col9 As DataColumn = New DataColumn With
        {
        .ColumnName = "IsFinished",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col9)

            ' FilerId is the only integer column here; ValidateExcelData fills it from the base
            ' FilerId.
            Dim col10 As DataColumn = New DataColumn With
        {
        .ColumnName = "FilerId",
        .DataType = GetType(Integer)
        }
            DtImportedExcel.Columns.Add(col10)

            Dim col11 As DataColumn = New DataColumn With
        {
        .ColumnName = "FileType",
        .DataType = GetType(String)
        }
            DtImportedExcel.Columns.Add(col11)
        End If

        Return String.Empty

    End Function

    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' Same guard as for the import table: an existing Error column means the schema is already
        ' built. The columns mirror what GetImportErrorData copies for each row.
        If Not (DtError.Columns.Contains("Error")) Then
            Dim col0 As DataColumn = New DataColumn With
        {
        .ColumnName = "FilerId",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col0)

            Dim col1 As DataColumn = New DataColumn With
        {
        .ColumnName = "rfin",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col1)

            Dim col2 As DataColumn = New DataColumn With
        {
        .ColumnName = "rname1",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col2)

            Dim col3 As DataColumn = New DataColumn With
        {
        .ColumnName = "LastName",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col3)

            Dim col4 As DataColumn = New DataColumn With
        {
        .ColumnName = "CompanyName",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col4)


            Dim col5 As DataColumn = New DataColumn With
        {
        .ColumnName = "raddress1",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col5)

            Dim col6 As DataColumn = New DataColumn With
        {
        .ColumnName = "raddress2",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col6)

            Dim col7 As DataColumn = New DataColumn With
        {
        .ColumnName = "rcity",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col7)

            ' For non-US rows, GetImportErrorData stores Province in this column and PostalCode in
            ' rzip.
            Dim col8 As DataColumn = New DataColumn With
        {
        .ColumnName = "rstate",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col8)


            Dim col9 As DataColumn = New DataColumn With
        {
        .ColumnName = "rzip",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col9)

            Dim col10 As DataColumn = New DataColumn With
        {
        .ColumnName = "FileType",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col10)

            Dim col100 As DataColumn = New DataColumn With
        {
        .ColumnName = "Error",
        .DataType = GetType(String)
        }
            DtError.Columns.Add(col100)
        End If

        Return String.Empty

    End Function

    Public Overrides Sub DeleteData()
        Try
            'data access
            'delete data for taxYear and a filerid
            Dim parameters As SQLiteParameter() = New SQLiteParameter(2) {}
            ' Deletes by the current filer's Id through Delete1099CByFiler; any failure is
            ' rethrown to the caller.
            parameters(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099CByFiler, parameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            Dim rowIndx As Int32
            For rowIndx = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared and reused for each row, so it is reset and seeded with
                ' the Error prefix; GetImportErrorData later selects rows whose Error text starts
                ' with those five letters.
                StrErrorResult.Clear()

                StrErrorResult.Append("Error |")

                ' A blank country defaults to US; any other value is normalized by
                ' ValidCountryCode before validation reads it.
                If (DtImportedExcel.Rows(rowIndx)("CountryCode").ToString() = String.Empty) Then
                    DtImportedExcel.Rows(rowIndx)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(rowIndx)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(rowIndx)("CountryCode").ToString())
                End If

                Dim accountno As String = DtImportedExcel.Rows(rowIndx)("raccountno").ToString.ToUpper().Trim()
                DtImportedExcel.Rows(rowIndx)("raccountno") = accountno

                Dim cmtCheck As String = DtImportedExcel.Rows(rowIndx)("f5_bit").ToString.ToUpper()
                ' f5_bit is normalized through ExcelUtil.BooleanCheck before validation, and
                ' UpdateTaxForm later reads it in that form.
                DtImportedExcel.Rows(rowIndx)("f5_bit") = ExcelUtil.BooleanCheck(cmtCheck)

                Dim result = ValidateFields(DtImportedExcel.Rows(rowIndx))

                For Each kvp In result
                    'get field name list
                    Dim fieldList = kvp.Key.Split("|")(1).Split(",")

                    ' Each result key has the form prefix|field1,field2. The message is appended
                    ' once for each listed field that exists as a column, so a key naming two
                    ' columns adds its message twice. Error is written only on a match, so rows
                    ' that pass validation keep an empty Error.
                    For Each item In fieldList
                        If DtImportedExcel.Columns.Contains(item) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")

                            DtImportedExcel.Rows(rowIndx)("Error") = StrErrorResult
                        End If
                    Next
                Next

                'blank_row
                If (DtImportedExcel.Rows(rowIndx)("rname1").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(rowIndx)("LastName").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(rowIndx)("CompanyName").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(rowIndx)("Error").ToString() = String.Empty) Then

                    ' A row counts as blank only when first name, last name, company and Error are
                    ' all empty. It is tagged so the next loop deletes it, and placeholder names
                    ' fill its display fields.
                    DtImportedExcel.Rows(rowIndx)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndx)("rfin") = "Blank"
                    DtImportedExcel.Rows(rowIndx)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(rowIndx)("CompanyName") = "Name_Missing"
                End If

                Utilities.MyMsg.FlushMemory()

            Next rowIndx

            'delete blank record
            For rowIndx = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Walks backwards so RemoveAt does not shift rows that are still to be checked.
                If (DtImportedExcel.Rows(rowIndx)("Error").ToString() = "Blank") Then
                    DtImportedExcel.Rows.RemoveAt(rowIndx)
                End If
            Next


            ' Change column values on Data Grid view
            For rowIndex = 0 To DtImportedExcel.Rows.Count - 1
                'set fields isVoid, IsCorrected etc


                DtImportedExcel.Rows(rowIndex)("IsVoid") = 0
                ' Fixed defaults for every remaining row. The ClientId here only fills the grid,
                ' because UpdateTaxForm computes the stored ClientId itself.
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = 0
                DtImportedExcel.Rows(rowIndex)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = 0
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = 0
                DtImportedExcel.Rows(rowIndex)("IsFinished") = 1

                DtImportedExcel.Rows(rowIndex)("FilerId") = FilerId
                ' FileType receives the worksheet name, 1099C.
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting the DefaultView changes only what the grid shows; DtImportedExcel.Rows keeps
            ' its order for the later index loops.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' On failure the message is both shown and returned; an empty return means validation
            ' ran to the end.
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Dim arrLength As Integer
        Dim intErrorMsg As String
        Try
            ' Clears rows only, so the columns from CreateImportDataErrors remain.
            DtError.Clear()

            For rowIndx = 0 To DtImportedExcel.Rows.Count - 1
                'validate record fields
                intErrorMsg = DtImportedExcel.Rows(rowIndx)("Error").ToString()
                arrLength = intErrorMsg.Length

                If arrLength > 0 Then

                    ' Only rows marked by ValidateExcelData start with Error, because blank rows
                    ' were already removed; each match is copied into the error sheet.
                    If intErrorMsg.Substring(0, 5) = "Error" Then

                        Dim dr As DataRow = DtError.NewRow()
                        dr("FilerId") = DtImportedExcel.Rows(rowIndx)("FilerId")
                        dr("rfin") = DtImportedExcel.Rows(rowIndx)("rfin").ToString()
                        dr("rname1") = DtImportedExcel.Rows(rowIndx)("rname1").ToString()
                        dr("LastName") = DtImportedExcel.Rows(rowIndx)("LastName").ToString()
                        dr("CompanyName") = DtImportedExcel.Rows(rowIndx)("CompanyName").ToString()
                        dr("raddress1") = DtImportedExcel.Rows(rowIndx)("raddress1").ToString()
                        dr("raddress2") = DtImportedExcel.Rows(rowIndx)("raddress2").ToString()
                        dr("rcity") = DtImportedExcel.Rows(rowIndx)("rcity").ToString()
                        ' The error sheet has one state and zip pair: US rows fill it from rstate
                        ' and rzip, and other rows fill it from Province and PostalCode.
                        If DtImportedExcel.Rows(rowIndx)("CountryCode").ToString() = "US" Then
                            dr("rstate") = DtImportedExcel.Rows(rowIndx)("rstate").ToString()
                            dr("rzip") = DtImportedExcel.Rows(rowIndx)("rzip").ToString()
                        Else
                            dr("rstate") = DtImportedExcel.Rows(rowIndx)("Province").ToString()
                            dr("rzip") = DtImportedExcel.Rows(rowIndx)("PostalCode").ToString()
                        End If
                        dr("FileType") = DtImportedExcel.Rows(rowIndx)("FileType").ToString()
                        dr("Error") = DtImportedExcel.Rows(rowIndx)("Error").ToString()
                        ' Rows are appended to DtError, which was cleared at the start.
                        DtError.Rows.Add(dr)
                    End If

                End If ' Length

            Next rowIndx

            ' Hands back the shared DtError object itself, which SaveToErrorExcel later writes
            ' out.
            excelErrorTable = DtError

            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            ' Errors are shown but not returned; the method returns empty either way.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim name1 As String
        Dim lastName As String
        Dim name2 As String

        ' Drops every row with any Error text, so only rows that passed validation move on to be
        ' saved; this loop runs outside the Try below.
        For i As Int32 = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If (DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty) Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next


        For rowIndx = 0 To DtImportedExcel.Rows.Count - 1 Step 1
            ' Every remaining row starts as 1, meaning a new recipient; the lookup below changes
            ' matched rows to 2.
            DtImportedExcel.Rows(rowIndx)("Error") = "1"
        Next

        Try ' Validae this record against table. Need to check transaction flag. This is to allo duplicate record for the same event

            For rowIndx = 0 To DtImportedExcel.Rows.Count - 1 Step 1
                'validate record fields, except for Instruction Rows
                Dim rfin As String = StringUtil.GetLeft(DtImportedExcel.Rows(rowIndx)("rfin"), 11).Trim()
                name1 = StringUtil.GetLeft(DtImportedExcel.Rows(rowIndx)("rname1"), 40).Trim()
                lastName = StringUtil.GetLeft(DtImportedExcel.Rows(rowIndx)("LastName"), 40).Trim()
                name2 = StringUtil.GetLeft(DtImportedExcel.Rows(rowIndx)("CompanyName"), 40).Trim()

                ' This key must be built exactly like the Description saved in Modify: encrypted
                ' TIN, first name, last name and company joined by single spaces, then trimmed. An
                ' empty middle part leaves two spaces, so both sides must keep that. Both cut the
                ' TIN to 11 characters and each name to 40.
                Dim recipient As String = DataEncryption.Encrypt(rfin) & " " & name1 & " " & lastName & " " & name2
                recipient = recipient.Trim()
                'added line above 10/7/2015 because if either field is blank (no name2) then some string concatenation must happen above for a match in the db

                Dim parameters As SQLiteParameter() = New SQLiteParameter(2) {}
                ' The lookup uses the row's FilerId, set in ValidateExcelData, together with the
                ' description key built above.
                parameters(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(rowIndx)("FilerId").ToString())
                parameters(1) = New SQLiteParameter("@Number", recipient)

                Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, parameters)

                ' A match marks the row as an existing recipient and stores the second column of
                ' the first result row as ExistId; with no match, the row stays 1.
                If ds.Tables(0).Rows.Count > 0 Then
                    'get error no 2 first
                    DtImportedExcel.Rows(rowIndx)("Error") = "2"
                    DtImportedExcel.Rows(rowIndx)("ExistId") = ds.Tables(0)(0)(1)
                End If
            Next rowIndx

            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' Writes out DtError, which GetImportErrorData filled, for the current FilerId; the table
        ' passed in is not used.
        Return SaveToErrorExcelWithName2(DtError, FilerId)

    End Function

    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errorDictionary = New Dictionary(Of String, String)()

        Try
            '1 new, 2 existing
            Dim personVm As PersonVM = New PersonVM()
            Dim strEncrytedFid As String
            Dim county As String
            Dim description As String

            ' en-US TextInfo used to title-case province names before GetProvince, so ONTARIO
            ' becomes ontario and then Ontario.
            Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo

            ' rowIndx is a DataRow; rows whose Error is neither 1 nor 2 are skipped.
            For Each rowIndx In DtImportedExcel.Rows
                'for client new or modify

                If rowIndx("Error") = "1" Then 'case1: new record
                    ' The TIN is cut to 11 characters and trimmed before encryption, the same form
                    ' DeleteExcelErrorData encrypts for its lookup key.
                    strEncrytedFid = DataEncryption.Encrypt(StringUtil.GetLeft(rowIndx("rfin"), 11).Trim())

                    'person account insert
                    personVm = New PersonVM()

                    'correct EIN Length
                    If StringUtil.GetLeft(rowIndx("rfin"), 11).Trim().Length = 10 Then
                        ' A 10-character TIN such as 12-3456789 is flagged as not an SSN; any
                        ' other length, such as the 11 characters of 123-45-6789, is flagged as an
                        ' SSN.
                        personVm.IsTaxIdSsn = False
                    Else
                        personVm.IsTaxIdSsn = True
                    End If

                    personVm.EntityName2 = StringUtil.GetLeft((rowIndx("CompanyName")), 40).Trim()
                    personVm.AddressLine1 = StringUtil.GetLeft((rowIndx("raddress1")), 40).Trim()
                    personVm.AddressLine2 = StringUtil.GetLeft((rowIndx("raddress2")), 40).Trim()
                    personVm.City = StringUtil.GetLeft((rowIndx("rcity")), 40).Trim()
                    personVm.CountryCode = UCase(StringUtil.GetLeft(rowIndx("CountryCode"), 2)).Trim()

                    ' US rows keep a 2-letter state and a 10-character zip; other countries map
                    ' the province name through GetProvince and allow a 15-character postal code.
                    If StringUtil.GetLeft(rowIndx("CountryCode"), 2).ToLower() = "us" Then
                        personVm.StateOrProvince = UCase(StringUtil.GetLeft(rowIndx("rstate"), 2))
                        personVm.PostalCode = StringUtil.GetLeft((rowIndx("rzip")), 10).Trim()
                    Else
                        county = StringUtil.GetLeft(rowIndx("Province"), 25).ToLower().Trim()

                        personVm.StateOrProvince = GetProvince(StringUtil.GetLeft((rowIndx("CountryCode")), 2).ToUpper(), myTI.ToTitleCase(county))
                        personVm.PostalCode = UCase(StringUtil.GetLeft((rowIndx("PostalCode")), 15)).Trim()
                    End If


                    personVm.Phone.Number = StringUtil.GetLeft((rowIndx("rphone")), 20).Trim()

                    ' Phone numbers are reformatted only for US and CA and only when present; all
                    ' others are stored as typed, cut to 20 characters.
                    If personVm.CountryCode = "US" OrElse personVm.CountryCode = "CA" Then
                        If personVm.Phone.Number.Length > 0 Then
                            personVm.Phone.Number = StringUtil.NorthAmericaPhoneNumber(personVm.Phone.Number)
                        End If
                    End If

                    personVm.TaxId = strEncrytedFid
                    personVm.PersonNameLast = StringUtil.GetLeft((rowIndx("LastName")), 40).Trim()
                    personVm.PersonNameFirst = StringUtil.GetLeft((rowIndx("rname1")), 40).Trim()

                    personVm.PersonNameMiddle = StringUtil.GetLeft((rowIndx("MiddleName")), 1).Trim().ToUpper()
                    personVm.PersonNameSuffix = StringUtil.GetLeft(rowIndx("Suffix"), 3).Trim()

                    ' Must stay identical to the key built in DeleteExcelErrorData, or a later
                    ' import of the same recipient is inserted again instead of updated.
                    description = strEncrytedFid + " " + StringUtil.GetLeft((rowIndx("rname1")), 40).Trim() + " " + StringUtil.GetLeft((rowIndx("LastName")), 40).Trim() + " " + StringUtil.GetLeft((rowIndx("CompanyName")), 40).Trim()
                    description = description.Trim()
                    personVm.Description = description

                    Dim parameters As SQLiteParameter()

                    'insert Recipient Business Entity
                    parameters = New SQLiteParameter(16) {}
                    parameters(0) = New SQLiteParameter("@EntityName2", personVm.EntityName2)
                    parameters(1) = New SQLiteParameter("@EntityType", "P")
                    parameters(2) = New SQLiteParameter("@TaxId", strEncrytedFid)
                    parameters(3) = New SQLiteParameter("@PersonNameLast", personVm.PersonNameLast)
                    parameters(4) = New SQLiteParameter("@PersonNameFirst", personVm.PersonNameFirst)
                    parameters(5) = New SQLiteParameter("@PersonNameMiddle", personVm.PersonNameMiddle)
                    parameters(6) = New SQLiteParameter("@PersonNameSuffix", personVm.PersonNameSuffix)
                    parameters(7) = New SQLiteParameter("@AddressStreetLine1", personVm.AddressLine1)
                    parameters(8) = New SQLiteParameter("@AddressStreetLine2", personVm.AddressLine2)
                    parameters(9) = New SQLiteParameter("@AddressCity", personVm.City)
                    parameters(10) = New SQLiteParameter("@AddressStateOrProvince", personVm.StateOrProvince)
                    parameters(11) = New SQLiteParameter("@AddressPostalCode", personVm.PostalCode)
                    parameters(12) = New SQLiteParameter("@AddressCountryCode", personVm.CountryCode)

                    parameters(13) = New SQLiteParameter("@Phone", personVm.Phone.Number)
                    parameters(14) = New SQLiteParameter("@IsSSN", personVm.IsTaxIdSsn)
                    parameters(15) = New SQLiteParameter("@ControlId", String.Empty)
                    ' Inserts the recipient entity with type P; the next query then runs over
                    ' business entities with no parameters.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, parameters)

                    'to addess other entity case: set to null


                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)

                    ' A short pause between inserting the entity and looking up its new Id by
                    ' first name, last name, company and encrypted TIN.
                    Thread.Sleep(50)

                    'insert new recipient
                    Dim nextRecipientID As String = DataAccess.GetNewlyCreatedID(personVm.PersonNameFirst, personVm.PersonNameLast, personVm.EntityName2, strEncrytedFid)
                    ' The recipient link row, carrying the description key, is written only when
                    ' the new entity's Id is found.
                    If Not String.IsNullOrEmpty(nextRecipientID) Then
                        Dim strNextRecipientID = nextRecipientID
                        parameters = New SQLiteParameter(3) {}
                        parameters(0) = New SQLiteParameter("@RecipientId", strNextRecipientID)
                        parameters(1) = New SQLiteParameter("@FilerId", FilerId)
                        parameters(2) = New SQLiteParameter("@Description", personVm.Description)
                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, parameters)
                    End If

                ElseIf rowIndx("Error") = "2" Then ' Case 2: existing record, need to check transaction
                    Dim stateOrProv As String
                    Dim zipCode As String
                    Dim provinceCode As String
                    Dim strPhoneNumber As String
                    'get country code from row
                    Dim existId As Object = rowIndx("ExistId")
                    'update
                    If StringUtil.GetLeft(rowIndx("CountryCode"), 2).ToLower() = "us" Then
                        stateOrProv = UCase(StringUtil.GetLeft(rowIndx("rstate"), 2))
                        zipCode = StringUtil.GetLeft(rowIndx("rzip"), 10).Trim()
                        ' provinceCode holds the country code here, US for US rows, and is used
                        ' only to decide phone formatting below.
                        provinceCode = "US"
                    Else
                        county = StringUtil.GetLeft(rowIndx("Province"), 25).ToLower().Trim()

                        stateOrProv = GetProvince(StringUtil.GetLeft(rowIndx("CountryCode"), 2).ToUpper(), myTI.ToTitleCase(county))
                        zipCode = UCase(StringUtil.GetLeft(rowIndx("PostalCode"), 15)).Trim()
                        provinceCode = StringUtil.GetLeft(rowIndx("CountryCode"), 2).Trim().ToUpper()
                    End If

                    strPhoneNumber = StringUtil.GetLeft((rowIndx("rphone")), 20).Trim()

                    If provinceCode = "US" OrElse provinceCode = "CA" Then
                        If strPhoneNumber.Length > 0 Then
                            strPhoneNumber = StringUtil.NorthAmericaPhoneNumber(strPhoneNumber)
                        End If
                    End If

                    Dim parameters As SQLiteParameter() = New SQLiteParameter(9) {}
                    parameters(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft((rowIndx("raddress1")), 40).Trim())
                    parameters(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft((rowIndx("raddress2")), 40).Trim())
                    parameters(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft((rowIndx("rcity")), 40).Trim())
                    parameters(3) = New SQLiteParameter("@AddressStateOrProvince", stateOrProv)
                    parameters(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(rowIndx("CountryCode"), 2)).Trim())
                    parameters(5) = New SQLiteParameter("@AddressPostalCode", zipCode)
                    parameters(6) = New SQLiteParameter("@Phone", strPhoneNumber)

                    ' The update targets the stored entity found in DeleteExcelErrorData; only the
                    ' address and phone change, not the names or the TIN.
                    parameters(7) = New SQLiteParameter("@Id", existId)
                    parameters(8) = New SQLiteParameter("@ControlId", String.Empty)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, parameters)

                End If 'new or existing
                Utilities.MyMsg.FlushMemory()
            Next rowIndx

        Catch ex As Exception
            ' A failure stops the remaining rows; rows already processed are not undone here.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        If errorDictionary.Count > 0 Then
            'Return total and rownum and error type
            Return errorDictionary
        Else
            Return Nothing
        End If

    End Function

    Public Overrides Sub PrepareData()
        ' Passes the import table and the current filer's Id to the base routine; any non-empty
        ' result is shown to the user.
        Dim strPrepare As String = PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)
        If (strPrepare <> String.Empty) Then
            MsgBox(strPrepare, , "1099-C Import")
        End If
    End Sub

    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each drImportedExcel In DtImportedExcel.Rows
                Dim errId As Integer
                Dim clientId As String
                Dim strTemp = Trim(drImportedExcel("Error").ToString())

                ' The row's Error text is read as an integer. Zero rolls back the entity written
                ' for the row; any other value is used as the id for the ClientId lookup and as
                ' @RecipientId in the insert. A non-numeric value throws and ends the loop in the
                ' Catch.
                errId = CInt(strTemp)
                If errId = 0 Then
                    RollBackBusinessEntity(drImportedExcel)
                Else
                    'get client max transactionId
                    clientId = DataAccess.GetMaxTransaction("IrsFormData1099c", errId)
                    If String.IsNullOrWhiteSpace(clientId) Then
                        clientId = 1
                    Else
                        ' The new ClientId is one more than what GetMaxTransaction returns, so 4
                        ' becomes 5; an empty result starts at 1.
                        clientId = (Integer.Parse(clientId) + 1).ToString()
                    End If
                    Dim parameters As SQLiteParameter() = New SQLiteParameter(20) {}

                    parameters(1) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(drImportedExcel("raccountno"), 20).Trim().ToUpper())
                    ' The event date goes through GetDateTimeStr, the same conversion
                    ' ValidateFields checked.
                    parameters(2) = New SQLiteParameter("@EventDate", GetDateTimeStr(drImportedExcel("f1_date").ToString()))

                    ' Amounts are cut to 16 characters, as validated, before CheckImportAmt.
                    parameters(3) = New SQLiteParameter("@AmtDebt", CheckImportAmt(StringUtil.GetLeft((drImportedExcel("f2")), 16)))
                    parameters(4) = New SQLiteParameter("@AmtInterest", CheckImportAmt(StringUtil.GetLeft((drImportedExcel("f3")), 16)))

                    ' Both descriptions are stored cut to 39 characters and trimmed.
                    parameters(5) = New SQLiteParameter("@Description1", StringUtil.GetLeft((drImportedExcel("f4a")), 39).Trim())
                    parameters(6) = New SQLiteParameter("@Description2", StringUtil.GetLeft((drImportedExcel("f4b")), 39).Trim())
                    ' An empty liable flag is stored as False; otherwise the upper-cased value is
                    ' cut to 5 characters, so TRUE and FALSE pass through whole.
                    parameters(7) = New SQLiteParameter("@IsLiable", StringUtil.GetLeft(If(UCase(drImportedExcel("f5_bit").ToString()) = "", "False", UCase(drImportedExcel("f5_bit").ToString())), 5))
                    parameters(8) = New SQLiteParameter("@EventCode", StringUtil.GetLeft((drImportedExcel("f6")), 1).ToUpper())
                    parameters(9) = New SQLiteParameter("@AmtFairMarket", CheckImportAmt(StringUtil.GetLeft((drImportedExcel("f7")), 16)))
                    parameters(10) = New SQLiteParameter("@IsEFile", 0)
                    parameters(11) = New SQLiteParameter("@IsCorrected", 0)
                    parameters(12) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    parameters(13) = New SQLiteParameter("@IsFinished", 1)
                    parameters(14) = New SQLiteParameter("@ClientId", clientId)
                    parameters(15) = New SQLiteParameter("@RecipientId", CInt(Trim(drImportedExcel("Error").ToString())))
                    parameters(16) = New SQLiteParameter("@IsVoid", 0)
                    parameters(17) = New SQLiteParameter("@IsPrinted", 0)

                    parameters(18) = New SQLiteParameter("@FilerId", FilerId)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099C, parameters)

                    Utilities.MyMsg.FlushMemory()
                End If

            Next

            ' Runs once after all inserts, with no parameters.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099C)


            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Rows rolled back above, those with Error 0, are removed last; the loop walks
                ' backwards so indexes stay valid, and the other rows stay in the table.
                If (CDbl(DtImportedExcel.Rows(i)("Error").ToString()) = 0) Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try

        Return Nothing
    End Function

    '#### ------ Excel Import utility functions------ ####

    Private Overloads Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        'For recipient Info including mailing address
        Dim thisRecipientVm As RecipientVm = Nothing
        Dim provStr As String
        Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo

        ' Builds a recipient view model and a form view model from one row and hands them to
        ' Validator1099C; the keys of its result are what ValidateExcelData splits into field
        ' lists.
        thisRecipientVm = New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
        thisRecipientVm.TaxId = drImportedExcel("rfin").ToString().Trim()
        thisRecipientVm.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        thisRecipientVm.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        thisRecipientVm.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        thisRecipientVm.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        thisRecipientVm.EntityName2 = drImportedExcel("CompanyName").ToString().Trim()
        thisRecipientVm.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        thisRecipientVm.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        thisRecipientVm.City = drImportedExcel("rcity").ToString().Trim()
        thisRecipientVm.CountryCode = drImportedExcel("CountryCode").ToString().Trim()
        thisRecipientVm.Phone.Number = drImportedExcel("rphone").ToString()

        If (thisRecipientVm.CountryCode.ToUpper() = "US") Then
            thisRecipientVm.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            thisRecipientVm.PostalCode = drImportedExcel("rzip").ToString().Trim()
        Else
            provStr = drImportedExcel("Province").ToString().ToLower().Trim()
            ' Non-US province names are title-cased, the same form Modify passes to GetProvince.
            thisRecipientVm.StateOrProvince = myTI.ToTitleCase(provStr)

            thisRecipientVm.PostalCode = drImportedExcel("PostalCode").ToString().Trim()

        End If

        Dim thisForm1099CVm = New IrsForm1099CVm(thisRecipientVm)
        thisForm1099CVm.CurrFilerId = FilerId

        ' The account number is cut to 22 characters for validation, while UpdateTaxForm stores it
        ' cut to 20.
        thisForm1099CVm.AccountNumber = StringUtil.GetLeft(drImportedExcel("raccountno").ToString(), 22).ToUpper().Trim()
        thisForm1099CVm.EventDate = GetDateTimeStr(drImportedExcel("f1_date").ToString())

        thisForm1099CVm.AmtDebt = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 16)
        thisForm1099CVm.AmtInterest = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 16)

        thisForm1099CVm.Description1 = StringUtil.GetLeft(drImportedExcel("f4a").ToString(), 40).Trim()
        thisForm1099CVm.Description2 = StringUtil.GetLeft(drImportedExcel("f4b").ToString(), 40).Trim()

        'bool value to create XML
        thisForm1099CVm.IsLiable = drImportedExcel("f5_bit").ToString().ToUpper()


        thisForm1099CVm.EventCode = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 1).ToUpper()
        thisForm1099CVm.AmtFairMarket = StringUtil.GetLeft(drImportedExcel("f7").ToString(), 16)
        Utilities.MyMsg.FlushMemory()

        Dim validator As New Validator1099C()
        Return validator.ValidImport(thisForm1099CVm)
    End Function

    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        Dim strEncrytedFid As Object
        Dim name1 As String
        Dim lastName As String
        Dim name2 As String

        ' Undoes the entity insert for this row by matching the encrypted trimmed TIN and the
        ' three trimmed names.
        strEncrytedFid = DataEncryption.Encrypt(drImport("rfin").ToString().Trim())
        name1 = drImport("rname1").ToString().Trim()
        lastName = drImport("LastName").ToString().Trim()
        name2 = drImport("CompanyName").ToString().Trim()

        Dim parameters As SQLiteParameter() = New SQLiteParameter(4) {}

        parameters(0) = New SQLiteParameter("@TaxId", strEncrytedFid)
        parameters(1) = New SQLiteParameter("@FirstName", name1)
        parameters(2) = New SQLiteParameter("@LastName", lastName)
        parameters(3) = New SQLiteParameter("@name2", name2)

        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, parameters)

        Return Nothing
    End Function

End Class
