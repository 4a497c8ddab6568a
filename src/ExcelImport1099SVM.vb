' Imports 1099-S rows from an Excel template sheet into recipient records and 1099-S forms for the
' current filer. Option Strict Off allows the late-bound row access and the implicit
' text-to-number conversions used below. GetExcelData reads a temporary copy of the workbook into
' DtImportedExcel, strips the instruction rows and adds bookkeeping columns. ValidateExcelData
' then fills each row's Error column from the form validator and drops blank rows. Error is the
' state the later steps hand on: GetImportErrorData and SaveToErrorExcel keep the failed rows,
' DeleteExcelErrorData marks the rest "1" or "2", Modify or Update may replace "1" with a
' recipient id, and UpdateTaxForm saves one form per row using Error as that id. The calls must
' run in this order because each step reads the Error values the previous one wrote.
Option Strict Off

Imports System.Data.OleDb
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation

''' <summary>
''' DtImportedExcel, DtError, StrErrorResult, _Context, CurrFilerVm, DBConnString and
''' SoftwareTaxYear are not declared in this class. Every method below reads or rewrites that shared
''' state, so one instance carries a single import from reading through saving.
''' </summary>
Public Class ExcelImport1099SVM

    Inherits _BaseExcelImport
#Region "Class Variables"

    Private _VM As FilerVm
    Private _CurrMdiHostVM As MdiHostVM
    Private _CurrRecipientVM As RecipientVM

#End Region
#Region "Properties"

    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _VM = value
        End Set
    End Property
    ''' <summary>
    ''' The value is typed Object but stored in an MdiHostVM field. With Option Strict Off, a value
    ''' of another type fails with InvalidCastException at this assignment. The stored host is
    ''' passed to every RecipientVM built in ValidateFields, Modify and Update, so it must be set
    ''' before those run.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _CurrMdiHostVM = value
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _CurrRecipientVM = value
        End Set
    End Property

    ''' <summary>
    ''' "1099S" is used three ways: as the worksheet name in the OLE DB range query, in the template
    ''' prompt, and as the FileType written to every row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Counts the header row plus the instruction rows at the top of the sheet. It sizes the read
    ''' range in GetExcelData and sets how many rows RemoveImportInstructionRows deletes.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    Protected Property StartCell As String
    ''' <summary>
    ''' Built on each GetExcelData call from the requested record count, so the read range grows
    ''' with the request.
    ''' </summary>
    Protected Property EndCell As String
    Public Shared Property message As String

#End Region


#Region "Public Methods"


    ''' <summary>
    ''' The defaults set here fix the read range. With 9 instruction rows and start cell A1, a
    ''' request for 50 records reads A1:X59.
    ''' </summary>
    Public Sub New(ByVal CurrentFilerVM As FilerVm)
        MyBase.New(CurrentFilerVM)
        NameOfExcelWorksheet = "1099S"
        CountOfInstructionRows = 9 ''to be determined
        FirstRow = "A1:AN1"
        StartCell = "A1"
    End Sub

    Public Function GetCountry(CountryCode As String) As String
        Try
            ' FirstOrDefault returns Nothing when no country has this code. Calling ToString on
            ' that throws, and the Catch turns it, like any query failure, into an empty string,
            ' which ValidateExcelData reads as an unknown code.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
#End Region
#Region "Protected Methods"

    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Returns an empty string on success or a user-facing message otherwise. On success
    ''' ExcelDataTable receives the result of DeleteExtraNum over the trimmed table. The workbook is
    ''' opened twice: first with the Open XML SDK to check its title, then through the ACE OLE DB
    ''' provider to read the cells.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef ExcelDataTable As DataTable) As String
        Dim connString As String
        Dim pathToExcelFile As String

        Try
            '--------------------------------------------code for Excel 2013------------------------------------------------------------
            Dim tempDir As String = "Temp"
            ' The workbook is read from a copy under the application's Temp folder. Every import
            ' reuses the fixed name excel.xlsx, so the original file is never opened by the
            ' provider.
            pathToExcelFile = My.Application.Info.DirectoryPath & "\" & tempDir & "\"


            FileCopy(excelFileLocation, pathToExcelFile + "excel.xlsx")

            pathToExcelFile = pathToExcelFile + "excel.xlsx"
            '-------------------------------------------------------------------------------------------------------------------
            Dim spreadsheetDoc As SpreadsheetDocument

            Try
                ' False opens the package read-only. A file that is not a valid spreadsheet
                ' package ends the import with a message here.
                spreadsheetDoc = SpreadsheetDocument.Open(pathToExcelFile, False)
            Catch ex As Exception

                Return "This Excel file is not a corrrect file."
            End Try

            ' The template is recognised only by its document Title. A missing title and a title
            ' without the expected year text both lead to the template prompt.
            Dim strDocValue As String = spreadsheetDoc.PackageProperties.Title

            If strDocValue IsNot Nothing Then
                ' The package is closed before the provider opens the same file.
                spreadsheetDoc.Close()
                If strDocValue.ToString.Contains("2017") Then

                    EndCell = "X"
                    ' Worked example: CountOfRecordsRequested 50 plus 9 instruction rows gives
                    ' EndCell X59, so columns A to X of rows 1 to 59 are read.
                    EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)
                    ' HDR=YES makes the first row of the range supply the column names that all
                    ' later code indexes by, such as rfin, rname1 and CountryCode.
                    connString = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", pathToExcelFile)

                    'Create the connection object
                    Dim oleDbConn As OleDbConnection = New OleDbConnection(connString)

                    ' A zero count would make the range end on the instruction rows alone (X9).
                    ' The method therefore returns a prompt before any sheet is read.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    'Get the Worsheet to be imported eg. Sheet 1
                    Dim connFilter As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Dim dataAdapter As OleDbDataAdapter

                    Try
                        dataAdapter = New OleDbDataAdapter(connFilter, oleDbConn)
                        ' The shared table is cleared so rows from an earlier import do not mix
                        ' in. Fill opens and closes the connection itself, and a missing sheet or
                        ' range is reported as the wrong template.
                        DtImportedExcel.Clear()
                        dataAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try

                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' Order matters: the instruction rows go first so that the added columns and
                    ' DeleteExtraNum see only data rows. Their returned messages are not checked
                    ' here.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    ExcelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The temporary copy is deleted only once its rows are held in memory.
                    Kill(pathToExcelFile)

                Else
                    Return "Please get the template and try again."
                End If
            Else
                spreadsheetDoc.Close()
                Return "Please get the template and try again."

            End If

        Catch ex As OleDbException
            ' Only this one OleDbException code is reported as the workbook being open elsewhere.
            ' Other OLE DB errors return their own text, and exceptions of other types from the
            ' copy step are not caught here.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
            End If

        End Try

        ' An empty string is the success signal for this method.
        Return String.Empty
    End Function
    Protected Overrides Function RemoveImportInstructionRows() As String
        ' Fewer rows than CountOfInstructionRows leaves nothing to strip. The method then returns
        ' a message and removes nothing.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If
        ' With CountOfInstructionRows 9 this removes indices 7 down to 0, eight rows; the ninth
        ' line is the header row that HDR=YES already used. Removing from the highest index down
        ' keeps the lower indices valid while rows shift.
        For i = CInt(CountOfInstructionRows) - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        ' Testing for Error makes repeated calls harmless. Adding a column name that already
        ' exists would throw.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only added column typed Integer; ValidateExcelData fills it from
            ' CurrFilerVm.Id. The other bookkeeping columns hold text flags such as "False".
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        ' The columns mirror what GetImportErrorData copies per failed row and what
        ' SaveToErrorExcel reads back. The guard prevents duplicate columns on a second import.
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rfin", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "LastName", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "CompanyName", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rcity", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rstate", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rzip", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' This removes every 1099-S form of the current filer. Any failure is passed on to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim param(2) As SqlClient.SqlParameter
            param(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099S")
            param(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", param)
        Catch ex As Exception
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Runs per row in three passes: fill Error from validation, drop "Blank" rows, then stamp
    ''' default flags on the rows that remain. Success falls through with no Return, so the caller
    ''' gets Nothing; a failure returns the exception message.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef ExcelDataTable As DataTable) As String
        ' i is declared outside the loops so the Catch knows which row was being processed when
        ' the exception was thrown.
        Dim i As Integer = 0
        Try


            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is reset for every row, so one row's messages never carry into
                ' the next.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' A blank country defaults to "US", which makes ValidateFields and Modify use the
                ' rstate and rzip columns.
                If DtImportedExcel.Rows(i).Item("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(i).Item("CountryCode") = "US"
                Else
                    ' A blank country becomes "US". Any other value is kept when GetCountry
                    ' finds a country for that code, or is replaced by an empty string when no
                    ' code matches. Modify then takes the domestic state and zip columns only when
                    ' this cell reads "us" in any case.
                    If GetCountry(DtImportedExcel.Rows(i).Item("CountryCode").ToString()) = String.Empty Then
                        DtImportedExcel.Rows(i).Item("CountryCode") = String.Empty
                    End If
                End If

                ' The two checkbox columns are uppercased and passed through
                ' ExcelUtil.BooleanCheck in place. ValidateFields, and later UpdateTaxForm,
                ' therefore read the normalized text.
                Dim strValue = DtImportedExcel.Rows(i).Item("f4_bit").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("f4_bit") = ExcelUtil.BooleanCheck(strValue)

                strValue = DtImportedExcel.Rows(i).Item("f5_bit").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("f5_bit") = ExcelUtil.BooleanCheck(strValue)

                ' Each key carries, after its first "|", a comma list of the columns the message
                ' concerns. A key without "|" throws at the split below and ends validation in the
                ' Catch.
                Dim validations As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))


                For Each item As KeyValuePair(Of String, String) In validations

                    ' Worked example: a key "x|rfin,rname1" with both columns present appends the
                    ' same message twice. Column names not in the table are skipped.
                    Dim arrColumn() As String = item.Key.Split("|")(1).Split(",")
                    For Each strCol As String In arrColumn
                        If DtImportedExcel.Columns.Contains(strCol) Then
                            StrValidationResult = item.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The whole accumulated text is written each time, so after the loops
                            ' Error holds "Error |" followed by every message and a "|" after
                            ' each. A row with no messages keeps an empty Error.
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If
                    Next


                Next

                ' Only a row that passed validation and has all three name fields empty is tagged
                ' "Blank". A blank row that did produce validation messages keeps them instead.
                If DtImportedExcel.Rows(i).Item("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("LastName").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("CompanyName").ToString = String.Empty Then
                    If DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                        DtImportedExcel.Rows(i).Item("Error") = "Blank"
                        DtImportedExcel.Rows(i).Item("rfin") = "Blank"
                        DtImportedExcel.Rows(i).Item("rname1") = "Name_Missing"
                        DtImportedExcel.Rows(i).Item("CompanyName") = "Name_Missing"
                    End If

                End If
            Next

            System.Threading.Thread.Sleep(100)

            ' Blank rows are removed from the highest index down so that removals do not skip
            ' rows.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i).Item("Error").ToString = CType("Blank", String) Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' ClientId "1" is one of the two values Modify and Update require before they touch a
            ' row. FilerId ties each row, including failed ones copied to DtError, to the current
            ' filer.
            For i = 0 To DtImportedExcel.Rows.Count - 1

                DtImportedExcel.Rows(i).Item("IsVoid") = "False"
                DtImportedExcel.Rows(i).Item("IsCorrected") = "False"
                DtImportedExcel.Rows(i).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(i).Item("IsPrinted") = "False"
                DtImportedExcel.Rows(i).Item("ClientId") = "1"
                DtImportedExcel.Rows(i).Item("IsEfile") = "False"
                DtImportedExcel.Rows(i).Item("IsFinished") = "True"  ' From excel files, we assume form is complete
                DtImportedExcel.Rows(i).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i).Item("FileType") = NameOfExcelWorksheet

            Next

            ' Only DefaultView is sorted. The loops in the other methods walk
            ' DtImportedExcel.Rows, whose order does not change.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"

            System.Threading.Thread.Sleep(100)
            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            Dim sMsg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Excel Data Validation", MyMsg.FlagType.vbOKOnlyDefaultButton, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For row As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            ' Only the failure path returns text, so the caller tells failure from success by a
            ' non-Nothing result.
            Return sMsg
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds DtError from scratch on each call, taking only rows whose Error begins with
    ''' "Error". Failures show a message box, and the method returns an empty string either way.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef ExcelErrorTable As DataTable) As String
        Try
            DtError.Clear()

            Dim drError As DataRow
            Dim StrErrorValue As String
            drError = DtError.NewRow()

            For i = 0 To DtImportedExcel.Rows.Count - 1
                StrErrorValue = String.Empty
                StrErrorValue = DtImportedExcel.Rows(i)("Error").ToString()
                ' Substring(0, 5) needs at least five characters. This must run after
                ' ValidateExcelData and before DeleteExcelErrorData, which rewrites Error to "1"
                ' or "2"; such values would throw here and end in the message box.
                If StrErrorValue.Length > 0 AndAlso StrErrorValue.Substring(0, 5) = "Error" Then
                    drError = DtError.NewRow()
                    drError("FilerId") = DtImportedExcel.Rows(i).Item("FilerId")
                    drError.Item("rfin") = DtImportedExcel.Rows(i).Item("rfin").ToString()
                    drError.Item("rname1") = DtImportedExcel.Rows(i).Item("rname1").ToString()
                    drError.Item("LastName") = DtImportedExcel.Rows(i).Item("LastName").ToString()
                    drError.Item("CompanyName") = DtImportedExcel.Rows(i).Item("CompanyName").ToString()
                    drError.Item("raddress1") = DtImportedExcel.Rows(i).Item("raddress1").ToString()
                    drError.Item("raddress2") = DtImportedExcel.Rows(i).Item("raddress2").ToString()
                    drError.Item("rcity") = DtImportedExcel.Rows(i).Item("rcity").ToString()
                    drError.Item("rstate") = DtImportedExcel.Rows(i).Item("rstate").ToString()
                    drError.Item("rzip") = DtImportedExcel.Rows(i).Item("rzip").ToString()
                    drError.Item("FileType") = DtImportedExcel.Rows(i).Item("FileType").ToString()
                    drError.Item("Error") = DtImportedExcel.Rows(i).Item("Error").ToString()
                    DtError.Rows.Add(drError)
                End If
            Next
            ' DtError is a reference type, so the caller's table and DtError are the same object.
            ' SaveToErrorExcel reads DtError directly.
            ExcelErrorTable = DtError

            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            Dim sMsg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Excel Data Error", MyMsg.FlagType.vbOKOnlyDefaultButton, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row that has an Error value, so only rows that passed validation remain, and
    ''' marks them "1". A row whose recipient key already exists for the filer is then marked "2",
    ''' so Modify and Update skip it. There is no Return, so the result is Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef ExcelDataTable As DataTable) As String
        Dim StrTaxId As String = String.Empty
        Dim StrFirstName As String = String.Empty
        Dim StrLastName As String = String.Empty
        Dim StrEntityName As String = String.Empty
        Dim strFullName As String = String.Empty

        ' Rows are removed from the highest index down. This step runs outside the Try, so a
        ' failure here reaches the caller.
        For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i).Item("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        For i = 0 To DtImportedExcel.Rows.Count - 1
            ' "1" marks a row as not yet matched to a stored recipient.
            DtImportedExcel.Rows(i).Item("Error") = "1"
        Next
        StrTaxId = String.Empty
        StrFirstName = String.Empty
        StrLastName = String.Empty
        StrEntityName = String.Empty
        strFullName = String.Empty
        Try
            For data = 0 To DtImportedExcel.Rows.Count - 1
                StrTaxId = DtImportedExcel.Rows(data).Item("rfin").ToString()
                StrFirstName = DtImportedExcel.Rows(data).Item("rname1").ToString()
                StrLastName = DtImportedExcel.Rows(data).Item("LastName").ToString()
                StrEntityName = DtImportedExcel.Rows(data).Item("CompanyName").ToString()
                ' The key is rfin, rname1, LastName and CompanyName joined by spaces and trimmed
                ' at both ends. Example: "T", "F", "L" and an empty company give "T F L"; an empty
                ' first name leaves a double space inside, as in "T  L".
                strFullName = StrTaxId + " " + StrFirstName + " " + StrLastName + " " + StrEntityName
                strFullName = strFullName.Trim()
                Dim param(2) As SqlClient.SqlParameter

                param(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlClient.SqlParameter("@Number", strFullName)
                Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                Dim dt As DataTable = ds.Tables(0)

                ' Any result row counts as a match. The recipient id it returns is not kept here.
                If dt.Rows.Count > 0 Then

                    DtImportedExcel.Rows(data).Item("Error") = "2"

                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the filer's stored error rows with the contents of DtError, so GetImportErrorData
    ''' must have run first. Errors while adding rows show a message box; the earlier delete sits
    ''' outside the Try.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef ExcelDataTable As DataTable) As String
        'remove existing Errors from table before adding new ones
        Dim query = From x In _Context.ErrorExcels
                    Where x.FilerId = CurrFilerVm.Id

        If query IsNot Nothing Then
            ' The delete is saved before any new row is added, so a failure while adding leaves
            ' the filer with only the rows saved so far.
            _Context.ErrorExcels.RemoveRange(query)
            _Context.SaveChanges()
        End If

        Try
            Dim reconError As ErrorExcel
            Dim iRowIndex As Integer = 0
            ' Rows are written from last to first, so RecordCountPerFiler numbers them in reverse.
            ' With three error rows, DtError index 2 gets 1 and index 0 gets 3.
            For ROW = DtError.Rows.Count - 1 To 0 Step -1
                iRowIndex = iRowIndex + 1
                reconError = New ErrorExcel()
                reconError.FilerId = CurrFilerVm.Id.ToString()
                reconError.RecordCountPerFiler = iRowIndex
                reconError.TaxId = DtError.Rows(ROW).Item("rfin").ToString()
                reconError.FirstName = DtError.Rows(ROW).Item("rname1").ToString()
                reconError.LastName = DtError.Rows(ROW).Item("LastName").ToString()
                reconError.CompanyName = DtError.Rows(ROW).Item("CompanyName").ToString()
                reconError.Address1 = DtError.Rows(ROW).Item("raddress1").ToString()
                reconError.Address2 = DtError.Rows(ROW).Item("raddress2").ToString()
                reconError.City = DtError.Rows(ROW).Item("rcity").ToString()
                reconError.State = DtError.Rows(ROW).Item("rstate").ToString()
                reconError.Zip = DtError.Rows(ROW).Item("rzip").ToString()
                reconError.FileType = DtError.Rows(ROW).Item("FileType").ToString()
                reconError.ValidationError = DtError.Rows(ROW).Item("Error").ToString()
                _Context.ErrorExcels.Add(reconError)

                ' Changes are saved after each added row rather than once at the end.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If

            Next
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Creates or updates a recipient for each row marked "1" with ClientId "1". When a stored
    ''' recipient is matched, it writes that recipient's id into Error for UpdateTaxForm. It returns
    ''' the error dictionary only after an exception; otherwise the result is Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim _StrErrors As New Dictionary(Of String, String)

        Dim CurrRecipientVM As RecipientVM
        Dim taxId As String = String.Empty
        Dim description As String = String.Empty


        Dim strErrorMessage As String
        Try
            Dim iRowIndex As Integer = 0

            For Each itemRow In DtImportedExcel.Rows
                itemRow.ToString().Split("|")
                ' Rows marked "2" by DeleteExcelErrorData, and rows already replaced by an id,
                ' fail this test and are left alone.
                If itemRow("Error") = "1" AndAlso itemRow("ClientId") = "1" Then
                    iRowIndex = 0
                    ' The key uses at most 11 characters of rfin and 41 of each name. For values
                    ' within those lengths it equals the key DeleteExcelErrorData and PrepareData
                    ' build.
                    taxId = StringUtil.GetLeft((itemRow("rfin")), 11)
                    CurrRecipientVM = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)

                    With CurrRecipientVM
                        .EntityName2 = StringUtil.GetLeft((itemRow("CompanyName")), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft((itemRow("raddress1")), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft((itemRow("raddress2")), 41)
                        .EntityAddress.City = StringUtil.GetLeft((itemRow("rcity")), 41)
                        ' CountryCode is cut to 3 characters for storage, and the test below
                        ' lowercases the first 4. "US", "us" and "Us" therefore all select rstate
                        ' and rzip, and any other value selects Province and PostalCode.
                        .EntityAddress.CountryCode = StringUtil.GetLeft((itemRow("CountryCode")), 3)
                        'Defect 1398a code change..The set of logic is followed as per the state and country code.
                        'State code is 2 digit and Zipcode is 5 digit

                        If StringUtil.GetLeft((itemRow("CountryCode")), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft((itemRow("rstate")), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft((itemRow("rzip")), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft((itemRow("Province")), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft((itemRow("PostalCode")), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft((itemRow("rphone")), 16)
                        .TaxId = StringUtil.GetLeft((itemRow("rfin")), 12)
                        .PersonNameLast = StringUtil.GetLeft((itemRow("LastName")), 41)
                        .PersonNameFirst = StringUtil.GetLeft((itemRow("rname1")), 41)
                        .PersonNameMiddle = StringUtil.GetLeft((itemRow("MiddleName")), 2)
                        .PersonNameSuffix = StringUtil.GetLeft((itemRow("Suffix")), 4)

                        ' Stored as the description without trimming. The trimmed copy built below
                        ' is the lookup key, so an empty CompanyName leaves a trailing space here
                        ' only.
                        description = taxId & " " & StringUtil.GetLeft((itemRow("rname1")), 41) & " " & StringUtil.GetLeft((itemRow("LastName")), 41) & _
                                                " " & StringUtil.GetLeft((itemRow("CompanyName")), 41)

                        .Description = description
                    End With

                    description = taxId & " " & StringUtil.GetLeft((itemRow("rname1")), 41) & " " & StringUtil.GetLeft((itemRow("LastName")), 41) & " " & StringUtil.GetLeft((itemRow("CompanyName")), 41)
                    description = description.Trim()

                    Dim param(2) As SqlClient.SqlParameter
                    param(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlClient.SqlParameter("@Number", description)
                    ' Searches the filer's recipients by the trimmed key. On a match, the first
                    ' result column is the recipient id and the second the business entity id.
                    Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                    Dim dt As DataTable = ds.Tables(0)

                    If dt.Rows.Count > 0 Then
                        itemRow("Error") = dt.Rows(0)(0)
                        CurrRecipientVM.Id = dt.Rows(0)(0)
                        CurrRecipientVM.BusinessEntityId = dt.Rows(0)(1)
                        CurrRecipientVM.Update()

                    Else

                        Dim SqlParams(5) As SqlParameter
                        ' The tax id is sent encrypted, so the procedure matches the stored
                        ' encrypted value. The names narrow the match alongside it.
                        SqlParams(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        SqlParams(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft((itemRow("rname1")), 41))
                        SqlParams(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft((itemRow("LastName")), 41))
                        SqlParams(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft((itemRow("CompanyName")), 41))

                        SqlParams(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim DsNew As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", SqlParams)

                        If DsNew.Tables(0).Rows.Count > 0 Then

                            Dim updParam(2) As SqlClient.SqlParameter
                            updParam(0) = New SqlClient.SqlParameter("@RecipientEntityId", DsNew.Tables(0).Rows(0)(0))
                            updParam(1) = New SqlClient.SqlParameter("@FullName", description)
                            ' An entity found by tax id gets its full name set to the new
                            ' description. The first result column then becomes both the row's
                            ' Error value and the recipient id.
                            Dim updDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", updParam)
                            itemRow("Error") = updDs.Tables(0).Rows(0)(0)

                            CurrRecipientVM.Id = updDs.Tables(0).Rows(0)(0)
                            CurrRecipientVM.BusinessEntityId = DsNew.Tables(0).Rows(0)(0)
                        End If
                        ' This runs whether or not an entity was found, so the view model's fields
                        ' are always saved.
                        CurrRecipientVM.Update()
                    End If

                    iRowIndex = iRowIndex + 1

                End If
            Next
            ' One final save covers changes tracked on _Context during the loop.
            _Context.SaveChanges()

            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            strErrorMessage = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(strErrorMessage, "Save Recipient Records", MyMsg.FlagType.vbOKOnlyDefaultButton, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            _StrErrors("Save Recipient Records") = strErrorMessage
        End Try

        ' Without this branch the function ends with no Return and yields Nothing.
        If _StrErrors.Count > 0 Then
            Return _StrErrors
        End If

    End Function

    ''' <summary>
    ''' This works like Modify, and on a key match Error gets the first result column, the
    ''' recipient id.
    ''' </summary>
    Public Overrides Function Update(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim _StrErrors As New Dictionary(Of String, String)

        Dim CurrRecipientVM As RecipientVM
        Dim taxId As String = String.Empty
        Dim description As String = String.Empty

        Dim strErrorMessage As String
        Try
            Dim iRowIndex As Integer = 0

            For Each itemRow In DtImportedExcel.Rows
                itemRow.ToString().Split("|")
                ' Rows are selected as in Modify, by Error "1" with ClientId "1".
                If itemRow("Error") = "1" AndAlso itemRow("ClientId") = "1" Then
                    iRowIndex = 0
                    taxId = StringUtil.GetLeft((itemRow("rfin")), 11)
                    CurrRecipientVM = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)

                    With CurrRecipientVM
                        .EntityName2 = StringUtil.GetLeft((itemRow("CompanyName")), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft((itemRow("raddress1")), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft((itemRow("raddress2")), 41)
                        .EntityAddress.City = StringUtil.GetLeft((itemRow("rcity")), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft((itemRow("CountryCode")), 3)
                        'Defect 1398a code change..The set of logic is followed as per the state and country code.
                        'State code is 2 digit and Zipcode is 5 digit

                        If StringUtil.GetLeft((itemRow("CountryCode")), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft((itemRow("rstate")), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft((itemRow("rzip")), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft((itemRow("Province")), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft((itemRow("PostalCode")), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft((itemRow("rphone")), 16)
                        .TaxId = StringUtil.GetLeft((itemRow("rfin")), 12)
                        .PersonNameLast = StringUtil.GetLeft((itemRow("LastName")), 41)
                        .PersonNameFirst = StringUtil.GetLeft((itemRow("rname1")), 41)
                        .PersonNameMiddle = StringUtil.GetLeft((itemRow("MiddleName")), 2)
                        .PersonNameSuffix = StringUtil.GetLeft((itemRow("Suffix")), 4)

                        ' Unlike Modify, this untrimmed text is also the lookup key below. With an
                        ' empty CompanyName the key "T F L " keeps its trailing space, while the
                        ' trimmed key elsewhere is "T F L".
                        description = taxId & " " & StringUtil.GetLeft((itemRow("rname1")), 41) & " " & StringUtil.GetLeft((itemRow("LastName")), 41) & _
                                                " " & StringUtil.GetLeft((itemRow("CompanyName")), 41)

                        .Description = description
                    End With
                    Dim param(2) As SqlClient.SqlParameter
                    param(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlClient.SqlParameter("@Number", description)

                    ' Same procedure and result layout as in Modify: recipient id first, business
                    ' entity id second.
                    Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                    Dim dt As DataTable = ds.Tables(0)

                    If dt.Rows.Count > 0 Then
                        ' This is the first column, the recipient id, as in Modify.
                        itemRow("Error") = ds.Tables(0).Rows(0)(0)

                        CurrRecipientVM.Id = dt.Rows(0)(0)
                        CurrRecipientVM.BusinessEntityId = dt.Rows(0)(1)
                        CurrRecipientVM.Update()

                    Else

                        Dim SqlParams(5) As SqlParameter
                        SqlParams(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        SqlParams(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft((itemRow("rname1")), 41))
                        SqlParams(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft((itemRow("LastName")), 41))
                        SqlParams(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft((itemRow("CompanyName")), 41))

                        SqlParams(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim DsNew As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", SqlParams)

                        ' No tax-id match leaves Error at "1", so UpdateTaxForm later reads 1 as
                        ' the recipient id for that row.
                        If DsNew.Tables(0).Rows.Count > 0 Then

                            Dim updParam(2) As SqlClient.SqlParameter
                            updParam(0) = New SqlClient.SqlParameter("@RecipientEntityId", DsNew.Tables(0).Rows(0)(0))
                            updParam(1) = New SqlClient.SqlParameter("@FullName", description)
                            Dim updDs As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", updParam)
                            itemRow("Error") = updDs.Tables(0).Rows(0)(0)

                            CurrRecipientVM.Id = updDs.Tables(0).Rows(0)(0)
                            CurrRecipientVM.BusinessEntityId = DsNew.Tables(0).Rows(0)(0)
                        End If
                        CurrRecipientVM.Update()
                    End If

                    iRowIndex = iRowIndex + 1

                End If
            Next
            _Context.SaveChanges()

            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            strErrorMessage = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(strErrorMessage, "Save Recipient Records", MyMsg.FlagType.vbOKOnlyDefaultButton, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            _StrErrors("Save Recipient Records") = strErrorMessage
        End Try
        ' As in Modify, the dictionary is returned only after an exception; otherwise the result
        ' is Nothing.
        If _StrErrors.Count > 0 Then
            Return _StrErrors
        End If

    End Function

    ''' <summary>
    ''' Returns an empty string and saves nothing.
    ''' </summary>
    Public Overrides Function SaveData(ByRef ExcelDataTable As DataTable) As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' For every row, looks up the filer's recipient by the same trimmed key as
    ''' DeleteExcelErrorData. A match overwrites Error with the recipient id that UpdateTaxForm
    ''' reads. Rows without a match keep their Error, and errors show a message box.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim strTaxId As String = String.Empty
            Dim strFirstName As String = String.Empty
            Dim strLastName As String = String.Empty
            Dim strEntityName As String = String.Empty
            Dim strFullName As String = String.Empty


            For data = 0 To DtImportedExcel.Rows.Count - 1
                strTaxId = DtImportedExcel(data).Item("rfin").ToString()
                strFirstName = DtImportedExcel(data).Item("rname1").ToString()
                strLastName = DtImportedExcel(data).Item("LastName").ToString()
                strEntityName = DtImportedExcel(data).Item("CompanyName").ToString()
                ' Example: "T", "F", "" and "C" give "T F  C"; only the outer ends are trimmed.
                strFullName = strTaxId + " " + strFirstName + " " + strLastName + " " + strEntityName
                strFullName = strFullName.Trim()
                Dim param(2) As SqlClient.SqlParameter

                param(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlClient.SqlParameter("@Number", strFullName)
                Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                Dim dt As DataTable = ds.Tables(0)

                ' Only the first result row is used. Its first column is the recipient id.
                If dt.Rows.Count > 0 Then
                    DtImportedExcel(data).Item("Error") = dt.Rows(0)(0)

                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one 1099-S form per remaining row, using Error as the recipient id. The form's
    ''' ClientId is one past that recipient's highest existing ClientId. An exception ends the loop
    ''' after a single message box, and the function returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Try

            For Each itemRow In DtImportedExcel.Rows

                ' Option Strict Off converts the trimmed text implicitly. Text that is not a whole
                ' number throws, which ends processing of the remaining rows.
                Dim iClientId As Integer = Trim(itemRow("Error").ToString)

                ' ClientId is text, so ordering by length and then by text ranks numeric strings
                ' by value. Among "9", "10" and "2", length 2 puts "10" first. A recipient with no
                ' forms yields Nothing.
                Dim clientId = (From form In _Context.IrsFormData1099S
                                Where form.RecipientId = iClientId
                                Order By form.ClientId.Length Descending, form.ClientId Descending
                                Select formClientId = form.ClientId
                                ).Take(1).FirstOrDefault()

                ' clientId is a String from the query, so the numbers assigned here convert back
                ' to text. No form gives "1", and a latest "10" gives "11"; a non-numeric latest
                ' value makes Integer.Parse throw.
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(clientId) + 1
                End If

                itemRow.ToString().Split("|")

                Dim sqlparams(18) As SqlClient.SqlParameter
                sqlparams(1) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft((itemRow("raccountno")), 14))
                sqlparams(2) = New SqlClient.SqlParameter("@ClosingDate", GetDateTimeStr(itemRow("f1_date").ToString()))
                sqlparams(3) = New SqlClient.SqlParameter("@AmtGrossProceeds", StringUtil.GetLeft((itemRow("f2")), 14))

                sqlparams(4) = New SqlClient.SqlParameter("@Description1", StringUtil.GetLeft((itemRow("f3_Line1")), 39))
                sqlparams(5) = New SqlClient.SqlParameter("@Description2", StringUtil.GetLeft((itemRow("f3_Line2")), 39))
                sqlparams(6) = New SqlClient.SqlParameter("@Description3", StringUtil.GetLeft((itemRow("f3_Line3")), 39))
                ' An empty value is sent as "False"; any other value is uppercased and cut to 5
                ' characters. "FALSE" therefore still fits whole.
                sqlparams(7) = New SqlClient.SqlParameter("@IsServices", StringUtil.GetLeft(If(UCase(itemRow("f4_bit").ToString) = "", "False", UCase(itemRow("f4_bit").ToString)), 5))
                sqlparams(8) = New SqlClient.SqlParameter("@IsForeigner", StringUtil.GetLeft(If(UCase(itemRow("f5_bit").ToString) = "", "False", UCase(itemRow("f5_bit").ToString)), 5))
                sqlparams(9) = New SqlClient.SqlParameter("@AmtRealEstateTax", StringUtil.GetLeft((itemRow("f6")), 14))

                sqlparams(10) = New SqlClient.SqlParameter("@IsEFIle", "False")
                sqlparams(11) = New SqlClient.SqlParameter("@IsCorrected", "False")
                ' The year comes from SoftwareTaxYear. The TaxYear column that ValidateExcelData
                ' fills is not read here.
                sqlparams(12) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
                sqlparams(13) = New SqlClient.SqlParameter("@IsFinished", "True")    ' From excel files, we assume form is complete
                sqlparams(14) = New SqlClient.SqlParameter("@ClientId", clientId)

                ' The same Error text as iClientId, so the form is tied to the id that Modify,
                ' Update or PrepareData wrote.
                sqlparams(15) = New SqlClient.SqlParameter("@RecipientId", CInt(Trim(itemRow("Error").ToString)))
                sqlparams(16) = New SqlClient.SqlParameter("@IsVoid", "False")           ' From excel files, we assume form is not voided
                sqlparams(17) = New SqlClient.SqlParameter("@IsPrinted", "False")
                sqlparams(18) = New SqlClient.SqlParameter("@IsEdit", "False")         ' Record added while importing the data, not have to be edited := false


                ' Each row is saved by its own call, and no transaction is opened around the loop.
                ' When a later row fails, forms saved for earlier rows remain.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099S", sqlparams)

            Next

        Catch ex As Exception
            Dim sMsg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Save Tax Data", MyMsg.FlagType.vbOKOnlyDefaultButton, MyMsg.DefaultButton.vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try
    End Function
    ''' <summary>
    ''' Turns a cell into date text for both ValidateFields and UpdateTaxForm, so the value
    ''' validated is the value saved. Nothing or empty input gives an empty string.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String

        If Not String.IsNullOrEmpty(dtStr) Then
            ' Numeric text is taken as an OLE Automation day count. Fix drops the fraction, so
            ' "43000.75" and "43000" give the same day, and the resulting Date converts implicitly
            ' to the String result.
            If IsNumeric(dtStr) Then
                Return Date.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            End If

            Dim dtValue As DateTime
            ' Text that parses as a date under the current culture is rewritten in that culture's
            ' short date pattern "d".
            If DateTime.TryParse(dtStr, dtValue) Then
                Return dtValue.ToString("d")
            End If
            ' Unparseable text is returned unchanged, leaving the validator to reject it.
            Return dtStr
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds throwaway recipient and form view models from one row and returns the validator's
    ''' messages. It saves nothing, and most values pass uncut, so length limits are checked on the
    ''' text as entered.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim CurrRecipientVM As RecipientVM
        Dim currForm1099S As IrsForm1099SVM

        ' Uses the host set through SetVmMdiHost, which therefore has to be assigned before
        ' validation.
        CurrRecipientVM = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
        CurrRecipientVM.TaxId = drImportedExcel.Item("rfin").ToString()
        CurrRecipientVM.PersonNameFirst = drImportedExcel.Item("rname1").ToString()
        CurrRecipientVM.PersonNameMiddle = drImportedExcel.Item("MiddleName").ToString()
        CurrRecipientVM.PersonNameLast = drImportedExcel.Item("LastName").ToString()
        CurrRecipientVM.PersonNameSuffix = drImportedExcel.Item("Suffix").ToString()
        CurrRecipientVM.EntityAddress = New AddressInfo()
        CurrRecipientVM.EntityAddress.AddressLine1 = drImportedExcel.Item("raddress1").ToString()
        CurrRecipientVM.EntityAddress.AddressLine2 = drImportedExcel.Item("raddress2").ToString()
        CurrRecipientVM.EntityAddress.City = drImportedExcel.Item("rcity").ToString()
        ' The country is stored as entered. Only an exact uppercase "US" selects rstate and rzip
        ' below, so ValidateExcelData's default of "US" for a blank cell leads here.
        CurrRecipientVM.EntityAddress.CountryCode = drImportedExcel.Item("CountryCode").ToString()
        CurrRecipientVM.EntityName2 = drImportedExcel.Item("CompanyName").ToString()
        CurrRecipientVM.Phone.Number = drImportedExcel.Item("rphone").ToString()

        'Defect 1398a code change..The set of logic is followed as per the state and country code.
        'State code is 2 digit and Zipcode is 5 digit

        If UCase(CurrRecipientVM.EntityAddress.CountryCode) = "US" Then

            CurrRecipientVM.EntityAddress.StateOrProvince = drImportedExcel.Item("rstate").ToString()
            CurrRecipientVM.EntityAddress.PostalCode = drImportedExcel.Item("rzip").ToString()

        Else
            CurrRecipientVM.EntityAddress.StateOrProvince = drImportedExcel.Item("Province").ToString()
            CurrRecipientVM.EntityAddress.PostalCode = drImportedExcel.Item("PostalCode").ToString()
        End If


        ' The form model is built on this recipient so the validator can check both together.
        currForm1099S = New IrsForm1099SVM(CurrRecipientVM)

        ' The same conversion UpdateTaxForm applies before saving.
        currForm1099S.ClosingDate = GetDateTimeStr(drImportedExcel.Item("f1_date").ToString())

        currForm1099S.AmtGrossProceeds = StringUtil.GetLeft(drImportedExcel.Item("f2").ToString(), 14)

        currForm1099S.Description1 = StringUtil.GetLeft(drImportedExcel.Item("f3_Line1").ToString(), 41)
        currForm1099S.Description2 = StringUtil.GetLeft(drImportedExcel.Item("f3_Line2").ToString(), 41)
        currForm1099S.Description3 = StringUtil.GetLeft(drImportedExcel.Item("f3_Line3").ToString(), 41)
        ' Boolean.Parse throws unless BooleanCheck yields text reading True or False. Such a throw
        ' ends ValidateExcelData in its Catch.
        currForm1099S.IsServices = CStr(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel.Item("f4_bit").ToString.ToUpper)))
        currForm1099S.IsForeigner = CStr(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel.Item("f5_bit").ToString.ToUpper)))
        currForm1099S.AmtRealEstateTax = drImportedExcel.Item("f6").ToString()

        Dim Validator As _1099SValidator = New _1099SValidator()

        ' ValidateExcelData reads the text after the first "|" in each key as the columns the
        ' message applies to.
        Return Validator.ValidImport(currForm1099S)

    End Function

#End Region


End Class
