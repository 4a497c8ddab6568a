' Imports a 1099-R Excel worksheet into the filer's records: the workbook is read into
' DtImportedExcel, each row is checked, rows with errors are stored for review, and the remaining
' rows become recipients and saved 1099-R forms. The Error column carries the state from step to
' step. It first holds validation messages (or "Blank"), then the markers "1" for a new recipient
' and "2" for an existing one, and finally a recipient id that UpdateTaxForm parses as an integer.
' So each method expects that column in the form the previous step left it. The MdiHost view model
' must be set before validation, because every RecipientVM built here is given it.
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports System.Data.SqlClient

''' <summary>
''' Excel import for one worksheet type, with the worksheet name, the instruction-row count and the
''' cell range set in the constructor. The shared tables DtImportedExcel and DtError come from the
''' base class and are reused across calls, so each step clears or checks them before adding data.
''' </summary>
Public Class ExcelImport1099RVM
    Inherits _BaseExcelImport

    ' Form-Specific VM object instance variables
    Private _VM As FilerVm
    ''' <summary>
    ''' Passed into every RecipientVM built by ValidateFields, Modify and Update, so it must be
    ''' assigned through SetVmMdiHost before those run.
    ''' </summary>
    Private _CurrMdiHostVM As MdiHostVM
    Private _CurrRecipientVM As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(value As FilerVm)
            _VM = value
        End Set
    End Property
    ''' <summary>
    ''' Takes an Object but casts it with DirectCast, so anything other than an MdiHostVM throws
    ''' InvalidCastException at assignment time.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(value As Object)
            _CurrMdiHostVM = DirectCast(value, MdiHostVM)
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(value As RecipientVM)
            _CurrRecipientVM = value
        End Set
    End Property

    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Counts the worksheet rows taken up by the template's header and instructions; GetExcelData
    ''' and RemoveImportInstructionRows both do arithmetic on it.
    ''' </summary>
    Protected Property CountOfInstructionRows() As Object
    Protected Property FirstRow() As String
    ''' <summary>
    ''' Top-left cell of the range that the OleDb query reads; EndCell is added only once the
    ''' requested record count is known.
    ''' </summary>
    Protected Property StartCell() As String
    Protected Property EndCell() As String

    Public Shared Property message() As String

    ''' <summary>
    ''' The base constructor receives the filer first, because CurrFilerVm, DBConnString and the
    ''' shared tables used below are supplied by the base class.
    ''' </summary>
    Public Sub New(CurrentFilerVM As FilerVm)
        MyBase.New(CurrentFilerVM)
        ' Also used as the sheet name in the OleDb query and written into each row's FileType
        ' column, so it must match the workbook's tab name exactly.
        NameOfExcelWorksheet = "1099R"
        ' With HDR=YES the first of these nine rows becomes the column names, which leaves eight
        ' instruction rows inside the filled table.
        CountOfInstructionRows = 9
        FirstRow = "A1:AN1"
        StartCell = "A1"
    End Sub

    Public Function GetCountry(CountryCode As String) As String
        Try
            ' FirstOrDefault gives Nothing when no country row has this code, and calling ToString
            ' on Nothing throws, so an unknown code ends in the Catch below.
            Dim CurrentCountryCode As String = (From form In _Context.lkupCountries.Where(Function(form) form.Code = CountryCode)
                                                Select form.Name).FirstOrDefault.ToString
            ' A code that has a matching row comes back unchanged, so the net effect is a check:
            ' known codes pass through, and unknown codes become an empty string.
            Return CountryCode

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Override method to set up things before the data import process begins,
    ''' typically used to populate search lists of things in the database that need
    ''' to be preserved.  This functionality is not yet implemented.
    ''' </summary>
    Protected Overrides Sub SetSettings()
        ' Do Nothing
    End Sub

    ''' <summary>
    ''' Reads the data from the worksheet of the current Excel file that is open for importing.
    ''' </summary>
    ''' <remarks>
    ''' Does not check for table/schema validity, does reasonable checks for default values in 
    ''' other columns.  
    ''' </remarks>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef ExcelDataTable As DataTable) As String
        Try
            ' The workbook is copied to a fixed name under the application's Temp folder, and both
            ' the OpenXml check and the OleDb read then work on that copy.
            Dim TempFolder As String = "Temp"
            Dim DirPath As String = My.Application.Info.DirectoryPath & "\" & TempFolder & "\"
            FileCopy(excelFileLocation, DirPath & "excel.xlsx")
            DirPath = DirPath & "excel.xlsx"
            Dim xDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Dim strtitle As String
            Try
                ' Opened read-only only to read the package's Title property; any failure to open
                ' it as a spreadsheet package is reported as a wrong file.
                xDoc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(DirPath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            ' The template is recognised by its document Title. A missing Title, or one without
            ' the expected year text, sends the user back to the template.
            strtitle = xDoc.PackageProperties.Title
            If strtitle Is Nothing Then
                ' The package is closed on both branches before OleDb opens the same copy.
                xDoc.Close()
                Return "Please get the template and try again."
            Else
                xDoc.Close()
                If strtitle.ToString.Contains("2017") Then

                    EndCell = "AU"
                    ' The last row is the request count plus the instruction rows. For example, 50
                    ' records gives "AU59", so A1:AU59 covers the header row, the 8 instruction
                    ' rows and 50 data rows.
                    EndCell = EndCell & CStr(CountOfRecordsRequested + CountOfInstructionRows)

                    ' HDR=YES makes the first row of the range supply the DataTable column names,
                    ' which is what lets later code address cells by names such as "rfin" or
                    ' "f2b1_bit".
                    Dim oleDbConn As OleDbConnection = New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", DirPath))


                    ' Checked after EndCell is built, so a zero count still returns before any
                    ' query runs.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    ' With the defaults this yields SELECT * FROM [1099R$A1:AU59]; the trailing $
                    ' addresses the sheet by name.
                    Dim strSQL As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim oleda As OleDbDataAdapter = New OleDbDataAdapter(strSQL, oleDbConn)
                        ' Cleared first because the table is shared and would otherwise keep rows
                        ' from an earlier import.
                        DtImportedExcel.Clear()
                        ' Fill opens the still-closed connection itself and closes it afterwards;
                        ' a missing sheet or a bad range lands in the Catch as a wrong-template
                        ' message.
                        oleda.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " & NameOfExcelWorksheet & " template."
                    End Try


                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    Else
                        ' The instruction rows are dropped before the extra columns are added, so
                        ' the index-based removal works on the raw rows only.
                        RemoveImportInstructionRows()
                        CreateImportDataTableFields()
                        CreateImportDataErrors()
                        ExcelDataTable = DeleteExtraNum(DtImportedExcel)
                    End If
                    ' The temporary copy is deleted only on this successful path.
                    Kill(DirPath)
                Else
                    Return "Please get the template and try again."
                End If
            End If
        Catch ex As OleDbException

            ' This one OleDb error code is reported as the workbook still being open; any other
            ' OleDb error returns its own message. Exceptions of other types are not caught here
            ' and reach the caller.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
            End If
        End Try
        ' An empty string means success, and every failure path returns a user-facing message
        ' instead.
        Return String.Empty
    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String
        ' Needs at least as many rows as the instruction count; otherwise nothing is removed and
        ' an error string is returned.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        ' Removes indexes 7 down to 0 when the count is 9. Going from high to low keeps the lower
        ' indexes valid while rows are being removed.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' All ten columns are added together, so checking "Error" alone tells whether the table
        ' already has them, and a repeated call adds nothing.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only non-string column, and ValidateExcelData later fills it with the
            ' filer's integer Id.
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' Builds the error table's schema once, with exactly the columns that GetImportErrorData
        ' copies from each failing row.
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rfin", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LastName", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "CompanyName", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "raddress1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "raddress2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rcity", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rstate", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rzip", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes every 1099-R form stored for the current filer; any exception is passed on to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            ' The stored procedure receives the form table name and the current filer's Id, and
            ' deletes that filer's rows of this form type.
            Dim spParams(2) As SqlParameter
            spParams(0) = New SqlParameter("@FormTable", "IrsFormData1099R")
            spParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", spParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Works through each row in place. It normalises the country and flag columns, gathers the
    ''' validator's messages into Error, removes rows with no name data, and stamps fixed values on
    ''' the rest. It returns Nothing on success, or the exception message after showing it.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef ExcelDataTable As DataTable) As String


        ' Declared outside the Try so the Catch knows which row was being processed when the
        ' exception was thrown.
        Dim j As Integer = 0
        Try
            Dim i As Integer = DtImportedExcel.Rows.Count - 1
            Dim Fields As Dictionary(Of String, String)
            Dim strCellValue As String


            For j = 0 To i
                ' The shared builder is reset for each row, so one row's messages never carry over
                ' to the next; each row's text starts with the "Error |" prefix.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' A blank country defaults to "US", which later makes ValidateFields, Modify and
                ' Update take the state and ZIP columns instead of province and postal code.
                If DtImportedExcel.Rows(j)("CountryCode").ToString() = String.Empty Then
                    DtImportedExcel.Rows(j)("CountryCode") = "US"
                Else
                    ' An unknown code becomes an empty string here, so such a row is later handled
                    ' as non-US.
                    DtImportedExcel.Rows(j)("CountryCode") = GetCountry(DtImportedExcel.Rows(j)("CountryCode").ToString())

                End If

                ' The flags are uppercased and normalised before ValidateFields runs, because
                ' ValidateFields passes f7b_bit through CBool, which throws on text it cannot read
                ' as a Boolean.
                strCellValue = DtImportedExcel.Rows(j)("f2b1_bit").ToString().ToUpper()
                DtImportedExcel.Rows(j)("f2b1_bit") = ExcelUtil.BooleanCheck(strCellValue)

                strCellValue = DtImportedExcel.Rows(j)("f2b2_bit").ToString().ToUpper()
                DtImportedExcel.Rows(j)("f2b2_bit") = ExcelUtil.BooleanCheck(strCellValue)

                strCellValue = DtImportedExcel.Rows(j)("f7b_bit").ToString().ToUpper()
                DtImportedExcel.Rows(j)("f7b_bit") = ExcelUtil.BooleanCheck(strCellValue)

                ' The validator builds its view models from the values normalised just above.
                Fields = ValidateFields(DtImportedExcel.Rows(j))


                For Each field In Fields
                    ' Each key carries comma-separated column names after its first "|". A message
                    ' is added once for every listed column that exists in the table. For example,
                    ' key "x|rfin,rname1" with message "Bad" gives "Error |Bad|Bad|".
                    Dim strColumnNames = field.Key.Split("|")(1).Split(",")

                    For Each strColumnName In strColumnNames
                        If DtImportedExcel.Columns.Contains(strColumnName) Then
                            StrValidationResult = field.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' Assigned again on every match, so the row ends up with the text
                            ' built up so far, including all earlier messages.
                            DtImportedExcel.Rows(j)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' Only rows that have no first, last or company name and no validation message are
                ' marked "Blank". Placeholder names are filled in, and these rows are removed just
                ' after the loop.
                If DtImportedExcel.Rows(j)("rname1").ToString() = String.Empty AndAlso DtImportedExcel.Rows(j)("LastName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(j)("CompanyName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(j)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(j)("Error") = "Blank"
                    DtImportedExcel.Rows(j)("rfin") = "Blank"
                    DtImportedExcel.Rows(j)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(j)("CompanyName") = "Name_Missing"
                End If
            Next

            Threading.Thread.Sleep(100)
            'Deleting Blank Data
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Iterates from the end so that RemoveAt does not shift rows that have not been
                ' checked yet.
                If DtImportedExcel.Rows(i)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next


            'Modifying fields
            For j = 0 To DtImportedExcel.Rows.Count - 1
                ' Fixed status values for every surviving row, including rows that carry
                ' validation errors. FilerId ties each row to the current filer, and FileType is
                ' the worksheet name.
                DtImportedExcel.Rows(j)("IsVoid") = "False"
                DtImportedExcel.Rows(j)("IsCorrected") = "False"
                DtImportedExcel.Rows(j)("TaxYear") = "2017"
                DtImportedExcel.Rows(j)("IsPrinted") = "False"
                DtImportedExcel.Rows(j)("ClientId") = "1"
                DtImportedExcel.Rows(j)("IsEfile") = "False"
                DtImportedExcel.Rows(j)("IsFinished") = "True"
                DtImportedExcel.Rows(j)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(j)("FileType") = NameOfExcelWorksheet
            Next

            ' Sets only the DefaultView's order. The Rows collection keeps its original order,
            ' which is the order every later loop over Rows uses.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            Dim message = ex.Message()
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Excel Data Validation", MyMsg.FlagType.vbOKOnly Or MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For row As Integer = j To DtImportedExcel.Rows.Count - 1
                ' Only rows with no message yet are marked, so rows already flagged keep their own
                ' validator text.
                If DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return message
        End Try


        ' Returns Nothing, not an empty string, when every row was processed without an exception.
        Return Nothing
    End Function
    ''' <summary>
    ''' Populates the ImportErrorText table with user-consumable error messages from the Excel worksheet
    ''' </summary>
    ''' <remarks>
    ''' There is a one-to-one relationship between an ImportData row and the ImportError rows for the 
    ''' same record number in the Excel worksheet.  An ImportError table may have multiple rows with 
    ''' the same RecordNumber in the Excel worksheet, since there may be many error messages for a single 
    ''' record. 
    ''' </remarks>
    Public Overrides Function GetImportErrorData(ByRef ExcelErrorTable As DataTable) As String
        ' Rebuilds DtError from scratch each time and gives it back through ExcelErrorTable, so
        ' repeated calls never duplicate error rows.
        Try
            DtError.Clear()
            Dim drError As DataRow = DtError.NewRow
            Dim message As String
            ' A row qualifies only if its Error text starts with "Error". Empty values are skipped
            ' by the length check, and rows still holding "Blank" would not match.
            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
                message = String.Empty
                message = DtImportedExcel.Rows(j)("Error").ToString()

                If message.Length > 0 Then

                    ' Substring(0, 5) needs at least five characters. That holds for the
                    ' validation text, but not for the "1" and "2" markers set by
                    ' DeleteExcelErrorData, so this must run before that step.
                    If message.Substring(0, 5) = "Error" Then
                        drError = DtError.NewRow
                        drError("FilerId") = DtImportedExcel.Rows(j)("FilerId")
                        drError("rfin") = DtImportedExcel.Rows(j)("rfin").ToString()
                        drError("rname1") = DtImportedExcel.Rows(j)("rname1").ToString()
                        drError("LastName") = DtImportedExcel.Rows(j)("LastName").ToString()
                        drError("CompanyName") = DtImportedExcel.Rows(j)("CompanyName").ToString()
                        drError("raddress1") = DtImportedExcel.Rows(j)("raddress1").ToString()
                        drError("raddress2") = DtImportedExcel.Rows(j)("raddress2").ToString()
                        drError("rcity") = DtImportedExcel.Rows(j)("rcity").ToString()
                        drError("rstate") = DtImportedExcel.Rows(j)("rstate").ToString()
                        drError("rzip") = DtImportedExcel.Rows(j)("rzip").ToString()
                        drError("FileType") = DtImportedExcel.Rows(j)("FileType").ToString()
                        drError("Error") = DtImportedExcel.Rows(j)("Error").ToString()
                        DtError.Rows.Add(drError)
                    End If
                End If
            Next
            ' Any exception is shown in a message box and the method still returns an empty
            ' string, so the caller cannot tell from the result that something failed.
            ExcelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim message = ex.Message()
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Excel Data Error", MyMsg.FlagType.vbOKOnly Or MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes every row with error text, leaving only valid rows. It marks those "1", then changes
    ''' the mark to "2" for rows whose recipient key already exists for this filer.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef ExcelDataTable As DataTable) As String
        ' Runs in reverse so that removals do not skip the row that moves into a freed index.
        For j As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(j)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(j)
            End If
        Next

        ' Overwrites the now-empty Error cells with "1", the marker that Modify and Update look
        ' for.
        For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(j)("Error") = "1"
        Next
        Dim RecipientNo, FirstName, MiddleName, LastName, CompanyName, FullName As String
        RecipientNo = String.Empty
        FirstName = String.Empty
        MiddleName = String.Empty
        LastName = String.Empty
        FullName = String.Empty
        Try


            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
                RecipientNo = DtImportedExcel.Rows(j)("rfin").ToString()
                FirstName = DtImportedExcel.Rows(j)("rname1").ToString()
                LastName = DtImportedExcel.Rows(j)("LastName").ToString()
                CompanyName = DtImportedExcel.Rows(j)("CompanyName").ToString()
                ' The lookup key is tax id, first name, last name and company joined by single
                ' spaces and trimmed. For example "X1", "F", "L" and "" give "X1 F L".
                FullName = RecipientNo & " " & FirstName & " " & LastName & " " & CompanyName
                FullName = FullName.Trim()

                Dim ChkRecipent(2) As SqlParameter
                ChkRecipent(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                ChkRecipent(1) = New SqlParameter("@Number", FullName)

                ' The stored procedure is called once per row; any returned row means a recipient
                ' with this key already exists for the filer.
                Dim ChkresultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", ChkRecipent)

                ' Rows marked "2" no longer equal "1", so Modify and Update skip them.
                If ChkresultDs.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(j)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Saves the import error records.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef ExcelDataTable As DataTable) As String


        ' Runs before the Try, so a failure while clearing this filer's earlier error records
        ' reaches the caller instead of the message box below.
        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)
        _Context.SaveChanges()

        Try
            Dim rowcnt = DtError.Rows.Count - 1
            Dim objEntity As ErrorExcel
            Dim intRecordCount = 0


            ' Reads DtError from last to first, so RecordCountPerFiler numbers the rows in
            ' reverse. With three error rows, the last row gets 1 and the first gets 3.
            For j As Integer = rowcnt To 0 Step -1
                intRecordCount = intRecordCount + 1
                objEntity = New ErrorExcel
                objEntity.FilerId = CurrFilerVm.Id.ToString()
                objEntity.RecordCountPerFiler = intRecordCount
                objEntity.TaxId = DtError.Rows(j)("rfin").ToString()
                objEntity.FirstName = DtError.Rows(j)("rname1").ToString()
                objEntity.LastName = DtError.Rows(j)("LastName").ToString()
                objEntity.CompanyName = DtError.Rows(j)("CompanyName").ToString()
                objEntity.Address1 = DtError.Rows(j)("raddress1").ToString()
                objEntity.Address2 = DtError.Rows(j)("raddress2").ToString()
                objEntity.City = DtError.Rows(j)("rcity").ToString()
                objEntity.State = DtError.Rows(j)("rstate").ToString()
                objEntity.Zip = DtError.Rows(j)("rzip").ToString()
                objEntity.FileType = DtError.Rows(j)("FileType").ToString()


                objEntity.ValidationError = DtError.Rows(j)("Error").ToString()

                _Context.ErrorExcels.Add(objEntity)
                ' Saves after each added entity, so the rows added before a failure stay saved.
                If _Context.ChangeTracker.HasChanges() Then _Context.SaveChanges()

            Next
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' For each row marked "1", builds a RecipientVM from the row and works out its recipient Id by
    ''' two lookups. Where a lookup finds one, the Id goes into the row's Error column for
    ''' UpdateTaxForm. Returns Nothing on success, or a one-entry dictionary holding the exception
    ''' message.
    ''' </summary>
    Public Overrides Function Modify(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim _dctFin As New Dictionary(Of String, String)
        Dim _dctColNameErrors As New Dictionary(Of String, String)
        Try
            Dim fin As String = String.Empty
            Dim _newFullName As String = String.Empty
            Dim _newRecipientVM As RecipientVM
            For Each currRow In DtImportedExcel.Rows

                ' Both columns are compared as strings, and ClientId was stamped "1" on every row
                ' during validation. In effect this selects the rows left unmarked by
                ' DeleteExcelErrorData.
                If currRow("Error") = "1" AndAlso currRow("ClientId") = "1" Then

                    ' The tax id is cut to 11 characters for the lookup key and the encrypted
                    ' search, while TaxId on the view model keeps up to 12.
                    fin = StringUtil.GetLeft(currRow("rfin"), 11)
                    _newRecipientVM = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
                    With _newRecipientVM
                        .EntityName2 = StringUtil.GetLeft(currRow("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(currRow("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(currRow("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(currRow("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(currRow("CountryCode"), 3)

                        ' The state/ZIP or province/postal-code choice depends on the country
                        ' being "us" in any letter case. This matches the "US" default set during
                        ' validation.
                        If StringUtil.GetLeft(currRow("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(currRow("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currRow("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(currRow("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currRow("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(currRow("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(currRow("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(currRow("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(currRow("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(currRow("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(currRow("Suffix"), 4)


                        ' The key uses the same order and single spaces as DeleteExcelErrorData,
                        ' but each part is cut by GetLeft, so long values can give a different key
                        ' than that earlier check.
                        _newFullName = fin & " " & StringUtil.GetLeft(currRow("rname1"), 41) & " " & StringUtil.GetLeft(currRow("LastName"), 41) & " " & StringUtil.GetLeft(currRow("CompanyName"), 41)
                        .Description = _newFullName
                    End With

                    _newFullName = fin & " " & StringUtil.GetLeft(currRow("rname1"), 41) & " " & StringUtil.GetLeft(currRow("LastName"), 41) & " " & StringUtil.GetLeft(currRow("CompanyName"), 41)

                    ' Trimmed before the lookup so that an empty trailing company name does not
                    ' leave a space on the key.
                    _newFullName = _newFullName.Trim()
                    Dim CreateRecipent(2) As SqlParameter
                    CreateRecipent(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    CreateRecipent(1) = New SqlParameter("@Number", _newFullName)

                    ' First lookup: column 0 of the result is the recipient Id, and column 1 is
                    ' its business entity Id.
                    Dim resultDt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", CreateRecipent).Tables(0)

                    ' An existing recipient is updated in place. Its Id is written into Error,
                    ' where UpdateTaxForm later reads it as RecipientId.
                    If resultDt.Rows.Count > 0 Then
                        currRow("Error") = resultDt.Rows(0).Item(0)
                        _newRecipientVM.Id = CType(resultDt.Rows(0).Item(0), Integer)
                        _newRecipientVM.BusinessEntityId = CType(resultDt.Rows(0).Item(1), Integer)
                        _newRecipientVM.Update()
                    Else
                        Dim spParams(5) As SqlParameter
                        ' Second lookup, by encrypted tax id plus names. It is reached only when
                        ' no recipient matched the full-name key.
                        spParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(fin))
                        spParams(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(currRow("rname1"), 41))
                        spParams(2) = New SqlParameter("@LastName", StringUtil.GetLeft(currRow("LastName"), 41))
                        spParams(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(currRow("CompanyName"), 41))
                        spParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim resultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spParams)

                        ' When the entity is found, UpdateRecipient stores the new full name and
                        ' returns the recipient Id. That Id is written into Error, as in the first
                        ' branch.
                        If resultDs.Tables(0).Rows.Count > 0 Then
                            Dim RecipientParams(2) As SqlParameter
                            RecipientParams(0) = New SqlParameter("@RecipientEntityId", resultDs.Tables(0).Rows(0).Item(0))
                            RecipientParams(1) = New SqlParameter("@FullName", _newFullName)
                            Dim RecipentResultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", RecipientParams)
                            currRow("Error") = RecipentResultDs.Tables(0).Rows(0).Item(0)
                            _newRecipientVM.Id = CType(RecipentResultDs.Tables(0).Rows(0).Item(0), Integer)
                            _newRecipientVM.BusinessEntityId = CType(resultDs.Tables(0).Rows(0).Item(0), Integer)
                        End If
                        ' Runs whether or not the entity lookup matched. When neither lookup
                        ' matched, the view model keeps the Id of 0 it was built with.
                        _newRecipientVM.Update()
                    End If
                End If
            Next

            ' Saves any pending context changes once, after all rows are processed.
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim message = ex.Message()
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Recipient Records", MyMsg.FlagType.vbOKOnly Or MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            _dctColNameErrors("Save Recipient Records") = message
        End Try

        ' Returns Nothing on success. Callers read a non-null dictionary as a failure keyed by the
        ' step name.
        If _dctColNameErrors.Count > 0 Then
            Return _dctColNameErrors
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Does the same recipient matching as Modify, with one difference described at the lookup
    ''' below.
    ''' </summary>
    Public Overrides Function Update(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim _dctFin As New Dictionary(Of String, String)
        Dim _dctColNameErrors As New Dictionary(Of String, String)
        Try
            Dim fin As String = String.Empty
            Dim _newFullName As String = String.Empty
            Dim _newRecipientVM As RecipientVM

            For Each currRow In DtImportedExcel.Rows

                ' Only rows still marked "1" are handled; rows flagged "2" as existing recipients
                ' are left alone.
                If currRow("Error") = "1" AndAlso currRow("ClientId") = "1" Then


                    fin = StringUtil.GetLeft(currRow("rfin"), 11)
                    _newRecipientVM = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
                    With _newRecipientVM
                        .EntityName2 = StringUtil.GetLeft(currRow("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(currRow("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(currRow("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(currRow("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(currRow("CountryCode"), 3)


                        If StringUtil.GetLeft(currRow("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(currRow("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currRow("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(currRow("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currRow("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(currRow("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(currRow("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(currRow("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(currRow("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(currRow("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(currRow("Suffix"), 4)

                        _newFullName = fin & " " & StringUtil.GetLeft(currRow("rname1"), 41) & " " & StringUtil.GetLeft(currRow("LastName"), 41) & " " & StringUtil.GetLeft(currRow("CompanyName"), 41)
                        .Description = _newFullName
                    End With

                    ' Unlike Modify, the key here is not trimmed, so an empty company name leaves
                    ' a trailing space on the lookup value.
                    Dim CreateRecipent(2) As SqlParameter
                    CreateRecipent(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    CreateRecipent(1) = New SqlParameter("@Number", _newFullName)

                    ' Column 0 is the recipient Id and column 1 the business entity Id, as in
                    ' Modify.
                    Dim resultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", CreateRecipent)
                    Dim resultDt As DataTable = resultDs.Tables(0)

                    If resultDt.Rows.Count > 0 Then
                        currRow("Error") = resultDs.Tables(0).Rows(0).Item(0)
                        _newRecipientVM.Id = CType(resultDt.Rows(0).Item(0), Integer)
                        _newRecipientVM.BusinessEntityId = CType(resultDt.Rows(0).Item(1), Integer)
                        _newRecipientVM.Update()
                    Else
                        Dim spParams(5) As SqlParameter
                        spParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(fin))
                        spParams(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(currRow("rname1"), 41))
                        spParams(2) = New SqlParameter("@LastName", StringUtil.GetLeft(currRow("LastName"), 41))
                        spParams(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(currRow("CompanyName"), 41))
                        spParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim resultDs2 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spParams)


                        ' The encrypted-tax-id lookup runs only when the full-name key matched
                        ' nothing; a hit renames the recipient and takes the Id it returns.
                        If resultDs2.Tables(0).Rows.Count > 0 Then
                            Dim RecipientParams(2) As SqlParameter
                            RecipientParams(0) = New SqlParameter("@RecipientEntityId", resultDs2.Tables(0).Rows(0).Item(0))
                            RecipientParams(1) = New SqlParameter("@FullName", _newFullName)

                            Dim RecipentResultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", RecipientParams)
                            currRow("Error") = RecipentResultDs.Tables(0).Rows(0).Item(0)

                            _newRecipientVM.Id = CType(RecipentResultDs.Tables(0).Rows(0).Item(0), Integer)
                            _newRecipientVM.BusinessEntityId = CType(resultDs2.Tables(0).Rows(0).Item(0), Integer)
                        End If
                        ' Runs on both results of the entity lookup, with Id still 0 if nothing
                        ' matched.
                        _newRecipientVM.Update()
                    End If
                End If
            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim message = ex.Message()
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Recipient Records", MyMsg.FlagType.vbOKOnly Or MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            _dctColNameErrors("Save Recipient Records") = message
        End Try

        If _dctColNameErrors.Count > 0 Then
            Return _dctColNameErrors
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns an empty string without touching any table; recipients and forms are written by
    ''' Modify or Update and by UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef ExcelDataTable As DataTable) As String

        Return String.Empty

    End Function

    ''' <summary>
    ''' For each row whose recipient key already exists for the filer, puts that recipient's Id into
    ''' Error. It builds the same trimmed full-name key as DeleteExcelErrorData.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim rnum, FirstName, MiddleName, LastName, CompanyName, FullName As String
            rnum = String.Empty
            FirstName = String.Empty
            MiddleName = String.Empty
            LastName = String.Empty
            FullName = String.Empty
            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
                rnum = DtImportedExcel.Rows(j)("rfin").ToString()
                FirstName = DtImportedExcel.Rows(j)("rname1").ToString()
                LastName = DtImportedExcel.Rows(j)("LastName").ToString()
                CompanyName = DtImportedExcel.Rows(j)("CompanyName").ToString()
                FullName = rnum & " " & FirstName & " " & LastName & " " & CompanyName
                FullName = FullName.Trim()
                Dim ChkRecipent(2) As SqlParameter
                ChkRecipent(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                ChkRecipent(1) = New SqlParameter("@Number", FullName)

                ' Column 0 of the first result row is the recipient Id. Rows with no match keep
                ' their current Error value.
                Dim ChkresultDt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", ChkRecipent).Tables(0)

                If ChkresultDt.Rows.Count > 0 Then
                    DtImportedExcel.Rows(j)("Error") = ChkresultDt.Rows(0).Item(0)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Saves one form per row through a stored procedure. The recipient Id comes from the Error
    ''' column and the form's ClientId is the next number for that recipient. The first exception
    ''' shows a message and stops the remaining rows.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each xlRow In DtImportedExcel.Rows
                ' Relies on Error now holding a numeric recipient Id; text that cannot convert to
                ' Integer throws and ends the loop through the Catch.
                Dim RecipientId As Integer = Trim(xlRow("Error").ToString())
                ' Ordering by length first and then by value makes numeric strings sort
                ' numerically. With "9" and "10", "10" comes first, so the next ClientId becomes
                ' "11".
                Dim strClientId As String = (From form In _Context.IrsFormData1099R.Where(Function(form) form.RecipientId = RecipientId)
                                             Order By form.ClientId.Length Descending, form.ClientId Descending
                                             Take 1
                                             Select form.ClientId).FirstOrDefault

                ' A recipient with no forms yet starts at ClientId 1.
                If String.IsNullOrWhiteSpace(strClientId) Then
                    strClientId = 1
                Else

                    strClientId = (Integer.Parse(strClientId) + 1).ToString()
                End If
                ' Declared with upper bound 42, which gives 43 slots; indexes 1 through 42 are
                ' filled except 16.
                Dim spParams(42) As SqlParameter
                spParams(1) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(xlRow("raccountno"), 20))
                ' Each flag is sent as "False" when blank and uppercased otherwise, then cut to
                ' five characters so that "TRUE" and "FALSE" both fit.
                spParams(2) = New SqlParameter("@IsFATCA", StringUtil.GetLeft(If(UCase(xlRow("rfatca").ToString()) = "", "False", UCase(xlRow("rfatca").ToString())), 5))
                spParams(3) = New SqlParameter("@AmtGrossDistribution", StringUtil.GetLeft(xlRow("f1"), 16))
                spParams(4) = New SqlParameter("@AmtTaxable", StringUtil.GetLeft(xlRow("f2a"), 14))
                spParams(5) = New SqlParameter("@IsNotDetermined", StringUtil.GetLeft(If(UCase(xlRow("f2b1_bit").ToString()) = "", "False", UCase(xlRow("f2b1_bit").ToString())), 5))
                spParams(6) = New SqlParameter("@IsTotalDistribution", StringUtil.GetLeft(If(UCase(xlRow("f2b2_bit").ToString()) = "", "False", UCase(xlRow("f2b2_bit").ToString())), 5))
                spParams(7) = New SqlParameter("@AmtCapitalGain", StringUtil.GetLeft(xlRow("f3"), 14))
                spParams(8) = New SqlParameter("@AmtFederalTax", StringUtil.GetLeft(xlRow("f4"), 14))
                spParams(9) = New SqlParameter("@AmtInsurance", StringUtil.GetLeft(xlRow("f5"), 14))
                spParams(10) = New SqlParameter("@AmtSecurities", StringUtil.GetLeft(xlRow("f6"), 14))
                ' The distribution code is uppercased here, as it was when ValidateFields handed
                ' it to the validator.
                spParams(11) = New SqlParameter("@DistributionCode", UCase(StringUtil.GetLeft(xlRow("f7a"), 14)))
                spParams(12) = New SqlParameter("@IsIRASEPSIMPLE", StringUtil.GetLeft(If(UCase(xlRow("f7b_bit").ToString()) = "", "False", UCase(xlRow("f7b_bit").ToString())), 5))
                spParams(13) = New SqlParameter("@AmtOther", StringUtil.GetLeft(xlRow("f8a"), 16))
                spParams(14) = New SqlParameter("@PercentOther", StringUtil.GetLeft(xlRow("f8b"), 14))
                spParams(15) = New SqlParameter("@YourPercentage", StringUtil.GetLeft(xlRow("f9a"), 14))
                spParams(17) = New SqlParameter("@AmtTotalContribution", StringUtil.GetLeft(xlRow("f9b"), 16))
                spParams(18) = New SqlParameter("@AmtToIRR", StringUtil.GetLeft(xlRow("f10"), 16))
                spParams(19) = New SqlParameter("@FirstYearOfRoth", StringUtil.GetLeft(xlRow("f11"), 14))
                spParams(20) = New SqlParameter("@StateTaxWithheld1", StringUtil.GetLeft(xlRow("f12a"), 14))
                spParams(21) = New SqlParameter("@StateTaxWithheld2", StringUtil.GetLeft(xlRow("f12b"), 14))
                spParams(22) = New SqlParameter("@StateIdNo1", StringUtil.GetLeft(xlRow("f13aNum"), 15))
                spParams(23) = New SqlParameter("@StateIdNo2", StringUtil.GetLeft(xlRow("f13bNum"), 15))
                spParams(24) = New SqlParameter("@StateDistribution1", StringUtil.GetLeft(xlRow("f14a"), 16))
                spParams(25) = New SqlParameter("@StateDistribution2", StringUtil.GetLeft(xlRow("f14b"), 16))
                spParams(26) = New SqlParameter("@LocalTaxWithheld1", StringUtil.GetLeft(xlRow("f15a"), 16))
                spParams(27) = New SqlParameter("@LocalTaxWithheld2", StringUtil.GetLeft(xlRow("f15b"), 16))
                spParams(28) = New SqlParameter("@LocalDistribution1", StringUtil.GetLeft(xlRow("f17a"), 16))
                spParams(29) = New SqlParameter("@LocalDistribution2", StringUtil.GetLeft(xlRow("f17b"), 16))
                spParams(30) = New SqlParameter("@IsEFIle", False)
                spParams(31) = New SqlParameter("@IsCorrected", False)
                ' The tax year sent with the form comes from the base view model, not from the
                ' row's TaxYear column.
                spParams(32) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                spParams(33) = New SqlParameter("@IsFinished", True)
                spParams(34) = New SqlParameter("@ClientId", strClientId)
                ' Converts the same Error text a second time, so it always agrees with the
                ' RecipientId used for the ClientId query above.
                spParams(35) = New SqlParameter("@RecipientId", CType(Trim(xlRow("Error").ToString()), Integer))
                spParams(36) = New SqlParameter("@IsVoid", False)
                spParams(37) = New SqlParameter("@IsPrinted", False)
                spParams(38) = New SqlParameter("@Local1", StringUtil.GetLeft(xlRow("f16a"), 15))
                spParams(39) = New SqlParameter("@Local2", StringUtil.GetLeft(xlRow("f16b"), 15))
                spParams(40) = New SqlParameter("@State1", StringUtil.GetLeft(xlRow("f13a"), 14))
                spParams(41) = New SqlParameter("@State2", StringUtil.GetLeft(xlRow("f13b"), 14))
                spParams(42) = New SqlParameter("@IsEdit", "False")

                ' Forms are saved one row at a time, so forms saved before an exception remain
                ' saved.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099R", spParams)
            Next
        Catch ex As Exception
            ' The error is shown to the user, and the method still returns Nothing, the same value
            ' as on success.
            Dim message = ex.Message()
            StringUtil.RetVar = MyMsg.xMsgBox(message, "Save Tax Data", MyMsg.FlagType.vbOKOnly Or MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return Nothing

    End Function
    ' VALIDATION OF FIELDS
    ''' <summary>
    ''' This function is used to validate a single line in the Excel spreadsheet, i.e.., 
    ''' A single row in the DtImportedExcel datatable.  Performs simple validations and
    ''' may be used by derived classes to perform specific validations at the column level.
    ''' </summary>
    ''' <param name="drImportedExcel">A row in the DtImportedExcel datatable</param>
    ''' <returns>A string list with all the errors present in drImportedExcel.
    ''' The structure of the returned string is delimited by '|' characters.
    ''' "field name" is the column name of the field in the DtImportedExcel table.
    ''' "ExcelError" Error is the error message to consumed by the import process end user.
    ''' </returns>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' Builds throwaway recipient and form view models from the raw row values, only so that
        ' Form1099RValidator can check them. Nothing built here is saved.
        Dim _newRecipientVM As New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
        _newRecipientVM.TaxId = drImportedExcel("rfin").ToString()
        _newRecipientVM.PersonNameFirst = drImportedExcel("rname1").ToString()
        _newRecipientVM.PersonNameMiddle = drImportedExcel("MiddleName").ToString()
        _newRecipientVM.PersonNameLast = drImportedExcel("LastName").ToString()
        _newRecipientVM.PersonNameSuffix = drImportedExcel("Suffix").ToString()
        _newRecipientVM.EntityAddress = New AddressInfo
        _newRecipientVM.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString()
        _newRecipientVM.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString()
        _newRecipientVM.EntityAddress.City = drImportedExcel("rcity").ToString()
        _newRecipientVM.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString()
        _newRecipientVM.EntityName2 = drImportedExcel("CompanyName").ToString()
        _newRecipientVM.Phone.Number = drImportedExcel("rphone").ToString()
        ' Chooses state/ZIP for "US" in any case and province/postal code otherwise, the same way
        ' Modify and Update choose.
        If UCase(_newRecipientVM.EntityAddress.CountryCode) = "US" Then
            _newRecipientVM.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString()
            _newRecipientVM.EntityAddress.PostalCode = drImportedExcel("rzip").ToString()
        Else
            _newRecipientVM.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString()
            _newRecipientVM.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString()
        End If
        ' The form view model is built on the recipient, so the validator can check the recipient
        ' and form fields together.
        Dim _newIrsForm1099RVM = New IrsForm1099RVM(_newRecipientVM)

        _newIrsForm1099RVM.AmtTaxable = StringUtil.GetLeft(drImportedExcel("f2a").ToString(), 14)
        _newIrsForm1099RVM.AmtGrossDistribution = drImportedExcel("f1").ToString()
        _newIrsForm1099RVM.DistributionCode = UCase(drImportedExcel("f7a").ToString())
        _newIrsForm1099RVM.IsNotDetermined = drImportedExcel("f2b1_bit").ToString()
        _newIrsForm1099RVM.AmtCapitalGain = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 14)
        _newIrsForm1099RVM.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 14)
        _newIrsForm1099RVM.AmtInsurance = StringUtil.GetLeft(drImportedExcel("f5").ToString(), 14)
        _newIrsForm1099RVM.AmtSecurities = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 14)
        _newIrsForm1099RVM.State1 = drImportedExcel("f13a").ToString()
        _newIrsForm1099RVM.State2 = drImportedExcel("f13b").ToString()
        _newIrsForm1099RVM.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f12a").ToString(), 14)
        _newIrsForm1099RVM.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f12b").ToString(), 14)
        _newIrsForm1099RVM.StateIdNo1 = drImportedExcel("f13aNum").ToString()
        _newIrsForm1099RVM.StateIdNo2 = drImportedExcel("f13bNum").ToString()
        _newIrsForm1099RVM.IsNotDetermined = drImportedExcel("f2b1_bit").ToString()
        _newIrsForm1099RVM.IsTotalDistribution = drImportedExcel("f2b2_bit").ToString()
        ' CBool throws on text it cannot read as Boolean. That exception goes up to
        ' ValidateExcelData, which marks the remaining rows with its message.
        _newIrsForm1099RVM.IsIRASEPSIMPLE = CBool(drImportedExcel("f7b_bit").ToString())
        _newIrsForm1099RVM.AmtOther = drImportedExcel("f8a").ToString()
        _newIrsForm1099RVM.AmtTotalContribution = drImportedExcel("f9b").ToString()
        _newIrsForm1099RVM.AmtToIRR = drImportedExcel("f10").ToString()
        _newIrsForm1099RVM.StateDistribution1 = StringUtil.GetLeft(drImportedExcel("f14a").ToString(), 16)
        _newIrsForm1099RVM.StateDistribution2 = StringUtil.GetLeft(drImportedExcel("f14b").ToString(), 16)
        _newIrsForm1099RVM.LocalTaxWithheld1 = drImportedExcel("f15a").ToString()
        _newIrsForm1099RVM.LocalTaxWithheld2 = drImportedExcel("f15b").ToString()
        _newIrsForm1099RVM.LocalDistribution1 = StringUtil.GetLeft(drImportedExcel("f17a").ToString(), 16)
        _newIrsForm1099RVM.LocalDistribution2 = StringUtil.GetLeft(drImportedExcel("f17b").ToString(), 16)
        _newIrsForm1099RVM.Local1 = StringUtil.GetLeft(drImportedExcel("f16a").ToString(), 16)
        _newIrsForm1099RVM.Local2 = StringUtil.GetLeft(drImportedExcel("f16b").ToString(), 16)

        ' The validator returns a dictionary whose keys carry "|" followed by comma-separated
        ' column names. ValidateExcelData splits those keys to decide which messages to attach to
        ' the row.
        Dim _newValidator = New Form1099RValidator
        Return _newValidator.ValidImport(_newIrsForm1099RVM)
    End Function
End Class
