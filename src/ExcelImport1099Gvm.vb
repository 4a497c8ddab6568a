' Imports 1099-G recipient and form data from an Excel workbook into the database for the current
' filer. GetExcelData copies the chosen file to a temp path, checks its title metadata and reads
' the 1099G sheet through the ACE OLE DB provider into DtImportedExcel, the table every later step
' reads and rewrites. ValidateExcelData normalizes values, counts in-file duplicates and writes
' validator messages into each row's Error column. GetImportErrorData and SaveToErrorExcel then
' copy the failing rows into DtError and the ErrorExcels table. DeleteExcelErrorData drops failed
' rows and tags the rest "1" or "2", Modify or Update fill a RecipientVM per row and call its
' Update, PrepareData swaps each Error value for a recipient id, and UpdateTaxForm saves one form
' per row with that id. The Error column means something different at each stage, so the calls
' depend on this order.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class ExcelImport1099Gvm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Passed to every RecipientVM built here, in ValidateFields, Modify and Update; it stays
    ''' Nothing unless SetVmMdiHost was called first.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' Takes Object and assigns it to a MdiHostVM field, so the conversion is checked at run time
    ''' and a value of another type throws when set.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = value
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the sheet name "1099G"; it names the OLE DB range, appears in user messages, and is
    ''' written into each row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Header rows above the data. With HDR=YES the provider turns the first sheet row into column
    ''' names, and this count is added to the requested record count to find the last row to read.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    ''' <summary>
    ''' Top-left cell of the range read; EndCell supplies the bottom-right cell and is rebuilt on
    ''' each call of GetExcelData.
    ''' </summary>
    Protected Property StartCell As String
    Protected Property EndCell As String
    Public Shared Property Message As String

    ''' <summary>
    ''' The base constructor receives the filer; the values set here describe the fixed layout of
    ''' the 1099-G template.
    ''' </summary>
    Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099G"
        CountOfInstructionRows = 1
        FirstRow = "A1:AE1"
        StartCell = "A1"
    End Sub

    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Returns an empty string on success and a user message otherwise, and fills excelDataTable
    ''' only on the success path. The workbook is read only through a copy under the application's
    ''' Temp folder.
    ''' </summary>
    Public Overrides Function GetExcelData(ExcelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String

        Try
            'This is for older excel files (xls) and not supported by OLE provider for 64 bit 
            Dim FolderName As String = "Temp"
            ' The Temp folder under the application directory must already exist. FileCopy does
            ' not create it, and its exception is not the OleDbException caught below, so it
            ' reaches the caller after Finally runs.
            Dim TempFilePath As String = My.Application.Info.DirectoryPath & "\" & FolderName & "\"
            ' A fixed file name is used, so Finally can rebuild the same path to delete the copy
            ' without needing this local.
            FileSystem.FileCopy(ExcelFileLocation, TempFilePath & "excel.xlsx")
            TempFilePath = TempFilePath & "excel.xlsx"
            'Check for the correct excel file template here
            'Start
            Dim spreadSheetDocument As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Dim TitleFromMetadata As String
            Try
                ' Opened read-only just to read package properties; a file that is not a valid
                ' Open XML spreadsheet throws here.
                spreadSheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(TempFilePath, False)
            Catch ex As Exception
                ' Files that fail to open get this message; Finally still deletes the copy.
                Return "This Excel file is not a corrrect file."
            End Try
            ' The template is recognized by the Title in the document's core properties; a
            ' workbook without a title is rejected below.
            TitleFromMetadata = spreadSheetDocument.PackageProperties.Title
            If Not TitleFromMetadata Is Nothing Then
                ' The document is closed in both branches, before returning and before the OLE DB
                ' connection reads the same copy.
                spreadSheetDocument.Close()
                ' Only a title containing this year text passes; any other title gets the
                ' get-the-template message.
                If TitleFromMetadata.ToString.Contains("2017") = True Then
                    ' the title has the year
                    EndCell = "AF"
                    ' The last row is the records requested plus the instruction rows. Example:
                    ' 100 records requested gives AF101, so the query reads 1099G$A1:AF101, one
                    ' header row and up to 100 data rows.
                    EndCell = EndCell & (CountOfRecordsRequested + CountOfInstructionRows)
                    'Excel Connection String
                    Dim excelConnection As New OleDb.OleDbConnection(
                   String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;" & "HDR=YES;""", TempFilePath))
                    ' Checked after EndCell is built but before any read; a count of zero would
                    ' end the range at AF1, the header row only.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' Builds the sheet-and-range form the ACE provider accepts in a FROM clause,
                    ' for example [1099G$A1:AF101].
                    Dim selectCommand As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim excelAdapter As New OleDb.OleDbDataAdapter(selectCommand, excelConnection)
                        ' DtImportedExcel is shared base-class state; clearing it keeps rows from
                        ' an earlier import out of this one. Clear removes rows only, so working
                        ' columns added on an earlier run stay, and CreateImportDataTableFields
                        ' then skips re-adding them.
                        DtImportedExcel.Clear()
                        excelAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure to read the range, such as a workbook without a 1099G sheet,
                        ' is reported as the wrong template.
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try


                    ' An empty result means the sheet had no data rows within the requested range.
                    If DtImportedExcel.Rows.Count = 0 Then
                        'File is not a 1099-G excel file
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' These three run in order on the freshly filled table: instruction rows out,
                    ' then the working columns added, then DtError shaped for GetImportErrorData.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    ' The caller's table is whatever DeleteExtraNum returns for DtImportedExcel.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' Deleted here on success; Finally repeats the delete only when the file still
                    ' exists, which also covers the paths that returned early.
                    FileSystem.Kill(TempFilePath)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                spreadSheetDocument.Close()
                Return "Please get the template and try again."
            End If

            'End
        Catch exOle As System.Data.OleDb.OleDbException
            ' This one OLE DB error code gets the close-the-file message; every other OLE DB error
            ' returns the provider's own text.
            If (exOle.ErrorCode = -2147467259) Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", exOle.Message())
        Finally
            'deleting the Temp file created
            Dim tempCopy As String = My.Application.Info.DirectoryPath & "\Temp\excel.xlsx"
            If System.IO.File.Exists(tempCopy) Then
                Kill(tempCopy)
            End If
        End Try
        ' An empty string signals success to the caller.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the Name for a code in lkupCountries. With no matching row FirstOrDefault gives
    ''' Nothing, ToString on it throws, and the catch turns that into an empty string; a failing
    ''' query also ends up empty.
    ''' </summary>
    Function GetCountry(CountryCode As String) As String
        Try
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Of String)(Function(form) form.Name).FirstOrDefault().ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' With CountOfInstructionRows at 1, x is -1 and the loop body never runs, so no data row is
    ''' removed; HDR=YES has already taken the sheet's first row as column names. A count of 3 would
    ''' give x = 1 and remove rows 1 and 0, counting down so indices stay valid.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        ' A table with fewer rows than instruction rows returns an error text instead of throwing.
        If (DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If
        Dim x As Integer = CountOfInstructionRows - 2
        For i As Integer = x To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the working columns the later steps write: Error, the flag and id columns set in
    ''' ValidateExcelData, and FileType. Only Error is tested, so all ten are added together once
    ''' per table and a second call adds none.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If (DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        If (Not DtImportedExcel.Columns.Contains("Error")) Then
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
               .ColumnName = "ClientId",
               .DataType = GetType(String)
           })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "isVoid",
              .DataType = GetType(String)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "IsCorrected",
              .DataType = GetType(String)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "TaxYear",
              .DataType = GetType(String)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "IsPrinted",
              .DataType = GetType(String)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "IsEfile",
              .DataType = GetType(String)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
               .ColumnName = "IsFinished",
               .DataType = GetType(String)
           })
            ' FilerId is the only integer column and takes CurrFilerVm.Id as it is.
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "FilerId",
              .DataType = GetType(Integer)
          })
            DtImportedExcel.Columns.Add(New System.Data.DataColumn() With {
             .ColumnName = "FileType",
             .DataType = GetType(String)
         })
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Shapes DtError with the recipient columns copied by GetImportErrorData and read back by
    ''' SaveToErrorExcel. The guard tests DtImportedExcel, but the columns are added to DtError,
    ''' once, since only Error is tested.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If (DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        If (Not DtError.Columns.Contains("Error")) Then
            DtError.Columns.Add(New System.Data.DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New System.Data.DataColumn() With {
               .ColumnName = "TIN",
               .DataType = GetType(String)
           })
            DtError.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "FIRSTNAME",
              .DataType = GetType(String)
          })
            DtError.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "LASTNAME",
              .DataType = GetType(String)
          })
            DtError.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "NAME2",
              .DataType = GetType(String)
          })
            DtError.Columns.Add(New System.Data.DataColumn() With {
              .ColumnName = "ADDRESS1",
              .DataType = GetType(String)
          })
            DtError.Columns.Add(New System.Data.DataColumn() With {
            .ColumnName = "ADDRESS2",
            .DataType = GetType(String)
        })
            DtError.Columns.Add(New System.Data.DataColumn() With {
             .ColumnName = "CITY",
             .DataType = GetType(String)
         })
            DtError.Columns.Add(New System.Data.DataColumn() With {
            .ColumnName = "STATE",
            .DataType = GetType(String)
        })
            DtError.Columns.Add(New System.Data.DataColumn() With {
            .ColumnName = "ZIP",
            .DataType = GetType(String)
        })
            DtError.Columns.Add(New System.Data.DataColumn() With {
             .ColumnName = "FileType",
             .DataType = GetType(String)
         })
            ' Error is added last, and its presence is what makes later calls skip all twelve
            ' columns.
            DtError.Columns.Add(New System.Data.DataColumn() With {
             .ColumnName = "Error",
             .DataType = GetType(String)
         })
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes the current filer's IrsFormData1099G rows through the DeleteFormsByFiler procedure;
    ''' the table name travels as a parameter.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            ' A VB array bound of 2 gives three slots; only the first two are set here. Any
            ' exception from the delete is passed on to the caller.
            Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
            args(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099G")
            args(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

            Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", args)
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack intact.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs three passes over DtImportedExcel: validate and mark each row, drop rows marked Blank,
    ''' then stamp default columns on the rest. A row's Error stays empty when the validator finds
    ''' nothing, which DeleteExcelErrorData relies on to tell good rows from bad.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared base-class state reused for every row, so it is reset
                ' to the "Error |" prefix each time; GetImportErrorData recognizes error rows by
                ' that prefix.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                'Business Logic-
                If (Not DtImportedExcel.Rows(i)("COUNTRYCODE").ToString() = String.Empty) Then
                    ' Keeps the code when the lookup knows it and blanks it otherwise. From here
                    ' on, COUNTRYCODE holds a code, "US", or blank.
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = If(GetCountry(DtImportedExcel.Rows(i)("COUNTRYCODE").ToString()) = String.Empty, String.Empty, DtImportedExcel.Rows(i)("COUNTRYCODE").ToString())
                Else
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = "US"
                End If

                Dim CheckBox1Value As String
                ' Read upper-cased so BooleanCheck sees one letter case; its result replaces BOX8
                ' in the row and later feeds IsTradeIncome.
                CheckBox1Value = DtImportedExcel.Rows(i)("BOX8").ToString().ToUpper()

                DtImportedExcel.Rows(i)("BOX8") = ExcelUtil.BooleanCheck((CheckBox1Value))

                Dim SSN As String = String.Empty
                Dim RowCount As Integer = 0
                ' Row key: TIN plus first, last and second name, each name cut to 41 characters,
                ' joined by spaces and trimmed. Keys of this shape are also used for the recipient
                ' lookups in the methods below.
                SSN = DtImportedExcel.Rows(i)("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i)("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i)("LASTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i)("NAME2").ToString(), 41)
                SSN = SSN.Trim()
                ' Counts earlier rows with the same key, so the first occurrence gets 0. Example:
                ' if rows 0, 2 and 5 share a key, row 5 compares rows 0 to 4 and gets RowCount 2.
                If (i > 0) Then
                    For k As Integer = 0 To (i - 1)
                        Dim SSNTemp As String = String.Empty
                        SSNTemp = DtImportedExcel.Rows(k)("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(k)("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel(k)("LASTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(k)("NAME2").ToString(), 41)
                        SSNTemp = SSNTemp.Trim()
                        If (SSN = SSNTemp) Then
                            RowCount = RowCount + 1
                        End If
                    Next
                End If

                'Validate the excel data
                Dim errList As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i), RowCount)
                For Each pair As KeyValuePair(Of String, String) In errList
                    ' Keys take the form text|column list, and the part after the first bar is
                    ' split on commas. Example: a key X|TIN,FIRSTNAME with both columns present
                    ' appends its message twice. A key without a bar makes Columns(1) throw, which
                    ' ends the method in the catch.
                    Dim Columns() As String = pair.Key.Split("|")
                    Dim MappedColumns() As String = Columns(1).Split(",")
                    For Each col As String In MappedColumns
                        If (DtImportedExcel.Columns.Contains(col)) Then
                            StrValidationResult = pair.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is rewritten after every append, so it ends up holding the
                            ' prefix and all messages for the row.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no names at all and no validation error is treated as an empty sheet
                ' row. The test reads Error, so a nameless row that drew errors is kept and
                ' reported instead.
                If (DtImportedExcel.Rows(i)("FIRSTNAME").ToString() = String.Empty AndAlso
                DtImportedExcel.Rows(i)("LASTNAME").ToString() = String.Empty AndAlso
                DtImportedExcel.Rows(i)("NAME2").ToString() = String.Empty AndAlso
                DtImportedExcel.Rows(i)("Error").ToString() = String.Empty) Then
                    ' Blank in Error marks the row for the removal pass below; the other values
                    ' written here do not survive it.
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("TIN") = "Blank"
                    DtImportedExcel.Rows(i)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(i)("NAME2") = "Name_Missing"
                End If
            Next
            Threading.Thread.Sleep(100)


            'Delete rows which are blank
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If (DtImportedExcel.Rows(i)("Error").ToString() = "Blank") Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            'Set Default values
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' Defaults for every surviving row, including rows with errors. The column was
                ' added as isVoid; DataTable column lookup falls back to a case-insensitive match,
                ' so this writes to it.
                DtImportedExcel.Rows(i)("IsVoid") = "False"
                DtImportedExcel.Rows(i)("IsCorrected") = "False"
                ' A fixed text year is stored in the row, while UpdateTaxForm sends
                ' _BaseVM.SoftwareTaxYear to the database.
                DtImportedExcel.Rows(i)("TaxYear") = "2017"
                DtImportedExcel.Rows(i)("IsPrinted") = "False"
                ' ClientId "1" is one of the two conditions Modify and Update test before handling
                ' a row.
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = "False"
                DtImportedExcel.Rows(i)("IsFinished") = "True"
                DtImportedExcel.Rows(i)("FilerId") = CurrFilerVm.Id
                ' FileType gets the sheet name and is later copied into DtError and
                ' ErrorExcels.FileType.
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next
            ' Sorting the DefaultView orders only views of the table; Rows keeps its order, and
            ' the loops in this class index Rows directly.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            System.Threading.Thread.Sleep(100)


            Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' Shows the exception text and returns it; rows handled before the failure stay
            ' marked.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.vbExclamation, MyMsg.DefaultButton.vbOk, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return ex.Message
        End Try
        ' Returns Nothing on success; a failure is shown in a message box and its message returned.
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies every row whose Error begins with the validation prefix into DtError and hands
    ''' DtError to the caller by reference. A failure is shown in a message box, and the function
    ''' still returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim drNewRow As DataRow = DtError.NewRow()
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim StrErrorResult As String = String.Empty
                StrErrorResult = DtImportedExcel.Rows(i)("Error").ToString()
                ' A row counts as an error when Error starts with "Error", the prefix written
                ' by validation. This must run before DeleteExcelErrorData writes "1"/"2",
                ' because Substring(0, 5) on a shorter value throws and the catch stops the
                ' copy. DtError is cleared at the start, so it holds only this call's rows.
                If (StrErrorResult.Length > 0 AndAlso StrErrorResult.Substring(0, 5) = "Error") Then
                    drNewRow = DtError.NewRow()

                    ' FilerId is copied from the integer column into DtError's string column.
                    drNewRow("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    drNewRow("TIN") = DtImportedExcel.Rows(i)("TIN").ToString()
                    drNewRow("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                    drNewRow("NAME2") = DtImportedExcel.Rows(i)("NAME2").ToString()
                    drNewRow("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                    drNewRow("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString()
                    drNewRow("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString()
                    drNewRow("CITY") = DtImportedExcel.Rows(i)("CITY").ToString()
                    drNewRow("STATE") = DtImportedExcel.Rows(i)("STATE").ToString()
                    drNewRow("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString()
                    drNewRow("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                    drNewRow("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                    DtError.Rows.Add(drNewRow)
                End If
            Next
            ' The caller gets DtError itself, so a later call to this method clears the table the
            ' caller holds.
            excelErrorTable = DtError
            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.vbExclamation, MyMsg.DefaultButton.vbOk, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes every row with any text in Error, which after ValidateExcelData means rows with
    ''' validator messages, then tags the survivors: "1" by default, "2" when a recipient with the
    ''' same key already exists for the filer. Modify and Update act only on rows still at "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Counts down so removals do not skip rows.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If (DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty) Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        For ctr As Integer = 0 To (DtImportedExcel.Rows.Count - 1)
            ' Every remaining row is marked "1" before the lookups; only rows whose recipient is
            ' found change to "2".
            DtImportedExcel.Rows(ctr)("Error") = "1"
        Next

        Dim TIN As String
        Dim FirstName As String
        Dim LastName As String
        Dim MiddleName As String
        Dim Suffix As String
        Dim FullName As String

        TIN = String.Empty
        FirstName = String.Empty
        LastName = String.Empty
        MiddleName = String.Empty
        FullName = String.Empty


        Try

            For x As Integer = 0 To (DtImportedExcel.Rows.Count - 1)

                TIN = DtImportedExcel.Rows(x).Item("TIN").ToString()
                FirstName = DtImportedExcel.Rows(x).Item("FIRSTNAME").ToString()
                LastName = DtImportedExcel.Rows(x).Item("LASTNAME").ToString()
                Suffix = DtImportedExcel.Rows(x).Item("NAME2").ToString()


                ' This key uses the full TIN and names without the 41-character cut, so long names
                ' give a different key from the one built in ValidateExcelData.
                FullName = TIN + " " + FirstName + " " + LastName + " " + Suffix
                FullName = FullName.Trim()

                Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                args(1) = New SqlClient.SqlParameter("@Number", FullName)

                Dim ds = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)

                ' Any returned row counts as a match; its contents are not read here.
                If ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(x)("Error") = "2"
                End If

            Next

        Catch ex As Exception
            ' A lookup failure shows a message box and leaves the rows not yet visited at "1".
            MsgBox(ex.Message)
        End Try


        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the filer's ErrorExcels records with the rows now in DtError, so it depends on
    ''' GetImportErrorData having filled DtError during this import.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Dim existingError = From x In _Context.ErrorExcels
                            Where x.FilerId = CurrFilerVm.Id

        ' Old records for the filer are removed and saved before any new one is added, so a
        ' failure in the loop leaves the filer with only the new records saved so far.
        _Context.ErrorExcels.RemoveRange(existingError)

        _Context.SaveChanges()

        Try
            Dim CountOfRowsOfExcel = DtError.Rows.Count - 1
            Dim newErrorRecord As ErrorExcel
            Dim CounterOfRecord As Integer = 0
            ' Walks DtError from last to first while numbering from 1. Example: with three error
            ' rows, row 2 gets RecordCountPerFiler 1 and row 0 gets 3.
            For i As Integer = CountOfRowsOfExcel To 0 Step -1
                CounterOfRecord = CounterOfRecord + 1
                newErrorRecord = New ErrorExcel
                newErrorRecord.FilerId = CurrFilerVm.Id.ToString
                newErrorRecord.RecordCountPerFiler = CounterOfRecord
                newErrorRecord.TaxId = DtError.Rows(i)("TIN").ToString()
                newErrorRecord.FirstName = DtError.Rows(i)("FIRSTNAME").ToString()
                newErrorRecord.LastName = DtError.Rows(i)("LASTNAME").ToString()
                newErrorRecord.CompanyName = DtError.Rows(i)("NAME2").ToString()
                newErrorRecord.Address1 = DtError.Rows(i)("ADDRESS1").ToString()
                newErrorRecord.Address2 = DtError.Rows(i)("ADDRESS2").ToString()
                newErrorRecord.City = DtError.Rows(i)("CITY").ToString()
                newErrorRecord.State = DtError.Rows(i)("STATE").ToString()
                newErrorRecord.Zip = DtError.Rows(i)("ZIP").ToString()
                newErrorRecord.FileType = DtError.Rows(i)("FileType").ToString()
                newErrorRecord.ValidationError = DtError.Rows(i)("Error").ToString()
                _Context.ErrorExcels.Add(newErrorRecord)

                ' Saves after each add, one round trip per record, so records before a failing one
                ' stay saved.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If

            Next

            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Excel Data Validation")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds a RecipientVM from each row still marked "1" and calls its Update. When a recipient
    ''' with the row's key exists, its id and business entity id are set on the view model first and
    ''' the id replaces "1" in Error. Rows marked "2" are skipped here and get their id in
    ''' PrepareData.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim err As New Dictionary(Of String, String)
        Dim modificationErrorAndWarningList As New Dictionary(Of String, String)
        Try
            Dim TIN As String
            Dim SSN As String
            Dim RowCount As Integer

            TIN = String.Empty
            SSN = String.Empty
            RowCount = 0

            ' dr is declared as Object, so dr("Error") and the comparisons below are late-bound
            ' and depend on Option Strict being off.
            For Each dr As Object In DtImportedExcel.Rows
                Dim keystr() As String
                keystr = dr.ToString().Split("|")
                ' ClientId is "1" on every row after ValidateExcelData, so in practice the test
                ' turns on Error alone.
                If (dr("Error") = "1" AndAlso dr("ClientId") = "1") Then
                    'If you get to this point in the code, you have passed data validation
                    RowCount = 0
                    ' The TIN is cut to 11 characters for the key and description, while TaxId
                    ' below keeps up to 12.
                    TIN = StringUtil.GetLeft(dr("TIN"), 11)
                    Dim rv = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rv
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)

                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        ' The GetLeft lengths cap each field: two letters for the country, three
                        ' for a US state, eleven for a ZIP, 41 for names and address lines.
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)
                        ' Tests the first two letters of the value left by ValidateExcelData:
                        ' "US" for a blank input, otherwise the code as entered.
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            ' Non-US rows take the PROVINCE and POSTALCODE columns instead of
                            ' STATE and ZIP.
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)

                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        ' Description keeps the untrimmed key, while the lookup below uses the
                        ' trimmed one. Example: TIN 123, names A and B, blank second name gives
                        ' "123 A B " here and "123 A B" for the lookup.
                        Dim newDescription = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = newDescription

                    End With

                    SSN = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                    SSN = SSN.Trim()

                    Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    args(1) = New SqlClient.SqlParameter("@Number", SSN)

                    ' Column 0 of the first result row is read as the recipient id and column 1 as
                    ' the business entity id.
                    Dim ds = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)
                    Dim dt = ds.Tables(0)
                    If dt.Rows.Count > 0 Then
                        ' Error now holds the recipient id, which UpdateTaxForm later converts to
                        ' an integer.
                        dr("Error") = dt.Rows(0)(0)
                        rv.Id = dt.Rows(0)(0)
                        rv.BusinessEntityId = dt.Rows(0)(1)
                        rv.Update()
                    Else
                        rv.Update()
                    End If
                    RowCount = RowCount + 1

                End If
            Next

            ' Saves pending changes in the shared context once all rows are handled.
            _Context.SaveChanges()



            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim message As String = ex.Message
            ' A failure shows a message box; rows after the failing one are not processed and the
            ' function still returns normally.
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Recipient Records", MyMsg.FlagType.vbExclamation, MyMsg.DefaultButton.vbOk, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If err.Count > 0 Then
            modificationErrorAndWarningList = err
            Return modificationErrorAndWarningList
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Repeats Modify row for row; a change to one needs the same change in the other for both
    ''' paths to store recipients alike.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim err As New Dictionary(Of String, String)
        Dim updateErrorAndWarningList As New Dictionary(Of String, String)
        Try
            Dim TIN As String
            Dim SSN As String
            Dim RowCount As Integer

            TIN = String.Empty
            SSN = String.Empty
            RowCount = 0

            For Each dr As Object In DtImportedExcel.Rows
                Dim keystr() As String
                keystr = dr.ToString().Split("|")
                If (dr("Error") = "1" AndAlso dr("ClientId") = "1") Then
                    'If you get to this point in the code, you have passed data validation
                    RowCount = 0
                    TIN = StringUtil.GetLeft(dr("TIN"), 11)
                    Dim rv = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rv
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)


                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        Dim newDescription = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = newDescription

                    End With


                    SSN = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                    SSN = SSN.Trim()

                    Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    args(1) = New SqlClient.SqlParameter("@Number", SSN)

                    Dim ds = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)
                    Dim dt = ds.Tables(0)
                    If dt.Rows.Count > 0 Then
                        dr("Error") = dt.Rows(0)(0)
                        rv.Id = dt.Rows(0)(0)
                        rv.BusinessEntityId = dt.Rows(0)(1)
                        rv.Update()
                    Else
                        rv.Update()
                    End If
                    RowCount = RowCount + 1

                End If
            Next

            _Context.SaveChanges()



            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim message As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Recipient Records", MyMsg.FlagType.vbExclamation, MyMsg.DefaultButton.vbOk, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If err.Count > 0 Then
            updateErrorAndWarningList = err
            Return updateErrorAndWarningList
        End If

        Return Nothing

    End Function
    ''' <summary>
    ''' Returns an empty string without touching any data; the saving is done by Modify, Update and
    ''' UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return String.Empty
    End Function


    ''' <summary>
    ''' Sets each row's Error to the recipient id found for its key, trying the key with full-length
    ''' values first and the shortened key second. A row with no match in either lookup keeps its
    ''' earlier Error value.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim TIN As String
            Dim SSN As String
            Dim FirstName As String
            Dim MiddleName As String
            Dim LastName As String
            Dim Suffix As String

            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1

                TIN = DtImportedExcel(x)("TIN").ToString()
                FirstName = DtImportedExcel(x)("FIRSTNAME").ToString()
                LastName = DtImportedExcel(x)("LASTNAME").ToString()
                Suffix = DtImportedExcel(x)("NAME2").ToString()

                ' The first lookup uses full-length values, the same key shape
                ' DeleteExcelErrorData uses.
                SSN = TIN + " " + FirstName + " " + LastName + " " + Suffix
                SSN = SSN.Trim()
                Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                args(1) = New SqlClient.SqlParameter("@Number", SSN)

                Dim ds = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)
                Dim dt = ds.Tables(0)
                ' Recipients saved by Modify carry the TIN cut to 11 and the names cut to 41.
                If dt.Rows.Count = 0 Then
                    Dim args2 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    args2(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    args2(1) = New SqlClient.SqlParameter("@Number", (StringUtil.GetLeft(TIN, 11) + " " + StringUtil.GetLeft(FirstName, 41) + " " + StringUtil.GetLeft(LastName, 41) + " " + StringUtil.GetLeft(Suffix, 41)).Trim())
                    dt = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args2).Tables(0)
                End If
                If dt.Rows.Count > 0 Then
                    ' The id replaces "1" or "2", so after this method every matched row holds a
                    ' numeric recipient id in Error.
                    DtImportedExcel(x)("Error") = dt.Rows(0)(0)
                End If
            Next

        Catch ex As Exception
            ' A failure shows a message box, and rows after it keep their earlier Error value.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Saves one 1099-G form per row through SaveForm1099G, linked by the recipient id PrepareData
    ''' left in Error. Each Error must be numeric by now; otherwise the Integer conversion throws,
    ''' the message box shows, and the remaining rows are not saved.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each rowArray As Object In DtImportedExcel.Rows
                Dim rowArrayStr() As String
                Dim RecipientId As Integer = Trim(rowArray("Error").ToString())
                ' Orders ClientId strings by length first so they sort as numbers. Example: with
                ' "9" and "10" present, "10" is longer and comes first, giving a new ClientId of
                ' 11; a plain text sort would pick "9".
                Dim latestClientId = (From form In _Context.IrsFormData1099G
                                      Where form.RecipientId = RecipientId
                                      Order By form.ClientId.Length Descending, form.ClientId Descending
                                      Take 1
                                      Select form.ClientId).FirstOrDefault()
                ' A recipient without forms starts at 1; latestClientId is a string, so both
                ' branches store the number as text.
                If String.IsNullOrWhiteSpace(latestClientId) Then
                    latestClientId = 1
                Else
                    latestClientId = Integer.Parse(latestClientId) + 1
                End If


                rowArrayStr = rowArray.ToString().Split("|")

                ' Indexes 0 to 24 are filled; the last two slots stay Nothing.
                Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(26) {}

                args(0) = New SqlClient.SqlParameter("@IsEFIle", "False")
                args(1) = New SqlClient.SqlParameter("@RecipientId", Trim(rowArray("Error").ToString()))
                ' Each cell is cut by GetLeft before binding: amounts to 14 characters, the box 3
                ' year to 4, state codes to 2, state id numbers to 39, the account number to 20.
                args(2) = New SqlClient.SqlParameter("@AmtUnemployment", StringUtil.GetLeft(rowArray("BOX1"), 14))
                args(3) = New SqlClient.SqlParameter("@AmtStateRefunds", StringUtil.GetLeft(rowArray("BOX2"), 14))
                args(4) = New SqlClient.SqlParameter("@Box2TaxYear", StringUtil.GetLeft(rowArray("BOX3"), 4))
                args(5) = New SqlClient.SqlParameter("@AmtFederalTax", StringUtil.GetLeft(rowArray("BOX4"), 14))
                args(6) = New SqlClient.SqlParameter("@AmtRTAA", StringUtil.GetLeft(rowArray("BOX5"), 14))
                args(7) = New SqlClient.SqlParameter("@AmtGrants", StringUtil.GetLeft(rowArray("BOX6"), 14))
                args(8) = New SqlClient.SqlParameter("@AmtAgriculture", StringUtil.GetLeft(rowArray("BOX7"), 14))
                ' BOX8 holds the BooleanCheck result from ValidateExcelData; an empty value is
                ' sent as "False", anything else upper-cased and cut to 5 characters.
                args(9) = New SqlClient.SqlParameter("@IsTradeIncome", StringUtil.GetLeft(If(UCase(rowArray("BOX8").ToString()) = "", "False", UCase(rowArray("BOX8").ToString())), 5))

                args(10) = New SqlClient.SqlParameter("@AmtMarketGain", StringUtil.GetLeft(rowArray("BOX9"), 14))
                args(11) = New SqlClient.SqlParameter("@State1", StringUtil.GetLeft(rowArray("BOX10A_1"), 2))
                args(12) = New SqlClient.SqlParameter("@State2", StringUtil.GetLeft(rowArray("BOX10A_2"), 2))
                args(13) = New SqlClient.SqlParameter("@StateIDNo1", StringUtil.GetLeft(rowArray("BOX10B_1"), 39))
                args(14) = New SqlClient.SqlParameter("@StateIDNo2", StringUtil.GetLeft(rowArray("BOX10B_2"), 39))

                args(15) = New SqlClient.SqlParameter("@StateTaxWithheld1", StringUtil.GetLeft(rowArray("BOX11_1"), 14))
                args(16) = New SqlClient.SqlParameter("@StateTaxWithheld2", StringUtil.GetLeft(rowArray("BOX11_2"), 14))

                ' The tax year comes from the software setting, not from the row's TaxYear column.
                args(17) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                args(18) = New SqlClient.SqlParameter("@IsFinished", "True")
                ' ClientId is the next number for this recipient computed above.
                args(19) = New SqlClient.SqlParameter("@ClientId", latestClientId)
                args(20) = New SqlClient.SqlParameter("@IsVoid", "False")
                args(21) = New SqlClient.SqlParameter("@IsPrinted", "False")
                args(22) = New SqlClient.SqlParameter("@IsCorrected", "False")
                args(23) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(rowArray("ACCOUNT_NO"), 20))

                args(24) = New SqlClient.SqlParameter("@IsEdit", "False")

                Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099G", args)
            Next


        Catch ex As Exception
            Dim message As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Tax Data", MyMsg.FlagType.vbExclamation, MyMsg.DefaultButton.vbOk, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Numeric text is read as an OLE Automation date serial, the day count Excel stores. For
    ''' example, "2" gives 1900-01-01, and Fix drops a time fraction ("43101.5"). Other text is
    ''' reformatted when DateTime.TryParse accepts it and is otherwise returned as given.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If (Not String.IsNullOrEmpty(dtStr)) Then
            If (IsNumeric(dtStr)) Then
                ' Integer format "d" writes plain digits, so "12.9" becomes "12"; FromOADate gets
                ' that string converted back to Double, and the returned DateTime is converted to
                ' String implicitly.
                Dim test2 As String = Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d")
                Return DateTime.FromOADate(test2)

            Else
                Dim dt As DateTime
                If (DateTime.TryParse(dtStr, dt)) Then
                    Return dt.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Copies one row into a RecipientVM and an IrsForm1099GVM and returns what
    ''' _1099GValidator.ValidImport gives, the dictionary ValidateExcelData splits by key. It also
    ''' looks the recipient up to set ExsitingCount, the number of 1099-G rows returned for that
    ''' recipient, or 0 when no recipient is found.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow, RowinExcelCount As Integer) As Dictionary(Of String, String)

        Dim modRecipVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        Dim SSN As String = String.Empty
        Dim err As New Dictionary(Of String, String)

        With modRecipVm
            .TaxId = drImportedExcel("TIN").ToString()
            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
            .PersonNameLast = drImportedExcel("LASTNAME").ToString()
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
            ' A new AddressInfo is set before the address fields are filled.
            .EntityAddress = New AddressInfo()
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
            .EntityAddress.City = drImportedExcel("CITY").ToString()
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
            .EntityName2 = drImportedExcel("NAME2").ToString()
            .Phone.Number = drImportedExcel("PHONE").ToString()
            ' UCase makes the US test case-insensitive; COUNTRYCODE was already normalized earlier
            ' in ValidateExcelData.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
                .EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
            Else
                .EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
                .EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()

            End If

        End With



        ' Same key as the duplicate count in ValidateExcelData: full TIN, names cut to 41,
        ' trimmed.
        SSN = drImportedExcel("TIN").ToString() + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41) + " " + StringUtil.GetLeft(drImportedExcel("NAME2").ToString(), 41)
        SSN = SSN.Trim()


        Dim args As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
        args(0) = New SqlClient.SqlParameter("@FilerId", modRecipVm.ParentFilerVm.Id)
        args(1) = New SqlClient.SqlParameter("@Number", SSN)

        Dim ds = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)

        Dim iExsitingCount As Integer
        iExsitingCount = ds.Tables(0).Rows.Count
        Dim ExistingRecipientId As String = String.Empty
        ' A recipient found by key: ExsitingCount becomes the number of 1099-G rows
        ' GetFormTypeByRecipient returns for the value in its id column.
        If iExsitingCount > 0 Then
            ExistingRecipientId = ds.Tables(0).Rows(0)("id").ToString()
            Dim args1 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
            args1(0) = New SqlClient.SqlParameter("@RecipientId", ExistingRecipientId)
            args1(1) = New SqlClient.SqlParameter("@FormType", "1099-G")
            Dim ds1 = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", args1)
            iExsitingCount = ds1.Tables(0).Rows.Count
        Else
            ' No key match: searches by encrypted TIN and names. When an entity is found,
            ' UpdateRecipient is called with this key during validation, and if it returns rows
            ' the form count is taken for that entity id; otherwise the count stays 0.
            Dim args2 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(5) {}
            args2(0) = New SqlClient.SqlParameter("@TaxId", LanraNix.Utilities.DataEncryption.Encrypt(drImportedExcel("TIN").ToString()))
            args2(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41))
            args2(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41))
            args2(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel("NAME2").ToString(), 41))
            args2(4) = New SqlClient.SqlParameter("@FilerId", modRecipVm.ParentFilerVm.Id)
            Dim RecipientExistEntity = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", args2)
            If RecipientExistEntity.Tables(0).Rows.Count > 0 Then

                Dim args3 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                args3(0) = New SqlClient.SqlParameter("@RecipientEntityId", RecipientExistEntity.Tables(0).Rows(0)(0))
                args3(1) = New SqlClient.SqlParameter("@FullName", SSN)
                Dim RecipientExist = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", args3)
                If RecipientExist.Tables(0).Rows.Count > 0 Then
                    Dim args4 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    args4(0) = New SqlClient.SqlParameter("@RecipientId", RecipientExistEntity.Tables(0).Rows(0)(0))
                    args4(1) = New SqlClient.SqlParameter("@FormType", "1099-G")
                    Dim ds1 = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", args4)
                    iExsitingCount = ds1.Tables(0).Rows.Count
                End If
            End If
        End If

        ' Boxes 1 to 7 and 9 are cut to the lengths UpdateTaxForm uses; the box 10 and 11 values
        ' go through ExcelUtil.GetAmount instead.
        Dim mf As New IrsForm1099GVM(modRecipVm)

        With mf
            'May not need some of these
            .AmtUnemployment = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 14)
            .AmtStateRefunds = StringUtil.GetLeft(drImportedExcel("BOX2"), 14)
            .Box2TaxYear = StringUtil.GetLeft(drImportedExcel("BOX3"), 4)
            .AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4").ToString(), 14)
            .AmtRTAA = StringUtil.GetLeft(drImportedExcel("BOX5").ToString(), 14)
            .AmtGrants = StringUtil.GetLeft(drImportedExcel("BOX6"), 14)
            .AmtAgriculture = StringUtil.GetLeft(drImportedExcel("BOX7").ToString(), 14)
            .AmtMarketGain = StringUtil.GetLeft(drImportedExcel("BOX9").ToString(), 14)

            .StateTaxWithheld1 = ExcelUtil.GetAmount(drImportedExcel("BOX11_1").ToString())
            .StateTaxWithheld2 = ExcelUtil.GetAmount(drImportedExcel("BOX11_2").ToString())
            .StateIDNo1 = ExcelUtil.GetAmount(drImportedExcel("BOX10B_1").ToString())
            .StateIDNo2 = ExcelUtil.GetAmount(drImportedExcel("BOX10B_2").ToString())
            .State1 = ExcelUtil.GetAmount(drImportedExcel("BOX10A_1").ToString())
            .State2 = ExcelUtil.GetAmount(drImportedExcel("BOX10A_2").ToString())
            ' Together these give the validator the database count and the in-file duplicate count
            ' for the row.
            .ExsitingCount = iExsitingCount
            .RowinExcelCount = RowinExcelCount
        End With

        Dim vd As New _1099GValidator()
        Return vd.ValidImport(mf)
    End Function
End Class
