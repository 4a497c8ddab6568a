' Imports 1095-B rows for the current filer from a template workbook, validates them, saves
' recipients and creates one 1095-B form per row through stored procedures. GetExcelData reads the
' 1095B sheet through ACE OLE DB into DtImportedExcel, which every later step reads and rewrites
' in place. Its Error column changes meaning by stage: first validation messages, then "1" or "2"
' from DeleteExcelErrorData, then a recipient id from PrepareData that UpdateTaxForm parses. The
' vm field filled during validation is read again by UpdateTaxForm, so the steps must run in that
' order on one instance.
Imports System.Data.OleDb
Imports System.IO
Imports System.Net.Mail
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.SqlClient

''' <summary>
''' Most steps ignore their DataTable argument and work on the members inherited from
''' _BaseExcelImport: DtImportedExcel, DtError, StrErrorResult, CurrFilerVm and _Context. Only
''' GetExcelData and GetImportErrorData hand a table back through their ByRef argument.
''' </summary>
Public Class ExcelImport1095BVM
    Inherits _BaseExcelImport
    ''' <summary>
    ''' Host view model handed to every RecipientVM this class creates.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private vm As IrsForm1095BVM
#Region "region instruction number declaration "
    ''' <summary>
    ''' Used as the sheet name in the OLE DB range and in the wrong-template message. It is also the
    ''' FileType stamped on every row and copied to DtError.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet = "1095B"
    ''' <summary>
    ''' Count of rows above the data in the template, header included. It lengthens the read range
    ''' in GetExcelData and decides how many rows RemoveImportInstructionRows drops.
    ''' </summary>
    Protected Property CountOfInstructionRows = 9
    Protected Property StartCell As String = "A"
    ''' <summary>
    ''' GetExcelData overwrites EndCell with FH plus a row number before each query, so EL is never
    ''' the column actually read. StartCell carries no row number.
    ''' </summary>
    Protected Property EndCell As String = "EL"
#End Region

    Public Overloads Shared Property Message As String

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

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Protected Overrides Sub SetSettings()
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Only the filer goes to the base class. vm stays Nothing until ValidateFields runs, so
    ''' UpdateTaxForm depends on validation having happened on the same instance.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)

    End Sub

    ''' <summary>
    ''' Reads the requested number of data rows into DtImportedExcel and returns an empty string on
    ''' success or a message for the user. All reading is done on a copy under the application's
    ''' Temp folder. The Open XML SDK checks the package title first, then OLE DB reads the cells,
    ''' and finally the instruction rows are dropped and the working columns are added.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim strTempFolder As String = "Temp"
            ' The Temp folder must already exist beside the executable, because the copy does not
            ' create folders. The copy always gets the same name, excel.xlsx.
            Dim tempFolderName As String = My.Application.Info.DirectoryPath & "\" & strTempFolder & "\"
            FileCopy(excelFileLocation, tempFolderName & "excel.xlsx")
            tempFolderName = tempFolderName & "excel.xlsx"
            Dim packageTitle As String
            Dim MySpreadsheet As SpreadsheetDocument
            Try
                ' The package is opened read-only, only to read its Title. A file that is not an
                ' Open XML package fails here and gets the not-correct-file message.
                MySpreadsheet = SpreadsheetDocument.Open(tempFolderName, False)

            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            ' Title is a core package property. A workbook saved without one gives Nothing and is
            ' refused as a non-template.
            packageTitle = MySpreadsheet.PackageProperties.Title

            ' Both branches close the package before OLE DB opens the same copy, so the two
            ' readers never hold it at once.
            If packageTitle Is Nothing Then
                MySpreadsheet.Close()
                Return "Please get the template and try again."
            Else
                MySpreadsheet.Close()
                ' Only a title containing the software tax year is accepted. Any other template gets
                ' the same "get the template" message.
                If packageTitle.ToString().Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    EndCell = "FH"
                    ' The range ends at the requested record count plus the instruction rows. For
                    ' example, 50 records give FH59, and with StartCell A the query below reads
                    ' SELECT * FROM [1095B$A:FH59].
                    EndCell = EndCell & (CountOfRecordsRequested + CountOfInstructionRows)
                    Dim excelConnection As OleDbConnection
                    ' With HDR=YES the ACE provider takes the range's first row as column names,
                    ' which is where names such as SSN, FIRST NAME and PART4_23_JAN come from. The
                    ' connection is never opened explicitly; the adapter's Fill opens it and
                    ' closes it again.
                    excelConnection = New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", tempFolderName))
                    ' A count of zero would still build a range ending at row 9, holding nothing
                    ' but template rows. It is refused with a prompt before any query runs.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    Else
                        Dim sqlQuery As String = String.Format("SELECT * FROM [{0}${1}:{2}]", Me.NameOfExcelWorksheet, StartCell, EndCell)

                        Try
                            Dim adapter As OleDbDataAdapter = New OleDbDataAdapter(sqlQuery, excelConnection)
                            ' Clear removes rows but keeps columns, so the Error and status
                            ' columns from an earlier import on this instance stay in place.
                            ' CreateImportDataTableFields checks for them before adding.
                            Me.DtImportedExcel.Clear()
                            ' A missing 1095B sheet, or a range the provider cannot read, throws
                            ' here and is reported as a wrong template.
                            adapter.Fill(DtImportedExcel)
                        Catch ex As Exception
                            Return "Please choose a " + Me.NameOfExcelWorksheet + " template."
                        End Try
                        ' Zero rows means the range held nothing below its header row.
                        If Me.DtImportedExcel.Rows.Count = 0 Then
                            Return "This Excel file is not a corrrect file."
                        End If
                        ' Order matters here. The instruction rows go first so that only data rows
                        ' remain, and the working columns must exist before ValidateExcelData
                        ' writes Error and the status fields into them.
                        RemoveImportInstructionRows()
                        CreateImportDataTableFields()
                        CreateImportDataErrors()
                        excelDataTable = DeleteExtraNum(Me.DtImportedExcel)
                        Kill(tempFolderName)
                    End If
                Else
                    Return "Please get the template and try again."
                End If

            End If
        Catch ex As OleDbException
            ' Only this one ErrorCode is mapped to the close-the-file message; any other
            ' OleDbException returns its text prefixed with the method name. Exceptions of other
            ' types, such as from the file copy or Kill, are not caught here and reach the caller.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return (String.Format("Error in {0} : {1})", "GetExcelData", ex.Message))
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Deletes every 1095B form of the current filer through DeleteFormsByFiler. Exceptions are
    ''' passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParameters(2) As SqlParameter
            sqlParameters(0) = New SqlParameter("@FormTable", "IrsFormData1095B")
            sqlParameters(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' With HDR=YES the first template row is already the header, so CountOfInstructionRows - 1 = 8
    ''' rows remain to drop, indices 7 down to 0. Removing from the highest index keeps every lower
    ''' index valid during the loop. A table with fewer than nine rows is left as it is and an error
    ''' text is returned.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If (Me.DtImportedExcel Is Nothing OrElse Me.DtImportedExcel.Rows.Count < Me.CountOfInstructionRows) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else
            For i As Integer = Me.CountOfInstructionRows - 2 To 0 Step -1
                Me.DtImportedExcel.Rows.RemoveAt(i)
            Next
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the ten working columns that later steps write. Error carries each row's status from
    ''' validation onward, and ValidateExcelData stamps the others per row. The Error column stands
    ''' for the whole set, so the columns are added once per table and a second import reuses them.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If (Me.DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        If Not Me.DtImportedExcel.Columns.Contains("Error") Then
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            ' Named isVoid here but written as IsVoid later. When no exact name exists, DataRow
            ' lookup falls back to a case-insensitive match, so both names reach this column.
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' The only column that is not text; it receives CurrFilerVm.Id.
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            Me.DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds DtError, the table of failed rows that GetImportErrorData fills and SaveToErrorExcel
    ''' stores; its column names must match the names those two methods use. Like
    ''' CreateImportDataTableFields, it treats the Error column as the sign that the schema already
    ''' exists, so repeated imports reuse it.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If (Me.DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        If Not Me.DtError.Columns.Contains("Error") Then
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})

            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "FIRST NAME", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "LAST NAME", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "CITY", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "STATE", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "POSTALCODE", .DataType = GetType(String)})

            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            Me.DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Validates every data row in place and leaves each row's verdict in Error. A row with no
    ''' messages keeps an empty value; otherwise Error holds "Error |" followed by each message and
    ''' a "|". Check-box cells are normalised first, each row gets a count of earlier rows with the
    ''' same key, and ValidateFields supplies the messages. Afterwards blank rows are removed and
    ''' the fixed status fields are stamped on every remaining row.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim rowCount As Integer = 0
        Try
            Dim maxCount As Integer = Me.DtImportedExcel.Rows.Count - 1
            Dim objExcel As String
            For rowCount = 0 To maxCount
                ' StrErrorResult is shared across rows and restarted with the "Error |" prefix,
                ' the marker GetImportErrorData later looks for.
                Me.StrErrorResult.Clear()
                Me.StrErrorResult.Append("Error |")
                ' The sheet's coverage rows 23 to 28 each have an all-months cell (D) and twelve
                ' month cells. That makes 78 cells per row, each upper-cased and replaced by
                ' ExcelUtil.BooleanCheck's result. ValidateFields passes the same cells through
                ' Boolean.Parse, so a result that is not True or False text throws there and the
                ' Catch below ends validation.
                For i As Integer = 23 To 28
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "D").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "D") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JAN").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JAN") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_FEB").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_FEB") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_MAR").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_MAR") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_APR").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_APR") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_MAY").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_MAY") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JUNE").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JUNE") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JULY").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_JULY") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_AUG").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_AUG") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_SEPT").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_SEPT") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_OCT").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_OCT") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_NOV").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_NOV") = ExcelUtil.BooleanCheck(objExcel)
                    objExcel = Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_DEC").ToString().ToUpper()
                    Me.DtImportedExcel.Rows(rowCount)("PART4_" & i & "_DEC") = ExcelUtil.BooleanCheck(objExcel)
                Next
                ' Key for finding repeats inside the sheet: SSN, first name and last name, each
                ' cut to 41 characters and joined by spaces, or only the two names when SSN is
                ' empty. It is compared only with keys built the same way for earlier rows.
                Dim dup1095bName As String = String.Empty
                Dim dupCount As Integer = 0
                If Not String.IsNullOrEmpty(Me.DtImportedExcel(rowCount)("SSN").ToString()) Then
                    dup1095bName = StringUtil.GetLeft((DtImportedExcel.Rows(rowCount)("SSN").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(rowCount)("FIRST NAME").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(rowCount)("LAST NAME").ToString()), 41)
                Else
                    dup1095bName = StringUtil.GetLeft((DtImportedExcel.Rows(rowCount)("FIRST NAME").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(rowCount)("LAST NAME").ToString()), 41)
                End If

                ' Counts earlier rows with an equal key: of three identical rows, the first gets
                ' 0, the second 1 and the third 2. Each row is compared with all rows before it,
                ' so the work grows with the square of the row count.
                If rowCount > 0 Then
                    For i As Integer = 0 To rowCount - 1
                        Dim name1 As String = String.Empty
                        If Not String.IsNullOrEmpty(Me.DtImportedExcel(i)("SSN").ToString()) Then
                            name1 = StringUtil.GetLeft((DtImportedExcel.Rows(i)("SSN").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(i)("FIRST NAME").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(i)("LAST NAME").ToString()), 41)
                        Else
                            name1 = StringUtil.GetLeft((DtImportedExcel.Rows(i)("FIRST NAME").ToString()), 41) & " " & StringUtil.GetLeft((DtImportedExcel.Rows(i)("LAST NAME").ToString()), 41)
                        End If

                        If (dup1095bName = name1) Then
                            dupCount += 1
                        End If
                    Next
                End If


                'Get the dictionary of errors for this record
                Dim excelErrors As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(rowCount), dupCount)

                ' Each key lists one or more column names after its first "|", separated by
                ' commas, and the value is the message. The message is appended once for every
                ' listed name that exists as a column, and the whole accumulated text is written
                ' to Error each time. For example, an SSN message then a DOB message leave "Error
                ' |", the SSN message, "|", the DOB message and a final "|". A key naming no
                ' existing column adds nothing.
                For Each kvPair As KeyValuePair(Of String, String) In excelErrors
                    'List of field names are concatenated by a ',' (the comma char)
                    Dim fieldName As String() = kvPair.Key.Split("|")(1).Split(",")
                    For Each item As String In fieldName
                        If Me.DtImportedExcel.Columns.Contains(item) Then
                            StrValidationResult = kvPair.Value
                            Me.StrErrorResult.Append(StrValidationResult & "|")
                            Me.DtImportedExcel.Rows(rowCount)("Error") = StrErrorResult

                        End If
                    Next

                Next

                ' Only a row with both names empty and no messages counts as blank and is removed
                ' below. A nameless row that drew messages stays as an error row.
                If DtImportedExcel.Rows(rowCount)("FIRST NAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(rowCount)("LAST NAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(rowCount)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(rowCount)("Error") = "Blank"
                    DtImportedExcel.Rows(rowCount)("FIRST NAME") = "Name_Missing"
                End If
            Next
            Threading.Thread.Sleep(100)
            'remove blank lines 
            rowCount = Me.DtImportedExcel.Rows.Count - 1
            ' Runs from the last row so RemoveAt never shifts a row still to be checked.
            While rowCount >= 0
                If Me.DtImportedExcel.Rows(rowCount)("Error").ToString() = "Blank" Then
                    Me.DtImportedExcel.Rows.RemoveAt(rowCount)
                End If
                rowCount = rowCount - 1
            End While
            maxCount = Me.DtImportedExcel.Rows.Count - 1
            rowCount = 0
            ' Stamps the fixed status fields on every surviving row, error rows included. ClientId
            ' "1" is one of the two values, with Error "1", that Modify and Update require before
            ' saving a recipient.
            For rowCount = 0 To maxCount
                Me.DtImportedExcel.Rows(rowCount)("IsVoid") = "False"
                Me.DtImportedExcel.Rows(rowCount)("IsCorrected") = "False"
                Me.DtImportedExcel.Rows(rowCount)("TaxYear") = "2017"
                Me.DtImportedExcel.Rows(rowCount)("IsPrinted") = "False"
                Me.DtImportedExcel.Rows(rowCount)("ClientId") = "1"
                Me.DtImportedExcel.Rows(rowCount)("IsEfile") = "False"
                Me.DtImportedExcel.Rows(rowCount)("IsFinished") = "True"
                Me.DtImportedExcel.Rows(rowCount)("FilerId") = CurrFilerVm.Id
                Me.DtImportedExcel.Rows(rowCount)("FileType") = Me.NameOfExcelWorksheet
            Next
            ' Sorting DefaultView affects only the view. Rows keeps sheet order, and every later
            ' method here walks Rows.
            Me.DtImportedExcel.DefaultView.Sort = "FIRST NAME, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            ' A failure stops validation midway. Rows from the failing one on that have no
            ' Error text get the exception message, so DeleteExcelErrorData drops them.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Critical + MyMsg.FlagType.OkOnly + MyMsg.FlagType.DefaultButton1, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' rowCount is shared by the three loops above, so the marking starts from the index of
            ' whichever loop failed. Rows before that index keep what they had.
            For i As Integer = rowCount To Me.DtImportedExcel.Rows.Count - 1
                If Me.DtImportedExcel.Rows(i)("Error").ToString() = String.Empty Then
                    Me.DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try
    End Function

    ''' <summary>
    ''' Copies every row whose Error starts with Error into DtError and hands DtError itself back,
    ''' so the caller's table and DtError are one object. It has to run before DeleteExcelErrorData:
    ''' once Error holds "1" or "2", Substring(0, 5) on a one-character text throws and the Catch
    ''' shows the message instead.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clear keeps the columns from CreateImportDataErrors and drops rows left by an
            ' earlier call.
            DtError.Clear()
            Dim dr As DataRow = DtError.NewRow()
            Dim error1 As String
            Dim maxCount As Integer = Me.DtImportedExcel.Rows.Count - 1
            Dim rowCount As Integer = 0
            For rowCount = 0 To maxCount
                error1 = String.Empty
                ' DBNull becomes an empty string through ToString, which is what a row without
                ' messages holds.
                error1 = DtImportedExcel.Rows(rowCount)("Error").ToString()

                ' Length is tested first because Substring(0, 5) would throw on the empty Error of
                ' a valid row. A row marked with an exception message also starts with Error and
                ' is included.
                If error1.Length > 0 AndAlso error1.Substring(0, 5) = "Error" Then
                    ' Only the identifying fields and the message are copied; the coverage columns
                    ' stay in DtImportedExcel.
                    dr = DtError.NewRow()
                    dr("FilerId") = DtImportedExcel.Rows(rowCount)("FilerId")
                    dr("FIRST NAME") = DtImportedExcel.Rows(rowCount)("FIRST NAME").ToString()
                    dr("LAST NAME") = DtImportedExcel.Rows(rowCount)("LAST NAME").ToString()
                    dr("ADDRESS") = DtImportedExcel.Rows(rowCount)("ADDRESS").ToString()
                    dr("CITY") = DtImportedExcel.Rows(rowCount)("CITY").ToString()
                    dr("STATE") = DtImportedExcel.Rows(rowCount)("STATE").ToString()
                    dr("POSTALCODE") = DtImportedExcel.Rows(rowCount)("POSTALCODE").ToString()

                    dr("FileType") = DtImportedExcel.Rows(rowCount)("FileType").ToString()
                    dr("Error") = DtImportedExcel.Rows(rowCount)("Error").ToString()
                    DtError.Rows.Add(dr)
                End If

            Next
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Critical + MyMsg.FlagType.OkOnly + MyMsg.FlagType.DefaultButton1, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row whose Error is not empty, then sets Error to "1" on the rest. Where
    ''' GetRecipientIdByFilerAndNo already finds the row's key for this filer, Error becomes "2"
    ''' instead. Modify and Update act only on rows still at "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Runs backwards so removals never shift rows still to be checked.
        For rowCounter As Integer = Me.DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If (Me.DtImportedExcel.Rows(rowCounter)("Error").ToString() <> String.Empty) Then
                Me.DtImportedExcel.Rows.RemoveAt(rowCounter)
            End If
        Next
        For rowCounter As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
            Me.DtImportedExcel.Rows(rowCounter)("Error") = "1"
        Next
        Dim objSSN_Excel As String = String.Empty
        Dim objFName_Excel As String = String.Empty
        Dim objLName_Excel As String = String.Empty
        Dim objResultTable As String = String.Empty
        Dim recipientKey As String = String.Empty
        Try
            For rowCounter As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
                objFName_Excel = Me.DtImportedExcel(rowCounter)("FIRST NAME").ToString

                objLName_Excel = Me.DtImportedExcel(rowCounter)("LAST NAME").ToString
                ' Key shape: the SSN as typed, a space, first name, a space, last name, or a
                ' leading space and the names when SSN is empty. Unlike the key PrepareData
                ' builds, the names are not cut to 41 characters and the SSN is not encrypted.
                If Not String.IsNullOrEmpty(Me.DtImportedExcel(rowCounter)("SSN").ToString()) Then
                    objSSN_Excel = Me.DtImportedExcel(rowCounter)("SSN").ToString

                    recipientKey = objSSN_Excel & " " & objFName_Excel & " " & objLName_Excel
                Else
                    recipientKey = " " & objFName_Excel & " " & objLName_Excel
                End If
                Dim sqlParameters(2) As SqlParameter
                sqlParameters(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParameters(1) = New SqlParameter("@Number", recipientKey)
                Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters)

                ' A match means the filer already has a recipient under this key. The row becomes
                ' "2", which leaves it out of Modify and Update but not out of PrepareData.
                If dsRecipient.Tables(0).Rows.Count > 0 Then
                    Me.DtImportedExcel.Rows(rowCounter)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            ' Rows after the failing one keep "1", so Modify and Update still process them.
            MsgBox(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Replaces this filer's stored error rows with the current DtError rows through the data
    ''' context. The old rows are removed and saved outside the Try, so a failure there reaches the
    ''' caller. Inside the Try, each new row is saved as soon as it is added, so a failure midway
    ''' keeps the rows already written.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = Me.CurrFilerVm.Id))
        _Context.SaveChanges()
        Try
            Dim lastErrorRow As Integer = Me.DtError.Rows.Count - 1
            Dim countRecord As Integer = 0
            Dim errorExcel As ErrorExcel
            ' DtError is walked from its last row, so RecordCountPerFiler numbers the rows in
            ' reverse: with three error rows, the last gets 1 and the first gets 3.
            For rowCounter As Integer = lastErrorRow To 0 Step -1
                countRecord = countRecord + 1
                errorExcel = New ErrorExcel()
                errorExcel.FilerId = Me.CurrFilerVm.Id
                errorExcel.RecordCountPerFiler = countRecord
                ' These names must match the columns made by CreateImportDataErrors; a missing one
                ' throws and the Catch shows it.
                errorExcel.FirstName = Me.DtError.Rows(rowCounter)("FIRST NAME").ToString()
                errorExcel.LastName = Me.DtError.Rows(rowCounter)("LAST NAME").ToString()
                errorExcel.Address1 = Me.DtError.Rows(rowCounter)("ADDRESS").ToString()
                errorExcel.City = Me.DtError.Rows(rowCounter)("CITY").ToString()
                errorExcel.State = Me.DtError.Rows(rowCounter)("STATE").ToString()
                errorExcel.Zip = Me.DtError.Rows(rowCounter)("POSTALCODE").ToString()
                errorExcel.FileType = Me.DtError.Rows(rowCounter)("FileType").ToString()
                errorExcel.ValidationError = Me.DtError.Rows(rowCounter)("Error").ToString()
                _Context.ErrorExcels.Add(errorExcel)
                ' A freshly added entity is always a pending change, so every row goes through its
                ' own SaveChanges.
                If (_Context.ChangeTracker.HasChanges()) Then
                    _Context.SaveChanges()
                End If

            Next
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Saves one recipient for each row whose Error is "1" and ClientId is "1". A RecipientVM is
    ''' filled from the row with capped fields, and the row's key is looked up for this filer.
    ''' editVm.Update then runs either with the matched recipient's ids or on the view model as
    ''' built. Matched rows get the recipient id in Error.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim resultDictionary As New Dictionary(Of String, String)
        Dim dictionaryResult As New Dictionary(Of String, String)
        Try
            Dim ssn As String = String.Empty
            Dim name1095B As String = String.Empty
            Dim count As Integer = 0
            For Each dr In Me.DtImportedExcel.Rows
                Dim allErrors() As String = dr.ToString.Split("|")

                ' These Object cells are compared late-bound, since dr is untyped. A row whose
                ' Error already holds a recipient id or "2" is skipped.
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    count = 0
                    ' SSN is cut to 11 characters for the key and Description but to 12 for TaxId,
                    ' so the two agree only when the SSN has at most 11 characters.
                    ssn = StringUtil.GetLeft(dr("SSN"), 11)
                    Dim editVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With editVm
                        ' Caps applied before saving: address and city 41, state 3, postal code
                        ' 11, phone 16, names 41, middle initial 2, suffix 4. The country is
                        ' always US.
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = "US"
                        .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                        .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 11)
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)

                        .TaxId = StringUtil.GetLeft(dr("SSN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LAST NAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRST NAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MI"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        ' Description equals the lookup key below; with an empty SSN both begin
                        ' with a single space.
                        name1095B = ssn & " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                        .Description = name1095B
                        editVm.FormType = "1095B"
                    End With
                    Dim dup1095bName As String = String.Empty
                    If Not String.IsNullOrEmpty(ssn) Then
                        dup1095bName = ssn & " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                    Else
                        dup1095bName = " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                    End If
                    Dim sqlParameters(2) As SqlParameter
                    sqlParameters(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters(1) = New SqlParameter("@Number", dup1095bName)
                    Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters).Tables(0)

                    ' On a match, the first result row supplies the recipient id (column 0) and
                    ' business entity id (column 1), and the id is also written into Error. On a
                    ' miss, Update runs with the view model as constructed, whose id argument was
                    ' 0.
                    If dt.Rows.Count > 0 Then
                        dr("Error") = dt.Rows(0).Item(0)
                        editVm.Id = dt.Rows(0).Item(0)
                        editVm.BusinessEntityId = dt.Rows(0).Item(1)

                        editVm.Update()
                    Else
                        editVm.Update()
                    End If


                    count += 1
                End If
            Next
            ' Commits what is pending on _Context once after all rows. An exception in any row
            ' jumps to the Catch and skips this.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Critical + MyMsg.FlagType.OkOnly + MyMsg.FlagType.DefaultButton1, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If resultDictionary.Count > 0 Then
            Return resultDictionary
        End If
    End Function
    ''' <summary>
    ''' Uses the same row selection, field caps and key lookup as Modify, and matched rows likewise
    ''' get the recipient id in Error. The difference is that FormType "1095B" is assigned only when
    ''' no stored recipient matches the key.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim resultDictionary As New Dictionary(Of String, String)
        Dim dictionaryResult As New Dictionary(Of String, String)
        Try
            Dim ssn As String = String.Empty
            Dim name1095B As String = String.Empty
            Dim count As Integer = 0
            For Each dr In Me.DtImportedExcel.Rows
                Dim allErrors() As String = dr.ToString.Split("|")

                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    count = 0
                    ssn = StringUtil.GetLeft(dr("SSN"), 11)
                    Dim editVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With editVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = "US"
                        .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                        .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 11)
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)

                        .TaxId = StringUtil.GetLeft(dr("SSN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LAST NAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRST NAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MI"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        If Not String.IsNullOrEmpty(ssn) Then
                            name1095B = ssn & " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                        Else
                            name1095B = " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                        End If
                        .Description = name1095B
                    End With
                    Dim dup1095bName As String = String.Empty
                    If Not String.IsNullOrEmpty(ssn) Then
                        dup1095bName = ssn & " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                    Else
                        dup1095bName = " " & StringUtil.GetLeft(dr("FIRST NAME"), 41) & " " & StringUtil.GetLeft(dr("LAST NAME"), 41)
                    End If
                    Dim sqlParameters(2) As SqlParameter
                    sqlParameters(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters(1) = New SqlParameter("@Number", dup1095bName)
                    Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters).Tables(0)
                    If dt.Rows.Count > 0 Then
                        dr("Error") = dt.Rows(0).Item(0)
                        editVm.Id = dt.Rows(0).Item(0)
                        editVm.BusinessEntityId = dt.Rows(0).Item(1)
                        editVm.Update()
                    Else
                        ' Only this branch sets FormType, so a matched recipient is updated
                        ' without it.
                        editVm.FormType = "1095B"
                        editVm.Update()
                    End If


                    count += 1
                End If
            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Critical + MyMsg.FlagType.OkOnly + MyMsg.FlagType.DefaultButton1, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If resultDictionary.Count > 0 Then
            Return resultDictionary
        End If
    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the recipient id into Error for every row whose key already exists for this
    ''' filer, which UpdateTaxForm depends on. Run it after recipients are saved. A row with no
    ''' match gets 0, so its status value is not read as a recipient id.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim objSSN_Excel As String
            Dim objFName_Excel As String
            Dim objLName_Excel As String
            Dim recipientKey As String
            ' Looks up the key with the SSN encrypted: encrypted SSN, a space, first name, a
            ' space, last name. This is the same shape as the FullName ValidateFields hands to
            ' UpdateRecipient, though the names here are not cut to 41 characters.
            For rowCounter As Integer = 0 To Me.DtImportedExcel.Rows.Count - 1
                objFName_Excel = Me.DtImportedExcel(rowCounter)("FIRST NAME").ToString
                objLName_Excel = Me.DtImportedExcel(rowCounter)("LAST NAME").ToString
                If Not String.IsNullOrEmpty(Me.DtImportedExcel(rowCounter)("SSN").ToString()) Then
                    objSSN_Excel = DataEncryption.Encrypt(Me.DtImportedExcel(rowCounter)("SSN").ToString)
                    recipientKey = objSSN_Excel & " " & objFName_Excel & " " & objLName_Excel
                Else
                    recipientKey = " " & objFName_Excel & " " & objLName_Excel
                End If
                Dim sqlParameters(2) As SqlParameter
                sqlParameters(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParameters(1) = New SqlParameter("@Number", recipientKey)
                Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters).Tables(0)
                If dt.Rows.Count > 0 Then
                    Me.DtImportedExcel(rowCounter)("Error") = dt.Rows(0).Item(0)
                Else
                    Me.DtImportedExcel(rowCounter)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every row is processed, and Error is parsed as the recipient id, so PrepareData must
    ''' have put a numeric id there first; a row it found no recipient for holds 0 and gets no
    ''' form. A non-numeric Error makes CInt throw and the Catch
    ''' stops the loop. Forms already created for earlier rows stay stored, because each
    ''' CreateForm1095B call stands alone.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each dr In Me.DtImportedExcel.Rows
                Dim RecipientId As Integer = CInt(Trim(dr("Error").ToString()))
                If RecipientId = 0 Then Continue For
                ' The new form's ClientId is one past the highest stored for this recipient.
                ' AsEnumerable moves the ordering into memory, where Val sorts numerically: stored
                ' "1", "2" and "10" put 10 first and give "11", where text order would pick "2".
                ' With no stored form the ClientId is "1".
                Dim clientId As String = _Context.IrsFormData1095B.Where(Function(form) form.RecipientId = RecipientId).Select(Function(form) form.ClientId).AsEnumerable().OrderByDescending(Function(id) Val(id)).FirstOrDefault()
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = CStr(1)
                Else
                    ' Integer.Parse throws on a stored ClientId that is not a whole number, which
                    ' ends the loop through the Catch.
                    clientId = CStr(Integer.Parse(clientId) + 1)
                End If
                Dim allErrors() As String = dr.ToString.Split("|")
                Dim sqlParameters(470) As SqlParameter
                sqlParameters(1) = New SqlParameter("@L17_FirstName", StringUtil.GetLeft(dr("PART4_23A_a"), 15))
                sqlParameters(2) = New SqlParameter("@L18_FirstName", StringUtil.GetLeft(dr("PART4_24A_a"), 15))
                sqlParameters(3) = New SqlParameter("@L19_FirstName", StringUtil.GetLeft(dr("PART4_25A_a"), 15))
                sqlParameters(4) = New SqlParameter("@L20_FirstName", StringUtil.GetLeft(dr("PART4_26A_a"), 15))
                sqlParameters(5) = New SqlParameter("@L21_FirstName", StringUtil.GetLeft(dr("PART4_27A_a"), 15))
                sqlParameters(6) = New SqlParameter("@L22_FirstName", StringUtil.GetLeft(dr("PART4_28A_a"), 15))
                sqlParameters(7) = New SqlParameter("@L23_FirstName", vm.L23_FirstName)
                sqlParameters(8) = New SqlParameter("@L24_FirstName", vm.L23_FirstName)
                sqlParameters(9) = New SqlParameter("@L25_FirstName", vm.L23_FirstName)
                sqlParameters(10) = New SqlParameter("@L26_FirstName", vm.L23_FirstName)
                sqlParameters(11) = New SqlParameter("@L27_FirstName", vm.L23_FirstName)
                sqlParameters(12) = New SqlParameter("@L28_FirstName", vm.L23_FirstName)
                sqlParameters(13) = New SqlParameter("@L29_FirstName", vm.L23_FirstName)
                sqlParameters(14) = New SqlParameter("@L30_FirstName", vm.L23_FirstName)
                sqlParameters(15) = New SqlParameter("@L31_FirstName", vm.L23_FirstName)
                sqlParameters(16) = New SqlParameter("@L32_FirstName", vm.L23_FirstName)
                sqlParameters(17) = New SqlParameter("@L33_FirstName", vm.L23_FirstName)
                sqlParameters(18) = New SqlParameter("@L34_FirstName", vm.L23_FirstName)
                sqlParameters(25) = New SqlParameter("@L17_MI", StringUtil.GetLeft(dr("PART4_23A_b"), 2))
                sqlParameters(26) = New SqlParameter("@L18_MI", StringUtil.GetLeft(dr("PART4_24A_b"), 2))
                sqlParameters(27) = New SqlParameter("@L19_MI", StringUtil.GetLeft(dr("PART4_25A_b"), 2))
                sqlParameters(28) = New SqlParameter("@L20_MI", StringUtil.GetLeft(dr("PART4_26A_b"), 2))
                sqlParameters(29) = New SqlParameter("@L21_MI", StringUtil.GetLeft(dr("PART4_27A_b"), 2))
                sqlParameters(30) = New SqlParameter("@L22_MI", StringUtil.GetLeft(dr("PART4_28A_b"), 2))
                sqlParameters(31) = New SqlParameter("@L23_MI", vm.L23_FirstName)
                sqlParameters(32) = New SqlParameter("@L24_MI", vm.L23_FirstName)
                sqlParameters(33) = New SqlParameter("@L25_MI", vm.L23_FirstName)
                sqlParameters(34) = New SqlParameter("@L26_MI", vm.L23_FirstName)
                sqlParameters(35) = New SqlParameter("@L27_MI", vm.L23_FirstName)
                sqlParameters(36) = New SqlParameter("@L28_MI", vm.L23_FirstName)
                sqlParameters(37) = New SqlParameter("@L29_MI", vm.L23_FirstName)
                sqlParameters(38) = New SqlParameter("@L30_MI", vm.L23_FirstName)
                sqlParameters(39) = New SqlParameter("@L31_MI", vm.L23_FirstName)
                sqlParameters(40) = New SqlParameter("@L32_MI", vm.L23_FirstName)
                sqlParameters(41) = New SqlParameter("@L33_MI", vm.L23_FirstName)
                sqlParameters(42) = New SqlParameter("@L34_MI", vm.L23_FirstName)
                sqlParameters(43) = New SqlParameter("@L17_LastName", StringUtil.GetLeft(dr("PART4_23A_c"), 20))
                sqlParameters(44) = New SqlParameter("@L18_LastName", StringUtil.GetLeft(dr("PART4_24A_c"), 20))
                sqlParameters(45) = New SqlParameter("@L19_LastName", StringUtil.GetLeft(dr("PART4_25A_c"), 20))
                sqlParameters(46) = New SqlParameter("@L20_LastName", StringUtil.GetLeft(dr("PART4_26A_c"), 20))
                sqlParameters(47) = New SqlParameter("@L21_LastName", StringUtil.GetLeft(dr("PART4_27A_c"), 20))
                sqlParameters(48) = New SqlParameter("@L22_LastName", StringUtil.GetLeft(dr("PART4_28A_c"), 20))
                sqlParameters(49) = New SqlParameter("@L23_LastName", vm.L23_FirstName)
                sqlParameters(50) = New SqlParameter("@L24_LastName", vm.L23_FirstName)
                sqlParameters(51) = New SqlParameter("@L25_LastName", vm.L23_FirstName)
                sqlParameters(52) = New SqlParameter("@L26_LastName", vm.L23_FirstName)
                sqlParameters(53) = New SqlParameter("@L27_LastName", vm.L23_FirstName)
                sqlParameters(54) = New SqlParameter("@L28_LastName", vm.L23_FirstName)
                sqlParameters(55) = New SqlParameter("@L29_LastName", vm.L23_FirstName)
                sqlParameters(56) = New SqlParameter("@L30_LastName", vm.L23_FirstName)
                sqlParameters(57) = New SqlParameter("@L31_LastName", vm.L23_FirstName)
                sqlParameters(58) = New SqlParameter("@L32_LastName", vm.L23_FirstName)
                sqlParameters(59) = New SqlParameter("@L33_LastName", vm.L23_FirstName)
                sqlParameters(60) = New SqlParameter("@L34_LastName", vm.L23_FirstName)
                sqlParameters(19) = New SqlParameter("@L17_Suffix", StringUtil.GetLeft(dr("PART4_23A_d"), 3))
                sqlParameters(61) = New SqlParameter("@L18_Suffix", StringUtil.GetLeft(dr("PART4_24A_d"), 3))
                sqlParameters(62) = New SqlParameter("@L19_Suffix", StringUtil.GetLeft(dr("PART4_25A_d"), 3))
                sqlParameters(63) = New SqlParameter("@L20_Suffix", StringUtil.GetLeft(dr("PART4_26A_d"), 3))
                sqlParameters(64) = New SqlParameter("@L21_Suffix", StringUtil.GetLeft(dr("PART4_27A_d"), 3))
                sqlParameters(65) = New SqlParameter("@L22_Suffix", StringUtil.GetLeft(dr("PART4_28A_d"), 3))
                sqlParameters(66) = New SqlParameter("@L23_Suffix", vm.L23_Suffix)
                sqlParameters(67) = New SqlParameter("@L24_Suffix", vm.L23_Suffix)
                sqlParameters(68) = New SqlParameter("@L25_Suffix", vm.L23_Suffix)
                sqlParameters(69) = New SqlParameter("@L26_Suffix", vm.L23_Suffix)
                sqlParameters(70) = New SqlParameter("@L27_Suffix", vm.L23_Suffix)
                sqlParameters(71) = New SqlParameter("@L28_Suffix", vm.L23_Suffix)
                sqlParameters(72) = New SqlParameter("@L29_Suffix", vm.L23_Suffix)
                sqlParameters(73) = New SqlParameter("@L30_Suffix", vm.L23_Suffix)
                sqlParameters(74) = New SqlParameter("@L31_Suffix", vm.L23_Suffix)
                sqlParameters(75) = New SqlParameter("@L32_Suffix", vm.L23_Suffix)
                sqlParameters(76) = New SqlParameter("@L33_Suffix", vm.L23_Suffix)
                sqlParameters(77) = New SqlParameter("@L34_Suffix", vm.L23_Suffix)
                For idx As Integer = 0 To 5
                    ' The same offset of six maps TIN and date of birth. For example, idx 0 sends
                    ' PART4_23B, cut to 11 characters, as @L17_TIN, and sends PART4_23C, through
                    ' GetDateTimeStr, as @L17_Dob.
                    sqlParameters(393 + idx) = New SqlParameter("@L" & (idx + 17) & "_TIN", StringUtil.GetLeft(dr("PART4_" & (idx + 23) & "B"), 11))
                    sqlParameters(399 + idx) = New SqlParameter("@L" & (idx + 17) & "_Dob", GetDateTimeStr(dr("PART4_" & (idx + 23) & "C").ToString()))
                Next
                For idx As Integer = 0 To 11
                    sqlParameters(412 + idx) = New SqlParameter("@L" & (idx + 23) & "_TIN", vm.L29_TIN)
                    sqlParameters(425 + idx) = New SqlParameter("@L" & (idx + 23) & "_Dob", vm.L29_Dob)
                    sqlParameters(445 + idx) = New SqlParameter("@Is" & (idx + 23) & "AllMonths", vm.Is29AllMonths)
                Next
                For idx As Integer = 0 To 5
                    sqlParameters(78 + idx) = New SqlParameter("@Is" & (idx + 17) & "Jan", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_JAN").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_JAN").ToString())), 5))
                    sqlParameters(89 + idx) = New SqlParameter("@Is" & (idx + 17) & "Feb", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Feb").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Feb").ToString())), 5))
                    sqlParameters(95 + idx) = New SqlParameter("@Is" & (idx + 17) & "Mar", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Mar").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Mar").ToString())), 5))
                    sqlParameters(101 + idx) = New SqlParameter("@Is" & (idx + 17) & "April", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Apr").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Apr").ToString())), 5))
                    sqlParameters(107 + idx) = New SqlParameter("@Is" & (idx + 17) & "May", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_May").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_May").ToString())), 5))
                    sqlParameters(113 + idx) = New SqlParameter("@Is" & (idx + 17) & "June", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_June").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_June").ToString())), 5))
                    sqlParameters(119 + idx) = New SqlParameter("@Is" & (idx + 17) & "July", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_July").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_July").ToString())), 5))
                    sqlParameters(125 + idx) = New SqlParameter("@Is" & (idx + 17) & "Aug", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Aug").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Aug").ToString())), 5))
                    sqlParameters(131 + idx) = New SqlParameter("@Is" & (idx + 17) & "Sep", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Sept").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Sept").ToString())), 5))
                    sqlParameters(137 + idx) = New SqlParameter("@Is" & (idx + 17) & "Oct", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Oct").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Oct").ToString())), 5))
                    sqlParameters(143 + idx) = New SqlParameter("@Is" & (idx + 17) & "Nov", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Nov").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Nov").ToString())), 5))
                    sqlParameters(149 + idx) = New SqlParameter("@Is" & (idx + 17) & "Dec", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "_Dec").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "_Dec").ToString())), 5))
                    ' The all-months cell (D) follows the same empty-means-False rule and feeds
                    ' @Is17AllMonths through @Is22AllMonths.
                    sqlParameters(439 + idx) = New SqlParameter("@Is" & (idx + 17) & "AllMonths", StringUtil.GetLeft(If(UCase(dr("PART4_" & (idx + 23) & "D").ToString()) = "", "False", UCase(dr("PART4_" & (idx + 23) & "D").ToString())), 5))
                Next
                ' Coverage origin is cut to 3 characters and upper-cased, employer text to 29 and
                ' the EIN to 10. These caps are separate from the 14-character caps in
                ' ValidateFields.
                sqlParameters(458) = New SqlParameter("@OriginCoverage", StringUtil.GetLeft(dr("POLICY_ORIGIN"), 3).ToUpper())
                sqlParameters(459) = New SqlParameter("@EmployerName", StringUtil.GetLeft(dr("EMPLOYERNAME"), 29))
                sqlParameters(460) = New SqlParameter("@EmployerEin", StringUtil.GetLeft(dr("EMPLOYER_EIN"), 10))
                sqlParameters(461) = New SqlParameter("@EmployerStreet", StringUtil.GetLeft(dr("EMPLOYER_ADDR"), 29))
                sqlParameters(462) = New SqlParameter("@EmployerCity", StringUtil.GetLeft(dr("EMPLOYER_CITY"), 29))
                sqlParameters(463) = New SqlParameter("@EmployerState", StringUtil.GetLeft(dr("EMPLOYER_STATE"), 29))
                ' A non-empty employer postal code is stored with a US| prefix, so 12345 becomes
                ' US|12345; an empty one stays empty.
                sqlParameters(464) = New SqlParameter("@EmployerPostal", IIf(String.IsNullOrEmpty(StringUtil.GetLeft(dr("EMPLOYER_POSTAL"), 10)), "", "US|" & StringUtil.GetLeft(dr("EMPLOYER_POSTAL"), 10)))
                sqlParameters(162) = New SqlParameter("@Is23Jan", vm.Is23Jan)
                sqlParameters(163) = New SqlParameter("@Is23Feb", vm.Is23Feb)
                sqlParameters(164) = New SqlParameter("@Is23Mar", vm.Is23Mar)
                sqlParameters(165) = New SqlParameter("@Is23April", vm.Is23April)
                sqlParameters(166) = New SqlParameter("@Is23May", vm.Is23May)
                sqlParameters(167) = New SqlParameter("@Is23June", vm.Is23June)
                sqlParameters(168) = New SqlParameter("@Is23July", vm.Is23July)
                sqlParameters(169) = New SqlParameter("@Is23Aug", vm.Is23Aug)
                sqlParameters(170) = New SqlParameter("@Is23Sep", vm.Is23Sep)
                sqlParameters(171) = New SqlParameter("@Is23Oct", vm.Is23Oct)
                sqlParameters(172) = New SqlParameter("@Is23Nov", vm.Is23Nov)
                sqlParameters(173) = New SqlParameter("@Is23Dec", vm.Is23Dec)
                sqlParameters(181) = New SqlParameter("@Is24Jan", vm.Is24Jan)
                sqlParameters(182) = New SqlParameter("@Is24Feb", vm.Is24Feb)
                sqlParameters(183) = New SqlParameter("@Is24Mar", vm.Is24Mar)
                sqlParameters(184) = New SqlParameter("@Is24April", vm.Is24April)
                sqlParameters(185) = New SqlParameter("@Is24May", vm.Is24May)
                sqlParameters(186) = New SqlParameter("@Is24June", vm.Is24June)
                sqlParameters(187) = New SqlParameter("@Is24July", vm.Is24July)
                sqlParameters(188) = New SqlParameter("@Is24Aug", vm.Is24Aug)
                sqlParameters(189) = New SqlParameter("@Is24Sep", vm.Is24Sep)
                sqlParameters(190) = New SqlParameter("@Is24Oct", vm.Is24Oct)
                sqlParameters(191) = New SqlParameter("@Is24Nov", vm.Is24Nov)
                sqlParameters(192) = New SqlParameter("@Is24Dec", vm.Is24Dec)
                sqlParameters(200) = New SqlParameter("@Is25Jan", vm.Is25Jan)
                sqlParameters(201) = New SqlParameter("@Is25Feb", vm.Is25Feb)
                sqlParameters(202) = New SqlParameter("@Is25Mar", vm.Is25Mar)
                sqlParameters(203) = New SqlParameter("@Is25April", vm.Is25April)
                sqlParameters(204) = New SqlParameter("@Is25May", vm.Is25May)
                sqlParameters(205) = New SqlParameter("@Is25June", vm.Is25June)
                sqlParameters(206) = New SqlParameter("@Is25July", vm.Is25July)
                sqlParameters(207) = New SqlParameter("@Is25Aug", vm.Is25Aug)
                sqlParameters(208) = New SqlParameter("@Is25Sep", vm.Is25Sep)
                sqlParameters(209) = New SqlParameter("@Is25Oct", vm.Is25Oct)
                sqlParameters(210) = New SqlParameter("@Is25Nov", vm.Is25Nov)
                sqlParameters(211) = New SqlParameter("@Is25Dec", vm.Is25Dec)
                sqlParameters(219) = New SqlParameter("@Is26Jan", vm.Is26Jan)
                sqlParameters(220) = New SqlParameter("@Is26Feb", vm.Is26Feb)
                sqlParameters(221) = New SqlParameter("@Is26Mar", vm.Is26Mar)
                sqlParameters(222) = New SqlParameter("@Is26April", vm.Is26April)
                sqlParameters(223) = New SqlParameter("@Is26May", vm.Is26May)
                sqlParameters(224) = New SqlParameter("@Is26June", vm.Is26June)
                sqlParameters(225) = New SqlParameter("@Is26July", vm.Is26July)
                sqlParameters(226) = New SqlParameter("@Is26Aug", vm.Is26Aug)
                sqlParameters(227) = New SqlParameter("@Is26Sep", vm.Is26Sep)
                sqlParameters(228) = New SqlParameter("@Is26Oct", vm.Is26Oct)
                sqlParameters(229) = New SqlParameter("@Is26Nov", vm.Is26Nov)
                sqlParameters(230) = New SqlParameter("@Is26Dec", vm.Is26Dec)
                sqlParameters(238) = New SqlParameter("@Is27Jan", vm.Is27Jan)
                sqlParameters(239) = New SqlParameter("@Is27Feb", vm.Is27Feb)
                sqlParameters(240) = New SqlParameter("@Is27Mar", vm.Is27Mar)
                sqlParameters(241) = New SqlParameter("@Is27April", vm.Is27April)
                sqlParameters(242) = New SqlParameter("@Is27May", vm.Is27May)
                sqlParameters(243) = New SqlParameter("@Is27June", vm.Is27June)
                sqlParameters(244) = New SqlParameter("@Is27July", vm.Is27July)
                sqlParameters(245) = New SqlParameter("@Is27Aug", vm.Is27Aug)
                sqlParameters(246) = New SqlParameter("@Is27Sep", vm.Is27Sep)
                sqlParameters(247) = New SqlParameter("@Is27Oct", vm.Is27Oct)
                sqlParameters(248) = New SqlParameter("@Is27Nov", vm.Is27Nov)
                sqlParameters(249) = New SqlParameter("@Is27Dec", vm.Is27Dec)
                sqlParameters(257) = New SqlParameter("@Is28Jan", vm.Is28Jan)
                sqlParameters(258) = New SqlParameter("@Is28Feb", vm.Is28Feb)
                sqlParameters(259) = New SqlParameter("@Is28Mar", vm.Is28Mar)
                sqlParameters(260) = New SqlParameter("@Is28April", vm.Is28April)
                sqlParameters(261) = New SqlParameter("@Is28May", vm.Is28May)
                sqlParameters(262) = New SqlParameter("@Is28June", vm.Is28June)
                sqlParameters(263) = New SqlParameter("@Is28July", vm.Is28July)
                sqlParameters(264) = New SqlParameter("@Is28Aug", vm.Is28Aug)
                sqlParameters(265) = New SqlParameter("@Is28Sep", vm.Is28Sep)
                sqlParameters(266) = New SqlParameter("@Is28Oct", vm.Is28Oct)
                sqlParameters(267) = New SqlParameter("@Is28Nov", vm.Is28Nov)
                sqlParameters(268) = New SqlParameter("@Is28Dec", vm.Is28Dec)
                sqlParameters(276) = New SqlParameter("@Is29Jan", vm.Is29Jan)
                sqlParameters(277) = New SqlParameter("@Is29Feb", vm.Is29Feb)
                sqlParameters(278) = New SqlParameter("@Is29Mar", vm.Is29Mar)
                sqlParameters(279) = New SqlParameter("@Is29April", vm.Is29April)
                sqlParameters(280) = New SqlParameter("@Is29May", vm.Is29May)
                sqlParameters(281) = New SqlParameter("@Is29June", vm.Is29June)
                sqlParameters(282) = New SqlParameter("@Is29July", vm.Is29July)
                sqlParameters(283) = New SqlParameter("@Is29Aug", vm.Is29Aug)
                sqlParameters(284) = New SqlParameter("@Is29Sep", vm.Is29Sep)
                sqlParameters(285) = New SqlParameter("@Is29Oct", vm.Is29Oct)
                sqlParameters(286) = New SqlParameter("@Is29Nov", vm.Is29Nov)
                sqlParameters(287) = New SqlParameter("@Is29Dec", vm.Is29Dec)
                sqlParameters(295) = New SqlParameter("@Is30Jan", vm.Is30Jan)
                sqlParameters(296) = New SqlParameter("@Is30Feb", vm.Is30Feb)
                sqlParameters(297) = New SqlParameter("@Is30Mar", vm.Is30Mar)
                sqlParameters(298) = New SqlParameter("@Is30April", vm.Is30April)
                sqlParameters(299) = New SqlParameter("@Is30May", vm.Is30May)
                sqlParameters(300) = New SqlParameter("@Is30June", vm.Is30June)
                sqlParameters(301) = New SqlParameter("@Is30July", vm.Is30July)
                sqlParameters(302) = New SqlParameter("@Is30Aug", vm.Is30Aug)
                sqlParameters(303) = New SqlParameter("@Is30Sep", vm.Is30Sep)
                sqlParameters(304) = New SqlParameter("@Is30Oct", vm.Is30Oct)
                sqlParameters(305) = New SqlParameter("@Is30Nov", vm.Is30Nov)
                sqlParameters(306) = New SqlParameter("@Is30Dec", vm.Is30Dec)
                sqlParameters(314) = New SqlParameter("@Is31Jan", vm.Is31Jan)
                sqlParameters(315) = New SqlParameter("@Is31Feb", vm.Is31Feb)
                sqlParameters(316) = New SqlParameter("@Is31Mar", vm.Is31Mar)
                sqlParameters(317) = New SqlParameter("@Is31April", vm.Is31April)
                sqlParameters(318) = New SqlParameter("@Is31May", vm.Is31May)
                sqlParameters(319) = New SqlParameter("@Is31June", vm.Is31June)
                sqlParameters(320) = New SqlParameter("@Is31July", vm.Is31July)
                sqlParameters(321) = New SqlParameter("@Is31Aug", vm.Is31Aug)
                sqlParameters(322) = New SqlParameter("@Is31Sep", vm.Is31Sep)
                sqlParameters(323) = New SqlParameter("@Is31Oct", vm.Is31Oct)
                sqlParameters(324) = New SqlParameter("@Is31Nov", vm.Is31Nov)
                sqlParameters(325) = New SqlParameter("@Is31Dec", vm.Is31Dec)
                sqlParameters(333) = New SqlParameter("@Is32Jan", vm.Is32Jan)
                sqlParameters(334) = New SqlParameter("@Is32Feb", vm.Is32Feb)
                sqlParameters(335) = New SqlParameter("@Is32Mar", vm.Is32Mar)
                sqlParameters(336) = New SqlParameter("@Is32April", vm.Is32April)
                sqlParameters(337) = New SqlParameter("@Is32May", vm.Is32May)
                sqlParameters(338) = New SqlParameter("@Is32June", vm.Is32June)
                sqlParameters(339) = New SqlParameter("@Is32July", vm.Is32July)
                sqlParameters(340) = New SqlParameter("@Is32Aug", vm.Is32Aug)
                sqlParameters(341) = New SqlParameter("@Is32Sep", vm.Is32Sep)
                sqlParameters(342) = New SqlParameter("@Is32Oct", vm.Is32Oct)
                sqlParameters(343) = New SqlParameter("@Is32Nov", vm.Is32Nov)
                sqlParameters(344) = New SqlParameter("@Is32Dec", vm.Is32Dec)
                sqlParameters(352) = New SqlParameter("@Is33Jan", vm.Is33Jan)
                sqlParameters(353) = New SqlParameter("@Is33Feb", vm.Is33Feb)
                sqlParameters(354) = New SqlParameter("@Is33Mar", vm.Is33Mar)
                sqlParameters(355) = New SqlParameter("@Is33April", vm.Is33April)
                sqlParameters(356) = New SqlParameter("@Is33May", vm.Is33May)
                sqlParameters(357) = New SqlParameter("@Is33June", vm.Is33June)
                sqlParameters(358) = New SqlParameter("@Is33July", vm.Is33July)
                sqlParameters(359) = New SqlParameter("@Is33Aug", vm.Is33Aug)
                sqlParameters(360) = New SqlParameter("@Is33Sep", vm.Is33Sep)
                sqlParameters(361) = New SqlParameter("@Is33Oct", vm.Is33Oct)
                sqlParameters(362) = New SqlParameter("@Is33Nov", vm.Is33Nov)
                sqlParameters(363) = New SqlParameter("@Is33Dec", vm.Is33Dec)
                sqlParameters(371) = New SqlParameter("@Is34Jan", vm.Is34Jan)
                sqlParameters(372) = New SqlParameter("@Is34Feb", vm.Is34Feb)
                sqlParameters(373) = New SqlParameter("@Is34Mar", vm.Is34Mar)
                sqlParameters(374) = New SqlParameter("@Is34April", vm.Is34April)
                sqlParameters(375) = New SqlParameter("@Is34May", vm.Is34May)
                sqlParameters(376) = New SqlParameter("@Is34June", vm.Is34June)
                sqlParameters(377) = New SqlParameter("@Is34July", vm.Is34July)
                sqlParameters(378) = New SqlParameter("@Is34Aug", vm.Is34Aug)
                sqlParameters(379) = New SqlParameter("@Is34Sep", vm.Is34Sep)
                sqlParameters(380) = New SqlParameter("@Is34Oct", vm.Is34Oct)
                sqlParameters(381) = New SqlParameter("@Is34Nov", vm.Is34Nov)
                sqlParameters(382) = New SqlParameter("@Is34Dec", vm.Is34Dec)
                sqlParameters(383) = New SqlParameter("@IsVoid", "False")
                sqlParameters(384) = New SqlParameter("@IsCorrected", "False")
                ' The tax year comes from the software setting, the same year GetExcelData
                ' requires in the workbook title.
                sqlParameters(385) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                sqlParameters(386) = New SqlParameter("@IsFinished", "True")
                sqlParameters(387) = New SqlParameter("@ClientId", clientId)
                ' The same id as RecipientId above, parsed again from Error.
                sqlParameters(388) = New SqlParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                sqlParameters(389) = New SqlParameter("@IsCOVERAGE", vm.IsCOVERAGE)
                sqlParameters(390) = New SqlParameter("@IsPrinted", "False")
                sqlParameters(391) = New SqlParameter("@IsEFIle", "False")
                ' The recipient's own date of birth goes through GetDateTimeStr like the
                ' dependents' dates.
                sqlParameters(392) = New SqlParameter("@RecipientDob", GetDateTimeStr(dr("DOB").ToString()))
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "CreateForm1095B", sqlParameters)
            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Critical + MyMsg.FlagType.OkOnly + MyMsg.FlagType.DefaultButton1, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Turns a date cell into text for the stored procedures and the form model. Empty input gives
    ''' an empty string. Numeric text is read as an Excel date serial with the fraction (the time of
    ''' day) dropped, so 43101.75 and 43101 give the same date. Other text that DateTime.TryParse
    ''' accepts in the current culture is rewritten in its short date pattern, and text it rejects
    ''' is returned unchanged. A number outside the range FromOADate accepts throws to the caller.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim result As DateTime
                If DateTime.TryParse(dtStr, result) Then
                    Return result.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' Builds the form model for one row, keeps it in the vm field for UpdateTaxForm, and returns
    ''' _1095BValidator's messages keyed by field names. Besides reading, it looks up the row's
    ''' recipient key and, on a match, counts that recipient's stored 1095-B forms. That count, and
    ''' rowinExcelCount (the number of earlier sheet rows with the same key), reach the validator as
    ''' ExsitingCount and RowinExcelCount.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow, rowinExcelCount As Integer) As Dictionary(Of String, String)
        Dim dupName As String = String.Empty
        Dim errorDictionary As New Dictionary(Of String, String)
        Dim oneEditVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        With oneEditVm

            Dim editVm = oneEditVm
            ' Row values go in uncapped here, unlike in Modify and Update, so the validator sees
            ' the text as typed.
            editVm.TaxId = drImportedExcel("SSN").ToString()
            editVm.PersonNameFirst = drImportedExcel("FIRST NAME").ToString()
            editVm.PersonNameMiddle = drImportedExcel("MI").ToString()
            editVm.PersonNameLast = drImportedExcel("LAST NAME").ToString()
            editVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
            ' A new AddressInfo replaces the one the view model was built with before any address
            ' field is set.
            editVm.EntityAddress = New AddressInfo()
            editVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS").ToString()
            editVm.EntityAddress.City = drImportedExcel("CITY").ToString()
            editVm.EntityAddress.CountryCode = "US"
            editVm.Phone.Number = drImportedExcel("PHONE").ToString()
            editVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            editVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()

            ' Key for stored recipients: the SSN as typed and the two names, each cut to 41
            ' characters and joined by spaces, or a leading space and the names when SSN is empty.
            If Not String.IsNullOrEmpty(drImportedExcel("SSN").ToString()) Then
                dupName = StringUtil.GetLeft(drImportedExcel("SSN").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("FIRST NAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("LAST NAME").ToString(), 41)
            Else
                dupName = " " & StringUtil.GetLeft(drImportedExcel("FIRST NAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("LAST NAME").ToString(), 41)
            End If

            Dim sqlParameters(2) As SqlParameter
            sqlParameters(0) = New SqlParameter("@FilerId", .ParentFilerVm.Id)
            sqlParameters(1) = New SqlParameter("@Number", dupName)
            Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters)

            Dim rowCount As Integer = dsRecipient.Tables(0).Rows.Count
            ' rowCount first holds the number of matching recipients. It is then replaced by the
            ' number of rows GetFormTypeByRecipient returns for the first match and form type
            ' 1095-B. The id is read from the column named id.
            If rowCount > 0 Then
                Dim RecipientId As String = String.Empty
                RecipientId = dsRecipient.Tables(0).Rows(0)("id").ToString()
                Dim sqlParameters3(2) As SqlParameter
                sqlParameters3(0) = New SqlParameter("@RecipientId", RecipientId)
                sqlParameters3(1) = New SqlParameter("@FormType", "1095-B")
                Dim dsFormtype As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", sqlParameters3)
                rowCount = dsFormtype.Tables(0).Rows.Count
            Else
                ' No recipient matched the key. This branch is not read-only: when
                ' GetRecipientEntityIdByTaxId finds an entity by encrypted SSN and capped
                ' names, UpdateRecipient is called, while validation is still running, with
                ' the key PrepareData finds it by (encrypted SSN, first and last name) as
                ' FullName.
                Dim sqlParameters1(5) As SqlParameter
                ' The SSN is encrypted for this lookup, so stored tax ids are matched in that
                ' form. The names are cut to 41 characters as in the key.
                sqlParameters1(0) = New SqlParameter("@TaxId", LanraNix.Utilities.DataEncryption.Encrypt(drImportedExcel("SSN").ToString()))
                sqlParameters1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRST NAME").ToString(), 41))
                sqlParameters1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LAST NAME").ToString(), 41))
                sqlParameters1(3) = New SqlParameter("@CompanyName", "")
                sqlParameters1(4) = New SqlParameter("@FilerId", .ParentFilerVm.Id)
                Dim dsEntityId As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParameters1)
                ' If no entity is found, or UpdateRecipient returns no row, rowCount keeps the 0
                ' from the first lookup, so the row counts as having no stored forms. Otherwise
                ' the first column of UpdateRecipient's first row is used as the recipient id for
                ' the form count.
                If dsEntityId.Tables(0).Rows.Count > 0 Then
                    Dim sqlParameters2(2) As SqlParameter
                    sqlParameters2(0) = New SqlParameter("@RecipientEntityId", dsEntityId.Tables(0).Rows(0)(0))
                    sqlParameters2(1) = New SqlParameter("@FullName", LanraNix.Utilities.DataEncryption.Encrypt(drImportedExcel("SSN").ToString()) & " " & StringUtil.GetLeft(drImportedExcel("FIRST NAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("LAST NAME").ToString(), 41))
                    Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParameters2).Tables(0)
                    If dt.Rows.Count > 0 Then
                        Dim sqlParameters3(2) As SqlParameter
                        sqlParameters3(0) = New SqlParameter("@RecipientId", dt.Rows(0)(0))
                        sqlParameters3(1) = New SqlParameter("@FormType", "1095-B")
                        Dim dsFormtype As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", sqlParameters3)
                        rowCount = dsFormtype.Tables(0).Rows.Count
                    End If
                End If
            End If


            ' The form model wraps the filled RecipientVM and then takes the row's own fields,
            ' each cut to 14 characters.
            vm = New IrsForm1095BVM(editVm)
            ' A numeric Excel serial reaches the validator as date text through GetDateTimeStr.
            vm.RecipientDob = GetDateTimeStr(drImportedExcel("DOB").ToString())
            vm.OriginCoverage = StringUtil.GetLeft(drImportedExcel("POLICY_ORIGIN").ToString(), 14).ToUpper()
            vm.EmployerName = StringUtil.GetLeft(drImportedExcel("EMPLOYERNAME").ToString(), 14)
            vm.EmployerEin = StringUtil.GetLeft(drImportedExcel("EMPLOYER_EIN").ToString(), 14)
            vm.EmployerStreet = StringUtil.GetLeft(drImportedExcel("EMPLOYER_ADDR").ToString(), 14)
            vm.EmployerCity = StringUtil.GetLeft(drImportedExcel("EMPLOYER_CITY").ToString(), 14)
            vm.EmployerState = StringUtil.GetLeft(drImportedExcel("EMPLOYER_STATE").ToString(), 14)
            ' EmployerPostal carries the US| prefix when a postal code is present, while Postal
            ' holds the bare value: 12345 gives US|12345 and 12345.
            vm.EmployerPostal = IIf(String.IsNullOrEmpty(StringUtil.GetLeft(drImportedExcel("EMPLOYER_POSTAL").ToString(), 14)), "", ("US|" & StringUtil.GetLeft(drImportedExcel("EMPLOYER_POSTAL").ToString(), 14)))
            vm.Postal = StringUtil.GetLeft(drImportedExcel("EMPLOYER_POSTAL").ToString(), 14)
            vm.Country = "US"
            vm.ExsitingCount = rowCount
            vm.RowinExcelCount = rowinExcelCount

            ' Each list gets six entries, index 0 for coverage row 23 through index 5 for row 28.
            vm.FNameList = New List(Of String)()
            For idx = 0 To 5
                vm.FNameList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "A_a").ToString(), 14))
            Next

            vm.MNameList = New List(Of String)()
            For idx = 0 To 5
                vm.MNameList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "A_b").ToString(), 14))
            Next

            vm.LNameList = New List(Of String)()
            For idx = 0 To 5
                vm.LNameList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "A_c").ToString(), 14))
            Next

            vm.SuffixList = New List(Of String)()
            For idx = 0 To 5
                vm.SuffixList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "A_d").ToString(), 14))
            Next

            vm.SSNList = New List(Of String)()
            For idx = 0 To 5
                vm.SSNList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "B").ToString(), 14))
            Next
            vm.DOBList = New List(Of String)()
            For idx = 0 To 5
                vm.DOBList.Insert(idx, StringUtil.GetLeft(drImportedExcel("PART4_" & (idx + 23) & "C").ToString(), 14))
            Next
            ' BooleanCheck runs again here, on upper-cased values that ValidateExcelData already
            ' replaced with its own output. Boolean.Parse accepts only True or False text, in any
            ' case and with surrounding spaces, and throws otherwise.
            vm.checkAllMonthList = New List(Of Boolean)()
            For idx = 0 To 5
                vm.checkAllMonthList.Insert(idx, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "D").ToString().ToUpper())))
            Next

            ' Six lists of twelve entries, January at index 0 through December at 11. The parsed
            ' Booleans are stored as text, since each inner list is a List(Of String).
            vm.CheckMonthList = New List(Of List(Of String))()

            For idx = 0 To 5
                Dim lstString As New List(Of String)()
                lstString.Insert(0, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_JAN").ToString().ToUpper())))
                lstString.Insert(1, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_FEB").ToString().ToUpper())))
                lstString.Insert(2, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_MAR").ToString().ToUpper())))
                lstString.Insert(3, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_APR").ToString().ToUpper())))
                lstString.Insert(4, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_MAY").ToString().ToUpper())))
                lstString.Insert(5, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_JUNE").ToString().ToUpper())))
                lstString.Insert(6, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_JULY").ToString().ToUpper())))
                lstString.Insert(7, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_AUG").ToString().ToUpper())))
                lstString.Insert(8, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_SEPT").ToString().ToUpper())))
                lstString.Insert(9, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_OCT").ToString().ToUpper())))
                lstString.Insert(10, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_NOV").ToString().ToUpper())))
                lstString.Insert(11, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART4_" & (idx + 23) & "_DEC").ToString().ToUpper())))
                ' Insert at the current count on a list that starts empty acts as Add, so entries
                ' keep loop order.
                vm.CheckMonthList.Insert(idx, lstString)
            Next


        End With

        Dim validate As New _1095BValidator()
        ' An empty dictionary leaves the row's Error empty, which every later step treats as a
        ' valid row.
        Return validate.ValidImport(vm)
    End Function
End Class
