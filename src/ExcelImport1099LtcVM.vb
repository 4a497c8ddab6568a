' Imports a 1099-LTC worksheet from an Excel workbook into a DataTable, checks each row, records
' the rows that fail, and then matches or creates recipients and stores one form per row through
' stored procedures. The working rows live in DtImportedExcel and the failures in DtError. The
' Error column of DtImportedExcel carries each row's state from step to step: it is empty after
' reading, holds an "Error |" message after failed validation, holds "1" or "2" after the
' duplicate check, and finally holds a recipient id. The steps therefore depend on running in
' order: GetExcelData, ValidateExcelData, GetImportErrorData and SaveToErrorExcel,
' DeleteExcelErrorData, then Modify or Update and PrepareData, and UpdateTaxForm last. Recipients
' are matched on a key made of the TIN, first name, last name and NAME2 joined with spaces and
' trimmed, and each method that builds this key has to build it the same way.
Imports System.Data.OleDb

Imports DocumentFormat.OpenXml.Packaging

Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model

Public Class ExcelImport1099LtcVM : Inherits _BaseExcelImport

    Private _vm As FilerVm

    ''' <summary>
    ''' Host view model passed to every RecipientVM built in Modify, Update and ValidateFields, so
    ''' it has to be set through SetVmMdiHost before validation starts.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' Modify and Update each declare a local with this same name, so inside those methods each
    ''' recipient goes into the local and not into this field.
    ''' </summary>
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    Public WriteOnly Property SetVmMdiHost() As Object
        Set(value As Object)
            ' DirectCast raises InvalidCastException when the value is not an MdiHostVM, so a
            ' wrong host object fails here rather than later when a RecipientVM is built.
            _currMdiHostVm = DirectCast(value, MdiHostVM)
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value

        End Set
    End Property

    Protected Overrides Property NameOfExcelWorksheet As Object
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    Protected Property StartCell As String
    Protected Property EndCell As String

    Public Shared Property Message As String

    ''' <summary>
    ''' NameOfExcelWorksheet names the sheet in the OLE DB query, appears in the wrong-template
    ''' message and is copied into every row's FileType. CountOfInstructionRows = 1 stands for the
    ''' header row, and it is added to the requested record count to find the last sheet row to
    ''' read.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099Ltc"
        CountOfInstructionRows = 1
        FirstRow = "A1:AC1"
        StartCell = "A1"
    End Sub

    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Works on a copy in the application's Temp folder. It returns an empty string and sets
    ''' excelDataTable on success, or returns a message for the user. Only OleDbException is caught,
    ''' so any other exception propagates once the Finally block has removed the copy.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim spreadSheetDoc As SpreadsheetDocument
            Dim importTag As String
            Dim SrcConn As OleDbConnection

            Dim tempDirectory As String = "Temp"
            Dim AppPath As String = My.Application.Info.DirectoryPath + "\" + tempDirectory + "\"
            ' The copy always gets the same name, so each import overwrites the previous copy. The
            ' Temp folder must already exist, or FileCopy throws.
            FileCopy(excelFileLocation, AppPath + "excel.xlsx")
            AppPath += "excel.xlsx"

            Try
                ' The Open XML SDK opens the copy read-only only to read the package Title. A file
                ' that is not a valid package fails here and gets the not-a-correct-file message.
                spreadSheetDoc = SpreadsheetDocument.Open(AppPath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            importTag = spreadSheetDoc.PackageProperties.Title
            If importTag IsNot Nothing Then
                ' The document is closed before the OLE DB read so that the SDK no longer holds
                ' the copy open.
                spreadSheetDoc.Close()
                'Check for correct format based on the package table tag
                If importTag.ToString.Contains("2017") Then
                    ' Only templates whose package Title contains the expected year string are
                    ' read. The end cell is column AD at the requested count plus the instruction
                    ' rows. For 50 records EndCell is AD51. With HDR=YES, row 1 supplies the
                    ' column names and rows 2 to 51 give the 50 records.
                    EndCell = "AD"
                    EndCell += CStr(countOfRecordsRequested + CountOfInstructionRows)
                    SrcConn = New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", AppPath))

                    ' A zero count is rejected before any query runs. The connection has been
                    ' created but not opened, so there is nothing to close.
                    If countOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' With the constructor's values and 50 records, this builds SELECT * FROM
                    ' [1099Ltc$A1:AD51].
                    Dim queryStr As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet,
                                                            StartCell, EndCell)

                    Try
                        Dim SrcAdapter As OleDbDataAdapter
                        SrcAdapter = New OleDbDataAdapter(queryStr, SrcConn)
                        ' Clearing first keeps rows from an earlier import on this instance out of
                        ' this one, though the columns stay. Fill opens and closes the connection
                        ' by itself.
                        DtImportedExcel.Clear()
                        SrcAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure of the read, such as a workbook without a sheet of that
                        ' name, is reported as a wrong template.
                        Return "Please choose a " + NameOfExcelWorksheet + " template."

                    End Try

                    'Added in For Bug 4808
                    If DtImportedExcel.Rows.Count = 0 Then
                        ' An empty range means no data rows came back under the header, which is
                        ' treated as a wrong file.
                        Return "This Excel file is not a corrrect file."

                    End If
                    'End Added

                    RemoveImportInstructionRows()
                    ' The columns are added after the fill, so the sheet's own columns come first
                    ' and the Error, ClientId, flag, TaxYear, FilerId and FileType columns follow
                    ' them.
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    ' excelDataTable receives whatever DeleteExtraNum returns for DtImportedExcel.
                    ' The copy is deleted here, and the Finally block checks for it again.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ''Now, remove Excel file from temporary location, so we don't clutter hard disk with copies of that file
                    Kill(AppPath)
                Else
                    Return "Please get the template and try again."
                End If

            Else ' we dont have a tag that we can validate with so we need to do something different.
                spreadSheetDoc.Close()
                Return "Please get the template and try again."
            End If

        Catch oledbExcelFile As OleDbException
            ' This one OLE DB error code gets the close-the-file message. Every other
            ' OleDbException returns its own message text.
            If oledbExcelFile.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If

            Return String.Format("Error in {0} : {1})", "GetExcelData", oledbExcelFile.Message)
        Finally
            'deleting the Temp file created
            Dim tempCopy As String = My.Application.Info.DirectoryPath & "\Temp\excel.xlsx"
            ' Runs on every exit, including the early returns, so the Temp copy is removed on
            ' those paths too. File.Exists covers the case where Kill above has already deleted
            ' it.
            If System.IO.File.Exists(tempCopy) Then
                Kill(tempCopy)
            End If
        End Try
        Return String.Empty
    End Function
    'Returns the code when it is found in the country lookup, otherwise an empty string
    Public Function GetCountry(CountryCode As String) As String
        ' Only whether the lookup succeeds matters, because the input code itself is what comes
        ' back. When no row matches, FirstOrDefault yields Nothing, ToString raises
        ' NullReferenceException and the Catch returns an empty string. So "CA" stays "CA" when
        ' lkupCountries holds it, while an unknown "ZZ" becomes "".
        Try
            Me._Context.lkupCountries.
                   Where(Function(form) form.Code = CountryCode).
                   Select(Function(form) form.Name).FirstOrDefault.ToString()
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    'Grtting Rid of extra rows in Excel
    Protected Overrides Function RemoveImportInstructionRows() As String
        'This function should remove the number of instruction rows in the top of the excel template
        If (DtImportedExcel Is Nothing) OrElse (DtImportedExcel.Rows.Count < CountOfInstructionRows) Then
            ' A missing table, or one with fewer rows than instruction rows, returns a message and
            ' nothing is removed.
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        ' Removes rows from index CountOfInstructionRows - 2 down to 0, working backwards so that
        ' each RemoveAt leaves the lower indices in place. With CountOfInstructionRows = 1 the
        ' range runs from -1 to 0 and removes no row, because HDR=YES has already turned the
        ' single header row into column names.
        For I As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(I)
        Next I
        Return String.Empty
    End Function
    'Adding Fields to the Data table here
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' The Error-column check makes repeat calls add nothing. This matters because Clear in
        ' GetExcelData keeps the columns between imports. FilerId is the only integer column; the
        ' others hold flags and values as strings.
        If Not DtImportedExcel.Columns.Contains("Error") Then

            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    'Creating Error table here
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        ' The same guard keeps repeat calls from adding duplicate columns. These are the columns
        ' that GetImportErrorData fills and SaveToErrorExcel reads back.
        If Not DtError.Columns.Contains("Error") Then

            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "TIN", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "NAME2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "CITY", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "STATE", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ZIP", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    'Deleting Data only from current Filer and current form table here
    Public Overrides Sub DeleteData()
        Try
            ' Removes every 1099-LTC form already stored for this filer. Failures are passed on to
            ' the caller.
            Dim spFormData(2) As SqlClient.SqlParameter
            spFormData(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099LTC")
            spFormData(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", spFormData)
        Catch ex As Exception
            Throw
        End Try

    End Sub
    'Validating here
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' RowIndex is declared outside the Try so that the Catch knows which row failed and can
        ' mark that row and every later one.
        Dim RowIndex As Integer = 0
        Try

            ' The last index is fixed before the loop; this pass only changes values and never
            ' adds or removes rows.
            Dim LastRowIndex As Integer = DtImportedExcel.Rows.Count - 1

            While (RowIndex <= LastRowIndex)
                ' Each row starts a fresh message with the "Error |" prefix. The text is written
                ' to the row only when at least one validation error applies, so a row that passes
                ' keeps an empty Error.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' Error Empty
                If DtImportedExcel.Rows(RowIndex)("COUNTRYCODE").ToString() = String.Empty Then
                    ' An empty country becomes US. Any other code is kept when GetCountry finds it
                    ' and blanked when it doesn't. A blank code then takes the non-US branch in
                    ' ValidateFields, which reads PROVINCE and POSTALCODE.
                    DtImportedExcel.Rows(RowIndex)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(RowIndex)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(RowIndex)("COUNTRYCODE").ToString())
                End If

                ' Validate Fields 
                Dim DictValidationError As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(RowIndex))
                ' Each key's second pipe-separated segment lists comma-separated column names. For
                ' a key such as "x|TIN,FIRSTNAME", both names are columns, so that message is
                ' appended twice and Error is rewritten after each append. A key without "|"
                ' raises IndexOutOfRangeException, which is handled by the Catch below.
                For Each keyValuePairError As KeyValuePair(Of String, String) In DictValidationError
                    Dim arrayValidationFields As String() = keyValuePairError.Key.Split("|"c)(1).Split(","c)
                    For Each strField As String In arrayValidationFields
                        If (DtImportedExcel.Columns.Contains(strField)) Then
                            'set validation error msg
                            StrValidationResult = keyValuePairError.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(RowIndex)("Error") = StrErrorResult
                        End If
                    Next
                Next

                'Added in If all name Columns are blank then mark them all as blank
                If (DtImportedExcel.Rows(RowIndex)("FIRSTNAME").ToString() = String.Empty) AndAlso
                    (DtImportedExcel.Rows(RowIndex)("LASTNAME").ToString() = String.Empty) AndAlso
                    (DtImportedExcel.Rows(RowIndex)("NAME2").ToString() = String.Empty) AndAlso
                    (DtImportedExcel.Rows(RowIndex)("Error").ToString() = String.Empty) Then

                    ' The Error test means a nameless row counts as blank only if it also passed
                    ' validation; a nameless row that failed keeps its message. Blank rows get
                    ' placeholder TIN and names and are dropped by the next loop.
                    DtImportedExcel.Rows(RowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(RowIndex)("TIN") = "Blank"
                    DtImportedExcel.Rows(RowIndex)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(RowIndex)("NAME2") = "Name_Missing"
                End If

                RowIndex = RowIndex + 1
            End While

            Threading.Thread.Sleep(100)

            'Added to delete Blank Rows
            RowIndex = DtImportedExcel.Rows.Count - 1
            ' Walks from the last row upward so that RemoveAt does not shift rows that are still
            ' to be checked.
            While (RowIndex >= 0)
                If DtImportedExcel.Rows(RowIndex)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(RowIndex)
                End If
                RowIndex -= 1
            End While
            'End Added


            'Added to mark any rows imported
            Dim LastMarkedRowIndex As Integer = DtImportedExcel.Rows.Count - 1
            ' Every remaining row gets the same fixed flags and tax year, ClientId "1", the
            ' current filer id, and the sheet name as FileType. Modify and Update later select
            ' rows by ClientId "1".
            RowIndex = 0
            While (RowIndex <= LastMarkedRowIndex)

                DtImportedExcel.Rows(RowIndex)("IsVoid") = "False"
                DtImportedExcel.Rows(RowIndex)("IsCorrected") = "False"

                DtImportedExcel.Rows(RowIndex)("TaxYear") = "2017"
                DtImportedExcel.Rows(RowIndex)("IsPrinted") = "False"
                DtImportedExcel.Rows(RowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(RowIndex)("IsEfile") = "False"
                DtImportedExcel.Rows(RowIndex)("IsFinished") = "True"
                DtImportedExcel.Rows(RowIndex)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(RowIndex)("FileType") = NameOfExcelWorksheet

                RowIndex += 1
            End While
            'End Added

            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

            ' The DefaultView sort set above orders only the view. The Rows collection, which
            ' every later method walks by index, keeps sheet order.
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' The exception is shown to the user first, and then the rows from the failing one
            ' onward are marked.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = RowIndex To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try

        ' Returns Nothing on success. Validation errors stay in the Error column, and exceptions are
        ' shown in a message box and their message returned.
        Return Nothing
    End Function
    'Getting the Error from Error Datatable and then deleting data to bring in only error records
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        ' Copies each row whose Error begins with "Error" into DtError, which is cleared first so
        ' that repeat calls don't stack results. excelErrorTable ends up referring to DtError
        ' itself. Rows that passed validation have an empty Error and are skipped by the length
        ' test.
        Try
            DtError.Clear()
            Dim DrRecord As DataRow
            Dim ErrorString As String
            DrRecord = DtError.NewRow()
            For RowIndex As Integer = 0 To DtImportedExcel.Rows.Count - 1

                ErrorString = String.Empty
                'Added HERE
                ErrorString = DtImportedExcel.Rows(RowIndex)("Error").ToString
                If ErrorString.Length > 0 Then
                    ' Substring(0, 5) needs at least five characters. After ValidateExcelData
                    ' every non-empty Error starts with "Error |". After DeleteExcelErrorData,
                    ' values such as "1" are shorter and raise ArgumentOutOfRangeException, so
                    ' this method has to run before that one.
                    If ErrorString.Substring(0, 5) = "Error" Then
                        'End Added HERE
                        DrRecord = DtError.NewRow()

                        DrRecord("FilerId") = DtImportedExcel.Rows(RowIndex)("FilerId")
                        DrRecord("TIN") = DtImportedExcel.Rows(RowIndex)("TIN").ToString()
                        DrRecord("FIRSTNAME") = DtImportedExcel.Rows(RowIndex)("FIRSTNAME").ToString()
                        DrRecord("NAME2") = DtImportedExcel.Rows(RowIndex)("NAME2").ToString()
                        DrRecord("LASTNAME") = DtImportedExcel.Rows(RowIndex)("LASTNAME").ToString()
                        DrRecord("ADDRESS1") = DtImportedExcel.Rows(RowIndex)("ADDRESS1").ToString()
                        DrRecord("ADDRESS2") = DtImportedExcel.Rows(RowIndex)("ADDRESS2").ToString()
                        DrRecord("CITY") = DtImportedExcel.Rows(RowIndex)("CITY").ToString()
                        DrRecord("STATE") = DtImportedExcel.Rows(RowIndex)("STATE").ToString()
                        DrRecord("ZIP") = DtImportedExcel.Rows(RowIndex)("ZIP").ToString()
                        DrRecord("FileType") = DtImportedExcel.Rows(RowIndex)("FileType").ToString()
                        DrRecord("Error") = DtImportedExcel.Rows(RowIndex)("Error").ToString()

                        DtError.Rows.Add(DrRecord)
                    End If
                End If
            Next
            excelErrorTable = DtError

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' The message is shown and an empty string is still returned, so the return value is
            ' the same whether or not copying failed.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function
    'Deleting the Error from Excel Datatable here to bring only Non-Error records
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' The first pass runs from the end so that removals don't shift unchecked rows. It drops
        ' every row with any Error text, which after validation means every row that failed.
        For RowIndex As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(RowIndex)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(RowIndex)
            End If
        Next

        ' Every remaining row gets "1", meaning the recipient is not yet known for this filer.
        ' Modify and Update act only on rows that hold "1".
        For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(j)("Error") = "1"
        Next
        Dim TIN As String = String.Empty
        Dim FirstName As String = String.Empty
        Dim LastName As String = String.Empty
        Dim MidName As String = String.Empty
        Dim CompanyName As String = String.Empty
        'Added the below part to get rid of recipients in Excel import that matched in database
        Try
            ' The key joins the uncut TIN, first name, last name and NAME2 with single spaces and
            ' trims only the ends, so empty middle parts leave runs of inner spaces. TIN
            ' "12-3456789" with empty names and NAME2 "Co" gives "12-3456789   Co". A match for
            ' this filer marks the row "2".
            For k As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(k)("TIN").ToString
                FirstName = DtImportedExcel.Rows(k)("FIRSTNAME").ToString
                LastName = DtImportedExcel.Rows(k)("LASTNAME").ToString
                CompanyName = DtImportedExcel.Rows(k)("NAME2").ToString
                Dim fullName As String = TIN + " " + FirstName + " " + LastName + " " + CompanyName
                fullName = fullName.Trim

                Dim spRecipientId(2) As SqlClient.SqlParameter
                spRecipientId(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                spRecipientId(1) = New SqlClient.SqlParameter("@Number", fullName)

                Dim recipientTableResult As DataTable
                ' This lookup must use the same key that Modify and Update build, or a recipient
                ' they saved will not be found here.
                recipientTableResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spRecipientId).Tables(0)

                If recipientTableResult.Rows.Count > 0 Then
                    DtImportedExcel.Rows(k)("Error") = "2"


                End If

            Next

        Catch ex As Exception
            ' A lookup failure is shown in a message box and ends the loop at that row, so later
            ' rows stay at "1".
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function
    'Saving Errors to DB here
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' Old error records for this filer are deleted and saved before the Try, so a failure here
        ' propagates to the caller instead of reaching the message box below.
        _Context.ErrorExcels.RemoveRange(
                                        (From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()

        Try
            ' ErrorCount is the last index. An empty DtError gives -1, and the loop body never
            ' runs.
            Dim ErrorCount As Integer = DtError.Rows.Count - 1
            Dim newcount As Integer = 0
            Dim _ErrorExcel As ErrorExcel

            '........ saving order for the Error records Bug Id: 5065
            For Rowcount = ErrorCount To 0 Step -1
                ' Rows are walked from last to first while newcount counts up. With three error
                ' rows, row 2 is stored as record 1, row 1 as record 2 and row 0 as record 3.
                newcount = newcount + 1

                _ErrorExcel = New ErrorExcel

                ' CInt of Id.ToString converts the filer id through its text, so the id has to
                ' render as an integer.
                _ErrorExcel.FilerId = CInt(CurrFilerVm.Id.ToString)
                _ErrorExcel.RecordCountPerFiler = newcount
                _ErrorExcel.TaxId = DtError.Rows(Rowcount)("TIN").ToString
                _ErrorExcel.FirstName = DtError.Rows(Rowcount)("FIRSTNAME").ToString
                _ErrorExcel.LastName = DtError.Rows(Rowcount)("LASTNAME").ToString
                _ErrorExcel.CompanyName = DtError.Rows(Rowcount)("NAME2").ToString
                _ErrorExcel.Address1 = DtError.Rows(Rowcount)("ADDRESS1").ToString()
                _ErrorExcel.Address2 = DtError.Rows(Rowcount)("ADDRESS2").ToString
                _ErrorExcel.City = DtError.Rows(Rowcount)("CITY").ToString
                _ErrorExcel.State = DtError.Rows(Rowcount)("STATE").ToString
                _ErrorExcel.Zip = DtError.Rows(Rowcount)("ZIP").ToString
                _ErrorExcel.FileType = DtError.Rows(Rowcount)("FileType").ToString
                _ErrorExcel.ValidationError = DtError.Rows(Rowcount)("Error").ToString

                _Context.ErrorExcels.Add(_ErrorExcel)
                ' Each record is saved as soon as it is added. An exception partway through keeps
                ' the records saved so far, while the old records are already gone.
                If _Context.ChangeTracker.HasChanges() Then _Context.SaveChanges()
            Next

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' For each row holding "1" with ClientId "1", builds a RecipientVM from the row with fields
    ''' cut to the widths shown. It then finds or creates the recipient and writes its id into the
    ''' row's Error column for UpdateTaxForm. Nothing is added to dictAllError here, so the method
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim dictAllError As New Dictionary(Of String, String)
        Dim erroMessage As New Dictionary(Of String, String)

        Try
            Dim TIN As String = String.Empty
            Dim FullName As String = String.Empty
            Dim intcounts As Integer = 0
            Dim _currRecipientVm As RecipientVM

            For Each row In DtImportedExcel.Rows
                Dim ErrorCheck = row.ToString.Split("|"c)
                ' For Each leaves row typed as Object, so the column reads and comparisons in this
                ' loop are late-bound.
                If (row("Error") = "1" AndAlso row("ClientId") = "1") Then ' just selecting a valid row
                    intcounts = 0
                    ' The key uses the TIN cut to 11 characters, while TaxId below keeps up to 12.
                    ' A 12-character TIN is therefore stored whole but looked up by its first 11
                    ' characters.
                    TIN = StringUtil.GetLeft(row("TIN"), 11)
                    _currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With _currRecipientVm
                        .EntityName2 = StringUtil.GetLeft(row("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)

                        ' The country decides which cells fill state and postal code. "us" in any
                        ' case uses STATE (3) and ZIP (11); every other code, including a blank
                        ' one, uses PROVINCE (21) and POSTALCODE (16).
                        If (StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us") Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 16)
                        End If


                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(row("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 4)
                        FullName = TIN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41) + " " + StringUtil.GetLeft(row("NAME2"), 41)
                        .Description = FullName


                    End With
                    ' The key is rebuilt and trimmed for the lookup, while Description keeps the
                    ' untrimmed form. It matches the key built in DeleteExcelErrorData and
                    ' PrepareData only when the TIN fits in 11 characters and each name part in
                    ' 41, since those methods use the cells uncut.
                    FullName = TIN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41) + " " + StringUtil.GetLeft(row("NAME2"), 41)
                    FullName = FullName.Trim

                    Dim spRecipientId(2) As SqlClient.SqlParameter
                    spRecipientId(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    spRecipientId(1) = New SqlClient.SqlParameter("@Number", FullName)

                    Dim dsRecipientId As DataTable
                    dsRecipientId = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spRecipientId).Tables(0)

                    ' A key match returns the recipient id in column 0 and the business entity id
                    ' in column 1. The id goes into Error for UpdateTaxForm, and the view model
                    ' updates that recipient.
                    If dsRecipientId.Rows.Count > 0 Then
                        row("Error") = dsRecipientId.Rows(0)(0)
                        _currRecipientVm.Id = dsRecipientId.Rows(0)(0)
                        _currRecipientVm.BusinessEntityId = dsRecipientId.Rows(0)(1)


                        _currRecipientVm.Update()

                    Else

                        Dim spRecipient(5) As SqlClient.SqlParameter
                        ' With no key match, the entity is looked up by the encrypted TIN together
                        ' with the names and the filer. When one is found, UpdateRecipient
                        ' receives the entity id and the key, and its first returned value becomes
                        ' both the row's Error and the recipient id.
                        spRecipient(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        spRecipient(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FirstName"), 41))
                        spRecipient(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        spRecipient(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("NAME2"), 41))
                        spRecipient(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim dsRecipientEntityId As DataSet
                        dsRecipientEntityId = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spRecipient)

                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then

                            Dim spCheckFormHasRecipient(2) As SqlClient.SqlParameter
                            spCheckFormHasRecipient(0) = New SqlClient.SqlParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            spCheckFormHasRecipient(1) = New SqlClient.SqlParameter("@FullName", FullName)
                            Dim ds As DataSet
                            ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", spCheckFormHasRecipient)

                            row("Error") = ds.Tables(0).Rows(0)(0)
                            _currRecipientVm.Id = ds.Tables(0).Rows(0)(0)
                            _currRecipientVm.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)


                        End If

                        ' Update runs whether or not an entity was found. When none was found, Id
                        ' and BusinessEntityId are not set in this method and the row's Error
                        ' stays "1".
                        _currRecipientVm.Update()

                    End If
                    intcounts = intcounts + 1
                End If
            Next

            ' Saves what _Context tracks once, after the loop. Work done through the stored
            ' procedures has already been applied by then.
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            ' A failure on any row ends the loop and shows the message. Earlier rows keep their
            ' ids and later rows stay at "1".
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If dictAllError.Count > 0 Then
            Return dictAllError
        End If

        Return Nothing

    End Function


    ''' <summary>
    ''' Follows the same steps as Modify, so changes to matching or field limits must be made in
    ''' both.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dictAllError As New Dictionary(Of String, String)
        Dim erroMessage As New Dictionary(Of String, String)

        Try
            Dim TIN As String = String.Empty
            Dim FullName As String = String.Empty
            Dim intcounts As Integer = 0
            Dim _currRecipientVm As RecipientVM

            For Each row In DtImportedExcel.Rows
                Dim ErrorCheck = row.ToString.Split("|"c)
                If (row("Error") = "1" AndAlso row("ClientId") = "1") Then ' just selecting a valid row
                    intcounts = 0
                    TIN = StringUtil.GetLeft(row("TIN"), 11)
                    _currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With _currRecipientVm
                        .EntityName2 = StringUtil.GetLeft(row("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)

                        If (StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us") Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 16)
                        End If


                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(row("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 4)
                        FullName = TIN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41) + " " + StringUtil.GetLeft(row("NAME2"), 41)
                        .Description = FullName
                    End With
                    ' Unlike Modify, this trims the FullName built inside the With block instead
                    ' of rebuilding it; both strings come out the same.
                    FullName = FullName.Trim

                    Dim spRecipientId(2) As SqlClient.SqlParameter
                    spRecipientId(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    spRecipientId(1) = New SqlClient.SqlParameter("@Number", FullName)

                    Dim dsRecipientId As DataTable
                    dsRecipientId = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spRecipientId).Tables(0)

                    If dsRecipientId.Rows.Count > 0 Then
                        row("Error") = dsRecipientId.Rows(0)(0)
                        _currRecipientVm.Id = dsRecipientId.Rows(0)(0)
                        _currRecipientVm.BusinessEntityId = dsRecipientId.Rows(0)(1)


                        _currRecipientVm.Update()

                    Else

                        Dim spRecipient(5) As SqlClient.SqlParameter
                        spRecipient(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        spRecipient(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FirstName"), 41))
                        spRecipient(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        spRecipient(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("NAME2"), 41))
                        spRecipient(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim dsRecipientEntityId As DataSet
                        dsRecipientEntityId = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spRecipient)

                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then

                            Dim spCheckFormHasRecipient(2) As SqlClient.SqlParameter
                            spCheckFormHasRecipient(0) = New SqlClient.SqlParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            spCheckFormHasRecipient(1) = New SqlClient.SqlParameter("@FullName", FullName)
                            Dim ds As DataSet
                            ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", spCheckFormHasRecipient)

                            row("Error") = ds.Tables(0).Rows(0)(0)
                            _currRecipientVm.Id = ds.Tables(0).Rows(0)(0)
                            _currRecipientVm.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)


                        End If

                        _currRecipientVm.Update()

                    End If
                    intcounts = intcounts + 1
                End If
            Next

            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If dictAllError.Count > 0 Then
            Return dictAllError
        End If

        Return Nothing
    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function
    Public Overrides Sub PrepareData()
        Try

            Dim TIN As String = String.Empty
            Dim FirstName As String = String.Empty
            Dim LastName As String = String.Empty
            Dim MidName As String = String.Empty
            Dim CompanyName As String = String.Empty
            Dim FullName As String = String.Empty
            'Bug Fix: 3198
            For k As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' Builds the same trimmed key from the uncut cells. For each row whose recipient
                ' already exists for this filer, Error is replaced with that recipient's id from
                ' column 0. Rows without a match keep their current value.
                TIN = DtImportedExcel.Rows(k)("TIN").ToString
                FirstName = DtImportedExcel.Rows(k)("FIRSTNAME").ToString
                LastName = DtImportedExcel.Rows(k)("LASTNAME").ToString
                CompanyName = DtImportedExcel.Rows(k)("NAME2").ToString
                FullName = TIN + " " + FirstName + " " + LastName + " " + CompanyName
                FullName = FullName.Trim

                Dim spRecipientId(2) As SqlClient.SqlParameter
                spRecipientId(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                spRecipientId(1) = New SqlClient.SqlParameter("@Number", FullName)

                Dim recipientTableResult As DataTable
                recipientTableResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spRecipientId).Tables(0)

                If recipientTableResult.Rows.Count > 0 Then
                    DtImportedExcel.Rows(k)("Error") = recipientTableResult.Rows(0)(0)
                End If
            Next

        Catch ex As Exception
            ' A failure is shown in a message box and ends the loop at that row.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Inserts one 1099-LTC form per row through SaveForm1099Ltc, reading each row's Error as the
    ''' recipient id, so every row has to hold a numeric id by now. A non-numeric value raises
    ''' InvalidCastException at CInt, and the message box then ends the loop.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows
                Dim RecipientId As Integer
                RecipientId = CInt(Trim(row("Error").ToString()))
                ' Takes the largest existing ClientId for this recipient. Ordering by length and
                ' then by text makes digit strings sort numerically, so between "9" and "10" it
                ' picks "10" and the new form gets 11. A recipient with no earlier form gets 1.
                Dim clientNewID As String = _Context.IrsFormData1099Ltc.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()

                If String.IsNullOrWhiteSpace(clientNewID) Then
                    clientNewID = 1
                Else
                    clientNewID = Integer.Parse(clientNewID) + 1
                End If

                Dim errorCheck = row.ToString.Split("|"c)

                ' A box flag becomes "False" when its cell is empty; otherwise it passes the
                ' upper-cased cell text cut to 5 characters. Amounts go through
                ' ExcelUtil.GetAmount and are cut to 13. The tax year comes from SoftwareTaxYear,
                ' and the other status flags are fixed.
                Dim spFormdata As SqlClient.SqlParameter() = New SqlClient.SqlParameter(22) _
                        {
                          New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20)),
                          New SqlClient.SqlParameter("@IsQualifiedContract", StringUtil.GetLeft(If(UCase(row("BOX4").ToString) = "", "False", UCase(row("BOX4").ToString)), 5)),
                          New SqlClient.SqlParameter("@AmtGrossBenefits", StringUtil.GetLeft(ExcelUtil.GetAmount(row("BOX1")), 13)),
                          New SqlClient.SqlParameter("@AmtDeathBenefits", StringUtil.GetLeft(ExcelUtil.GetAmount(row("BOX2")), 13)),
                          New SqlClient.SqlParameter("@IsPerDiem", StringUtil.GetLeft(If(UCase(row("BOX3_PERDIEM").ToString) = "", "False", UCase(row("BOX3_PERDIEM").ToString)), 5)),
                          New SqlClient.SqlParameter("@IsReimbursed", StringUtil.GetLeft(If(UCase(row("BOX3_REIMBURS").ToString) = "", "False", UCase(row("BOX3_REIMBURS").ToString)), 5)),
                          New SqlClient.SqlParameter("@InsuredTaxId", StringUtil.GetLeft(row("INSURED_TIN"), 39)),
                          New SqlClient.SqlParameter("@InsuredName1", StringUtil.GetLeft(row("INSURED_NAME1"), 39)),
                          New SqlClient.SqlParameter("@InsuredName2", StringUtil.GetLeft(row("INSURED_NAME2"), 39)),
                          New SqlClient.SqlParameter("@InsuredAddress1", StringUtil.GetLeft(row("INSURED_ADDRESS1"), 39)),
                          New SqlClient.SqlParameter("@InsuredAddress2", StringUtil.GetLeft(row("INSURED_ADDRESS2"), 39)),
                          New SqlClient.SqlParameter("@IsChronically", StringUtil.GetLeft(If(UCase(row("BOX5_CHRONICALLY").ToString) = "", "False", UCase(row("BOX5_CHRONICALLY").ToString)), 5)),
                          New SqlClient.SqlParameter("@IsTerminally", StringUtil.GetLeft(If(UCase(row("BOX5_TERMINALLY").ToString) = "", "False", UCase(row("BOX5_TERMINALLY").ToString)), 5)),
                          New SqlClient.SqlParameter("@DateCertified", GetDateTimeStr(row("DATE_CERTIFIED").ToString)),
                          New SqlClient.SqlParameter("@IsEFIle", False),
                          New SqlClient.SqlParameter("@IsCorrected", "False"),
                          New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear),
                          New SqlClient.SqlParameter("@IsFinished", "True"),
                          New SqlClient.SqlParameter("@ClientId", clientNewID),
                          New SqlClient.SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString()))),
                          New SqlClient.SqlParameter("@IsVoid", "False"),
                          New SqlClient.SqlParameter("@IsPrinted", "False"),
                          New SqlClient.SqlParameter("@IsEdit", "False")
                        }
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099Ltc", spFormdata)

            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Empty input gives an empty string. A numeric cell is treated as an OLE Automation date
    ''' serial with its fraction dropped, so 43101.75 becomes 43101. The "d" format applies to that
    ''' integer, and the Date from FromOADate becomes a string through implicit conversion. Other
    ''' text is re-formatted with the short date pattern when DateTime.TryParse accepts it and
    ''' returned unchanged when it doesn't.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                Return Date.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim resultDate As Date
                If DateTime.TryParse(dtStr, resultDate) Then
                    Return resultDate.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' Builds throwaway recipient and form view models from the raw cells and returns whatever the
    ''' 1099-LTC validator reports for them. Only the amounts and the insured names and addresses
    ''' are cut here. The validator's keys must carry a pipe-separated column list, because
    ''' ValidateExcelData splits them that way.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim currentRecipientVm As New RecipientVM(Me._currMdiHostVm, CurrFilerVm, 0)
        currentRecipientVm.TaxId = drImportedExcel("TIN").ToString
        currentRecipientVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        currentRecipientVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        currentRecipientVm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        currentRecipientVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        ' A fresh AddressInfo replaces whatever address the constructor created before the cells
        ' are copied in.
        currentRecipientVm.EntityAddress = New AddressInfo
        currentRecipientVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        currentRecipientVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        currentRecipientVm.EntityAddress.City = drImportedExcel("CITY").ToString
        currentRecipientVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        currentRecipientVm.EntityName2 = drImportedExcel("NAME2").ToString
        currentRecipientVm.Phone.Number = drImportedExcel("PHONE").ToString

        ' Same country rule as Modify: only "US" in any case reads STATE and ZIP, and a code
        ' blanked by GetCountry reads PROVINCE and POSTALCODE.
        If UCase(currentRecipientVm.EntityAddress.CountryCode) = "US" Then
            currentRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            currentRecipientVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            currentRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            currentRecipientVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        Dim irsForm1099LtcVm As New IrsForm1099LtcVM(currentRecipientVm)
        irsForm1099LtcVm.AccountNumber = drImportedExcel("ACCOUNT_NO").ToString

        ' Boolean.Parse accepts only text that reads as True or False. If ExcelUtil.BooleanCheck
        ' returns anything else, the FormatException goes to the Catch in ValidateExcelData, which
        ' marks this row and all later unmarked rows with the message.
        irsForm1099LtcVm.IsQualifiedContract = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX4").ToString.ToUpper))

        irsForm1099LtcVm.AmtGrossBenefits = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 13)
        irsForm1099LtcVm.AmtDeathBenefits = StringUtil.GetLeft(drImportedExcel("BOX2").ToString, 13)

        irsForm1099LtcVm.IsPerDiem = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX3_PERDIEM").ToString.ToUpper))

        irsForm1099LtcVm.IsReimbursed = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX3_REIMBURS").ToString.ToUpper))


        irsForm1099LtcVm.InsuredTaxId = drImportedExcel("INSURED_TIN").ToString
        irsForm1099LtcVm.InsuredName1 = StringUtil.GetLeft(drImportedExcel("INSURED_NAME1").ToString, 40)
        irsForm1099LtcVm.InsuredName2 = StringUtil.GetLeft(drImportedExcel("INSURED_NAME2").ToString, 40)
        irsForm1099LtcVm.InsuredAddress1 = StringUtil.GetLeft(drImportedExcel("INSURED_ADDRESS1").ToString, 40)
        irsForm1099LtcVm.InsuredAddress2 = StringUtil.GetLeft(drImportedExcel("INSURED_ADDRESS2").ToString, 40)
        irsForm1099LtcVm.IsChronically = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX5_CHRONICALLY").ToString.ToUpper))
        irsForm1099LtcVm.IsTerminally = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX5_TERMINALLY").ToString.ToUpper))
        ' Each check flag set below is True only when its cell is empty, FALSE or TRUE in any
        ' case. Text such as "yes" or "1" sets it False for the validator to judge.
        irsForm1099LtcVm.DateCertified = GetDateTimeStr(drImportedExcel("DATE_CERTIFIED").ToString)


        '.......Assigning Check box values...............
        If String.IsNullOrEmpty(drImportedExcel("BOX4").ToString.ToUpper) = True Or drImportedExcel("BOX4").ToString.ToUpper = "FALSE" Or drImportedExcel("BOX4").ToString.ToUpper = "TRUE" Then
            irsForm1099LtcVm.checkIsQualifiedContract = True
        Else
            irsForm1099LtcVm.checkIsQualifiedContract = False
        End If

        If String.IsNullOrEmpty(drImportedExcel("BOX3_PERDIEM").ToString.ToUpper) = True Or drImportedExcel("BOX3_PERDIEM").ToString.ToUpper = "FALSE" Or drImportedExcel("BOX3_PERDIEM").ToString.ToUpper = "TRUE" Then
            irsForm1099LtcVm.checkIsPerDiem = True
        Else
            irsForm1099LtcVm.checkIsPerDiem = False
        End If

        If String.IsNullOrEmpty(drImportedExcel("BOX3_REIMBURS").ToString.ToUpper) = True Or drImportedExcel("BOX3_REIMBURS").ToString.ToUpper = "FALSE" Or drImportedExcel("BOX3_REIMBURS").ToString.ToUpper = "TRUE" Then
            irsForm1099LtcVm.checkIsReimbursed = True
        Else
            irsForm1099LtcVm.checkIsReimbursed = False
        End If

        If String.IsNullOrEmpty(drImportedExcel("BOX5_CHRONICALLY").ToString.ToUpper) = True Or drImportedExcel("BOX5_CHRONICALLY").ToString.ToUpper = "FALSE" Or drImportedExcel("BOX5_CHRONICALLY").ToString.ToUpper = "TRUE" Then
            irsForm1099LtcVm.checkIsChronically = True
        Else
            irsForm1099LtcVm.checkIsChronically = False
        End If

        If String.IsNullOrEmpty(drImportedExcel("BOX5_TERMINALLY").ToString.ToUpper) = True Or drImportedExcel("BOX5_TERMINALLY").ToString.ToUpper = "FALSE" Or drImportedExcel("BOX5_TERMINALLY").ToString.ToUpper = "TRUE" Then
            irsForm1099LtcVm.checkIsTerminally = True
        Else
            irsForm1099LtcVm.checkIsTerminally = False
        End If

        Dim validator As New Validation.FormValidation._1099LTCValidator
        Return validator.ValidImport(irsForm1099LtcVm)
    End Function
End Class
