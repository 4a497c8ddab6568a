' Imports recipient and form rows from the 1098T worksheet of an Excel workbook into the SQLite
' data store for the current filer. GetExcelData copies the workbook, reads the sheet into
' DtImportedExcel and adds bookkeeping columns. ValidateExcelData normalizes each row and writes
' messages into its Error column, and GetImportErrorData copies the failing rows into DtError.
' After that the Error column carries state between steps: DeleteExcelErrorData keeps only clean
' rows and marks them "1" (new recipient) or "2" (already stored, with ExistId set), and Modify
' inserts or updates recipients by that mark. UpdateTaxForm then reads the same column as a
' recipient id, so each step depends on the one before it having run on the shared
' DtImportedExcel.
Imports System.Globalization
Imports System.Threading
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.ViewModel.Base
Imports LanraNix.TaxSoftware.Enums
Imports System.IO
Imports System.Linq
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml.Office2010.Excel

''' <summary>
''' Works on DtImportedExcel, DtError, StrErrorResult, FilerId and ReadExcelFile inherited from
''' BaseExcelImport, so every method here changes state that the other steps read.
''' </summary>
Public Class ExcelImport1098TVm
    Inherits BaseExcelImport

    ''' <summary>
    ''' Sheet name handed to ReadExcelFile. The same value is stamped into every row's FileType and
    ''' appears in the template error message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1098T"
    ''' <summary>
    ''' Number of template rows that come before the data. GetExcelData adds it to the record count
    ''' to size the read, and RemoveImportInstructionRows uses it to drop the leading rows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9
    ''' <summary>
    ''' Number of columns ReadExcelFile reads from the sheet.
    ''' </summary>
    Protected Property TotalColumns As Integer = 24
    Public Shared Property Message As String

    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub
    ''' <summary>
    ''' Host passed into the RecipientVm that ValidateFields builds for each row.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Reads from a copy named excel.xlsx in the temp folder rather than from excelFileLocation.
    ''' The workbook is accepted only if its package Title contains the software tax year; any other
    ''' title, or none, returns the template message. On success the result is an empty string and
    ''' excelDataTable receives the cleaned table. An unexpected exception shows a message box,
    ''' tries to delete the copy and still returns an empty string.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim sTempExcelPath As String = String.Empty
        Try
            ' Removes a copy left by an earlier import, so the file read below is the one just
            ' chosen.
            If System.IO.File.Exists(BaseVm.TempFolderPath & "excel.xlsx") = True Then
                System.IO.File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If

            FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")
            sTempExcelPath = BaseVm.TempFolderPath & "excel.xlsx"

            Dim doc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

            Try
                ' Opened read-only just to read its package properties. A file that is not a valid
                ' OpenXML spreadsheet fails here and returns the generic message.
                doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(sTempExcelPath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            Dim packageTitle As String = doc.PackageProperties.Title

            If packageTitle IsNot Nothing Then
                ' Disposed before ReadExcelFile, so this document no longer holds the copy open.
                doc.Dispose()

                ' Uses Contains, not equality, so a title with other text around the year still
                ' passes.
                If packageTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' Sizes the read to cover both the template rows and the data. For example,
                    ' 100 records with CountOfInstructionRows 9 reads 109 rows.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Clear drops rows from any earlier read by this instance but keeps the
                        ' columns already added.
                        DtImportedExcel.Clear()
                        ReadExcelFile(sTempExcelPath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' A read that yields no rows is treated as a wrong file rather than an empty
                    ' import.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If

                    ' Order matters here. Template rows are removed before the bookkeeping columns
                    ' are added and DtError is shaped, and validation later relies on all of these
                    ' columns existing.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    ' The caller gets whatever DeleteExtraNum returns for DtImportedExcel. The
                    ' later steps in this class read DtImportedExcel directly, not this parameter.
                    excelDataTable = DeleteExtraNum(Me.DtImportedExcel)

                Else
                    Return "Please get the template and try again."
                End If
            Else
                doc.Dispose()
                Return "Please get the template and try again."
            End If

        Catch ex As Exception
            Try
                ' Deleting the temp copy is best-effort; a failure here is ignored so that the
                ' original error is the one shown.
                Kill(sTempExcelPath)
            Catch exFile As Exception
            End Try

            MsgBox(ex.Message, vbCritical, "Data Import")
        Finally
            Utilities.MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Deletes rows 0 through CountOfInstructionRows - 2, which is eight rows for the value 9, and
    ''' keeps the rest in order. The loop runs downward so that each RemoveAt does not shift rows
    ''' still to be removed. A missing table, or one with fewer rows than CountOfInstructionRows,
    ''' returns an error text instead. Exceptions during removal are caught, and the result is still
    ''' an empty string.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
            End If

            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the columns the later steps write into. Error first carries validation text and then
    ''' the row's state marker, ExistId holds a matched recipient, and the rest receive defaults in
    ''' ValidateExcelData. The check on Error makes a repeat call add nothing, which matters because
    ''' DataColumnCollection.Add throws on a duplicate name. FilerId is the only Integer column.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        Else
            If Not DtImportedExcel.Columns.Contains("Error") Then

                Dim myDataColumn As New DataColumn
                myDataColumn.ColumnName = "Error"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "ClientId"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "ExistId"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "isVoid"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "IsCorrected"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "TaxYear"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "IsPrinted"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "IsEfile"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "IsFinished"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "FilerId"
                myDataColumn.DataType = GetType(Integer)
                DtImportedExcel.Columns.Add(myDataColumn)

                myDataColumn = New DataColumn
                myDataColumn.ColumnName = "FileType"
                myDataColumn.DataType = GetType(String)
                DtImportedExcel.Columns.Add(myDataColumn)


            End If
            Return String.Empty
        End If

    End Function
    ''' <summary>
    ''' Shapes DtError with the columns GetImportErrorData fills: the filer, tax id, names and
    ''' address, plus FileType and Error. The guard is on DtError's own Error column, so repeated
    ''' calls add no columns.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        Else
            If Not DtError.Columns.Contains("Error") Then

                Dim dataColumn1 As New DataColumn
                dataColumn1.ColumnName = "FilerId"
                dataColumn1.DataType = GetType(String)
                DtError.Columns.Add(dataColumn1)

                Dim dataColumn2 As New DataColumn
                dataColumn2.ColumnName = "rfin"
                dataColumn2.DataType = GetType(String)
                DtError.Columns.Add(dataColumn2)

                Dim dataColumn3 As New DataColumn
                dataColumn3.ColumnName = "rname1"
                dataColumn3.DataType = GetType(String)
                DtError.Columns.Add(dataColumn3)

                Dim dataColumn18 As New DataColumn
                dataColumn18.ColumnName = "LastName"
                dataColumn18.DataType = GetType(String)
                DtError.Columns.Add(dataColumn18)

                Dim dataColumn4 As New DataColumn
                dataColumn4.ColumnName = "raddress1"
                dataColumn4.DataType = GetType(String)
                DtError.Columns.Add(dataColumn4)

                Dim dataColumn5 As New DataColumn
                dataColumn5.ColumnName = "raddress2"
                dataColumn5.DataType = GetType(String)
                DtError.Columns.Add(dataColumn5)

                Dim dataColumn6 As New DataColumn
                dataColumn6.ColumnName = "rcity"
                dataColumn6.DataType = GetType(String)
                DtError.Columns.Add(dataColumn6)

                Dim dataColumn7 As New DataColumn
                dataColumn7.ColumnName = "rstate"
                dataColumn7.DataType = GetType(String)
                DtError.Columns.Add(dataColumn7)

                Dim dataColumn8 As New DataColumn
                dataColumn8.ColumnName = "rzip"
                dataColumn8.DataType = GetType(String)
                DtError.Columns.Add(dataColumn8)

                Dim dataColumn14 As New DataColumn
                dataColumn14.ColumnName = "FileType"
                dataColumn14.DataType = GetType(String)
                DtError.Columns.Add(dataColumn14)

                Dim dataColumn15 As New DataColumn
                dataColumn15.ColumnName = "Error"
                dataColumn15.DataType = GetType(String)
                DtError.Columns.Add(dataColumn15)

            End If
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Removes the rows that the Delete1098TByFiler query selects for this FilerId, using a
    ''' parameterized command. Any database error is rethrown to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            Dim args(2) As SQLiteParameter
            args(0) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1098TByFiler, args)

        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs once over every row, normalizing values in place and collecting validation messages
    ''' into the Error column. It then drops placeholder rows and stamps default flags on the rest.
    ''' A row passes when Error stays empty; a failing row holds text beginning "Error |", which is
    ''' what GetImportErrorData looks for. Returns an empty string on success or the exception
    ''' message on failure.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim i As Integer
        Try

            Dim recipState As String
            Dim recipRaccount As String
            Dim tempBoolean As String

            For i = 0 To DtImportedExcel.Rows.Count - 1

                ' StrErrorResult is shared across rows, so it is reset and given the "Error |"
                ' prefix again for each row.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                'If recipCountryCode is empty, default to US
                If DtImportedExcel.Rows(i).Item("CountryCode").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("CountryCode") = "US"
                Else
                    'Verify country code
                    DtImportedExcel.Rows(i).Item("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i).Item("CountryCode").ToString())
                End If
                ' State, account number and the three checkbox columns are rewritten in the row
                ' itself, so ValidateFields and the later save steps see the normalized values.
                recipState = DtImportedExcel.Rows(i).Item("rstate").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("rstate") = recipState

                recipRaccount = DtImportedExcel.Rows(i).Item("raccountno").ToString().ToUpper().Trim()
                DtImportedExcel.Rows(i).Item("raccountno") = recipRaccount

                tempBoolean = DtImportedExcel.Rows(i).Item("f7_bit").ToString().ToUpper()
                ' BooleanCheck receives uppercased text, so "true" and "TRUE" are treated alike.
                DtImportedExcel.Rows(i).Item("f7_bit") = ExcelUtil.BooleanCheck(tempBoolean)

                tempBoolean = DtImportedExcel.Rows(i).Item("f8_bit").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("f8_bit") = ExcelUtil.BooleanCheck(tempBoolean)

                tempBoolean = DtImportedExcel.Rows(i).Item("f9_bit").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("f9_bit") = ExcelUtil.BooleanCheck(tempBoolean)

                ' ValidateFields returns messages whose keys hold, after the first '|', a
                ' comma-separated list of field names.
                Dim validationResults As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))

                For Each result As KeyValuePair(Of String, String) In validationResults
                    ' For example, a key "x|rfin,rname1" yields the fields rfin and rname1. If
                    ' both are columns, the message is appended twice, and Error is rewritten with
                    ' the whole accumulated text each time. Field names that are not columns add
                    ' nothing.
                    Dim fields As String() = result.Key.Split("|")(1).Split(",")
                    For Each field As String In fields
                        If DtImportedExcel.Columns.Contains(field) Then
                            StrValidationResult = result.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If
                    Next
                Next


                ' A row with neither a first nor a last name and no validation error is treated as
                ' an empty spreadsheet line: it is tagged Blank and removed below. A nameless row
                ' that did fail validation keeps its error and is reported instead.
                If DtImportedExcel.Rows(i).Item("rname1").ToString() = String.Empty AndAlso
                    DtImportedExcel.Rows(i).Item("LastName").ToString() = String.Empty AndAlso
                   DtImportedExcel.Rows(i).Item("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("rfin") = "Blank"
                    DtImportedExcel.Rows(i).Item("rname1") = "Name_Missing"
                End If
                Utilities.MyMsg.FlushMemory()
            Next

            ' Walks backward so that removing a row does not skip the one after it.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i).Item("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' Every remaining row, failing or not, gets the same defaults. FilerId and FileType
            ' tie the row to this filer and sheet, and TaxYear ties it to the software year.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i).Item("IsVoid") = 0
                DtImportedExcel.Rows(i).Item("IsCorrected") = 0
                DtImportedExcel.Rows(i).Item("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(i).Item("IsPrinted") = 0
                DtImportedExcel.Rows(i).Item("ClientId") = "1"
                DtImportedExcel.Rows(i).Item("IsEfile") = 0
                DtImportedExcel.Rows(i).Item("IsFinished") = 1
                DtImportedExcel.Rows(i).Item("FilerId") = FilerId
                DtImportedExcel.Rows(i).Item("FileType") = NameOfExcelWorksheet

            Next

            ' Sorting DefaultView changes only the view. The Rows collection, which later steps
            ' walk by index, keeps its order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Utilities.MyMsg.FlushMemory()

        Catch ex As Exception
            ' i is shared by the three loops above, so the marking below starts at whatever row
            ' the failing loop had reached.
            MsgBox(ex.Message, vbExclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                ' Rows that already carry a message keep it. Only empty ones get the exception
                ' text, in the same "Error |...|" shape.
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Rebuilds DtError from scratch, with one row for each imported row whose Error starts with
    ''' "Error". Rows that passed have an empty Error and are skipped by the length check.
    ''' excelErrorTable is set to DtError itself, so a later Clear here also empties the caller's
    ''' table.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()

            Dim errorStr As String

            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                errorStr = DtImportedExcel.Rows(i).Item("Error").ToString()

                If errorStr.Length > 0 Then
                    ' Only validation failures are copied. This test runs after Blank rows are
                    ' removed and before DeleteExcelErrorData overwrites Error with state markers.
                    If errorStr.Substring(0, 5) = "Error" Then

                        Dim dataErrorRow As DataRow
                        dataErrorRow = DtError.NewRow()
                        dataErrorRow("FilerId") = DtImportedExcel.Rows(i).Item("FilerId")
                        dataErrorRow("rfin") = DtImportedExcel.Rows(i).Item("rfin").ToString()
                        dataErrorRow("rname1") = DtImportedExcel.Rows(i).Item("rname1").ToString()
                        dataErrorRow("LastName") = DtImportedExcel.Rows(i).Item("LastName").ToString()
                        dataErrorRow("raddress1") = DtImportedExcel.Rows(i).Item("raddress1").ToString()
                        dataErrorRow("raddress2") = DtImportedExcel.Rows(i).Item("raddress2").ToString()
                        dataErrorRow("rcity") = DtImportedExcel.Rows(i).Item("rcity").ToString()
                        ' Non-US rows show Province and PostalCode in the rstate and rzip columns,
                        ' so the error table has one address layout for all countries.
                        If (DtImportedExcel.Rows(i).Item("CountryCode").ToString() = "US") Then
                            dataErrorRow("rstate") = DtImportedExcel.Rows(i).Item("rstate").ToString()
                            dataErrorRow("rzip") = DtImportedExcel.Rows(i).Item("rzip").ToString()
                        Else
                            dataErrorRow("rstate") = DtImportedExcel.Rows(i).Item("Province").ToString()
                            dataErrorRow("rzip") = DtImportedExcel.Rows(i).Item("PostalCode").ToString()
                        End If
                        dataErrorRow("FileType") = DtImportedExcel.Rows(i).Item("FileType").ToString()
                        dataErrorRow("Error") = DtImportedExcel.Rows(i).Item("Error").ToString()

                        DtError.Rows.Add(dataErrorRow)
                    End If
                End If
            Next

            excelErrorTable = DtError

            Utilities.MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row whose Error is not empty, leaving only rows that passed validation. It then
    ''' reuses Error as a state marker: "1" for a recipient to create and "2" for one already
    ''' stored, with ExistId set. Modify branches on these markers, and GetImportErrorData must have
    ''' copied the failures before this runs, because they are deleted here.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1

            'delete all records with errors and keep valid records only
            If DtImportedExcel.Rows(i).Item("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' Default marker; it changes to "2" below when a stored recipient matches.
            DtImportedExcel.Rows(i).Item("Error") = "1"
        Next

        Try

            Dim recipientRfin As String
            Dim recipientFname As String
            Dim recipientLname As String

            Dim recipientId As String

            Dim tempDataset As DataSet

            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1

                ' The matching key is the encrypted tax id cut to 11 characters, then the first
                ' and last names cut to 40, joined by single spaces and trimmed. Modify stores
                ' Description in the same form, so a recipient created by an earlier import is
                ' found here.
                recipientRfin = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("rfin"), 11).Trim()
                recipientFname = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("rname1"), 40).Trim()
                recipientLname = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("LastName"), 40).Trim()

                recipientId = DataEncryption.Encrypt(recipientRfin) & " " & recipientFname & " " & recipientLname
                ' Trim removes only outer spaces. For example, an empty last name leaves "<id>
                ' <first>" with the trailing space removed, while an empty first name leaves two
                ' spaces inside the key.
                recipientId = recipientId.Trim()

                Dim args(2) As SQLiteParameter
                args(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i).Item("FilerId").ToString())
                args(1) = New SQLiteParameter("@Number", recipientId)
                tempDataset = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, args)

                ' Any match counts; the second column of the first result row is taken as the
                ' existing recipient id.
                If tempDataset.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i).Item("Error") = "2"
                    DtImportedExcel.Rows(i).Item("ExistId") = tempDataset.Tables(0)(0).Item(1)
                End If

            Next

            Utilities.MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return BaseExcelImport.SaveToErrorExcelPersonal(DtError, FilerId)
    End Function
    ''' <summary>
    ''' Writes recipients for rows marked by DeleteExcelErrorData. "1" inserts a new business entity
    ''' and links it to the filer; "2" updates the stored entity's address and phone only, leaving
    ''' its names and tax id untouched. Rows with any other marker are skipped. An exception ends
    ''' the loop with a message box, so rows after the failing one are not written.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Dim tempString As String
        ' en-US TextInfo used to title-case province names before GetProvince. For example, "NOVA
        ' SCOTIA" is lowercased to "nova scotia" and title-cased to "Nova Scotia".
        Dim usCulture As CultureInfo = New CultureInfo("en-US", False)
        Dim usTextInfo As TextInfo = usCulture.TextInfo
        Try
            Dim person As New PersonVM()
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                If drImportedExcel.Item("Error") = "1" Then
                    Dim taxId As String = DataEncryption.Encrypt(StringUtil.GetLeft(drImportedExcel.Item("rfin"), 11).Trim())

                    person = New PersonVM()
                    With person
                       ' A trimmed tax id of exactly 10 characters is stored as not an SSN; every
                       ' other length, such as 9 or 11, is stored as an SSN.
                       If StringUtil.GetLeft(drImportedExcel.Item("rfin"), 11).Trim().Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If

                        .EntityName2 = String.Empty
                        .AddressLine1 = StringUtil.GetLeft(drImportedExcel.Item("raddress1"), 40).Trim()
                        .AddressLine2 = StringUtil.GetLeft(drImportedExcel.Item("raddress2"), 40).Trim()
                        .City = StringUtil.GetLeft(drImportedExcel.Item("rcity"), 40).Trim()
                        ' The country comes from the CountryCode normalized in ValidateExcelData,
                        ' cut to two letters and uppercased.
                        .CountryCode = UCase(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2)).Trim

                        If StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel.Item("rstate"), 2))
                            .PostalCode = (StringUtil.GetLeft(drImportedExcel.Item("rzip"), 10)).Trim()
                        Else
                            tempString = StringUtil.GetLeft(drImportedExcel.Item("Province"), 25).ToLower.Trim()
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToUpper(), usTextInfo.ToTitleCase(tempString))
                            .PostalCode = UCase(StringUtil.GetLeft(drImportedExcel.Item("PostalCode"), 15)).Trim()
                        End If

                        .Phone.Number = StringUtil.GetLeft(drImportedExcel.Item("rphone"), 20).Trim()
                        ' Only US and CA numbers go through NorthAmericaPhoneNumber. Other numbers
                        ' keep the raw text cut to 20 characters, and empty numbers are left
                        ' empty.
                        If (.CountryCode = "US" OrElse .CountryCode = "CA") AndAlso .Phone.Number.Length > 0 Then
                            .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                        End If
                        .TaxId = taxId

                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel.Item("LastName"), 40).Trim()
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel.Item("rname1"), 40).Trim()
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel.Item("MiddleName"), 1).Trim().ToUpper()
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel.Item("Suffix"), 3).Trim()

                        ' Built exactly like the lookup key in DeleteExcelErrorData, so importing
                        ' the same person again is classed as existing.
                        Dim description As String = taxId + " " + StringUtil.GetLeft(drImportedExcel.Item("rname1"), 40).Trim + " " + StringUtil.GetLeft(drImportedExcel.Item("LastName"), 40).Trim
                        description = description.Trim()

                        .Description = description

                    End With

                    Dim args(16) As SQLiteParameter
                    args(0) = New SQLiteParameter("@EntityName2", person.EntityName2)
                    args(1) = New SQLiteParameter("@EntityType", "P")
                    args(2) = New SQLiteParameter("@TaxId", taxId)
                    args(3) = New SQLiteParameter("@PersonNameLast", person.PersonNameLast)
                    args(4) = New SQLiteParameter("@PersonNameFirst", person.PersonNameFirst)
                    args(5) = New SQLiteParameter("@PersonNameMiddle", person.PersonNameMiddle)
                    args(6) = New SQLiteParameter("@PersonNameSuffix", person.PersonNameSuffix)
                    args(7) = New SQLiteParameter("@AddressStreetLine1", person.AddressLine1)
                    args(8) = New SQLiteParameter("@AddressStreetLine2", person.AddressLine2)
                    args(9) = New SQLiteParameter("@AddressCity", person.City)
                    args(10) = New SQLiteParameter("@AddressStateOrProvince", person.StateOrProvince)
                    args(11) = New SQLiteParameter("@AddressPostalCode", person.PostalCode)
                    args(12) = New SQLiteParameter("@AddressCountryCode", person.CountryCode)
                    args(13) = New SQLiteParameter("@Phone", person.Phone.Number)
                    args(14) = New SQLiteParameter("@IsSSN", person.IsTaxIdSsn)
                    args(15) = New SQLiteParameter("@ControlId", String.Empty)

                    ' The insert does not hand back the new Id. After
                    ' UpdateNullValueBusinessEntity and a 50 ms pause, the entity is looked up
                    ' again by first name, last name and tax id to get its Id.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, args)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
                    Thread.Sleep(50)

                    Dim args3(3) As SQLiteParameter
                    args3(0) = New SQLiteParameter("@FirstName", person.PersonNameFirst)
                    args3(1) = New SQLiteParameter("@LastName", person.PersonNameLast)
                    args3(2) = New SQLiteParameter("@taxId", taxId)

                    Dim tempDataset3 As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.SelectRecipBusEntityNoName2, args3)
                    ' If that lookup finds nothing, no recipient link is made for this row and the
                    ' loop moves on.
                    If tempDataset3.Tables(0).Rows.Count > 0 Then

                        Dim businessEntityId = tempDataset3.Tables(0)(0).Item("Id")
                        Dim args2(3) As SQLiteParameter
                        args2(0) = New SQLiteParameter("@RecipientId", businessEntityId)
                        args2(1) = New SQLiteParameter("@FilerId", FilerId)
                        args2(2) = New SQLiteParameter("@Description", person.Description)

                        'New import Recipient
                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, args2)

                    End If
                ElseIf drImportedExcel.Item("Error") = "2" Then
                    ' ExistId was set by DeleteExcelErrorData from the matched record.
                    Dim businessEntityId = drImportedExcel.Item("ExistId")
                    Dim state As String
                    Dim zip As String
                    Dim country As String
                    Dim tempProvince As String

                    If StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToLower = "us" Then
                        state = UCase(StringUtil.GetLeft(drImportedExcel.Item("rstate"), 2))
                        zip = (StringUtil.GetLeft(drImportedExcel.Item("rzip"), 10)).Trim()
                        country = "US"
                    Else
                        tempProvince = StringUtil.GetLeft(drImportedExcel.Item("Province"), 25).ToLower.Trim()
                        state = GetProvince(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToUpper(), usTextInfo.ToTitleCase(tempProvince))
                        zip = UCase(StringUtil.GetLeft(drImportedExcel.Item("PostalCode"), 15)).Trim()
                        ' For non-US rows the country is the trimmed, uppercased code, so the
                        ' phone rule below also applies to CA.
                        country = StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).Trim.ToUpper
                    End If

                    Dim phone = StringUtil.GetLeft(drImportedExcel.Item("rphone"), 20).Trim()
                    If (country = "US" OrElse country = "CA") AndAlso phone.Length > 0 Then
                        phone = StringUtil.NorthAmericaPhoneNumber(phone)
                    End If

                    Dim args4(9) As SQLiteParameter
                    args4(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(drImportedExcel.Item("raddress1"), 40).Trim())
                    args4(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(drImportedExcel.Item("raddress2"), 40).Trim())
                    args4(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(drImportedExcel.Item("rcity"), 40).Trim())
                    args4(3) = New SQLiteParameter("@AddressStateOrProvince", state)
                    args4(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2)).Trim)
                    args4(5) = New SQLiteParameter("@AddressPostalCode", zip)
                    args4(6) = New SQLiteParameter("@Phone", phone)
                    args4(7) = New SQLiteParameter("@Id", businessEntityId)
                    args4(8) = New SQLiteParameter("@ControlId", String.Empty)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, args4)
                End If

                Utilities.MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Save Recipient Records")
        End Try

        If results.Count > 0 Then
            Return results
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Hands the table and the current filer's Id to PrepareDataPersonal. Only a non-empty result
    ''' is shown to the user.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim prepareMessage = BaseExcelImport.PrepareDataPersonal(Me.DtImportedExcel, Me.CurrFilerVm.Id)

        If Not prepareMessage = String.Empty Then
            MsgBox(prepareMessage, , "1098-T Import")
        End If
    End Sub
    ''' <summary>
    ''' Creates one form row per imported row, reading the Error column as an integer recipient id.
    ''' A value of 0 rolls back the business entity written for that person, and the row is removed
    ''' after the loop. Text that does not convert to an integer raises an exception, which shows a
    ''' message box and stops the loop.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                Dim recipientId As Integer = Trim(drImportedExcel.Item("Error").ToString())
                If recipientId = 0 Then
                    RollBackBusinessEntity(drImportedExcel)
                Else

                    ' Gives the next sequence number for this recipient's forms, which is saved as
                    ' ClientId. No stored value gives 1; a stored maximum of 4 gives 5.
                    Dim getTranAccess As String = DataAccess.GetMaxTransaction("IrsFormData1098t", recipientId)
                    If String.IsNullOrWhiteSpace(getTranAccess) Then
                        getTranAccess = 1
                    Else
                        getTranAccess = Int32.Parse(getTranAccess) + 1
                    End If

                    Dim args(22) As SQLiteParameter
                    args(0) = New SQLiteParameter("@IsEFile", 0)
                    args(1) = New SQLiteParameter("@RecipientId", CInt(Trim(drImportedExcel.Item("Error").ToString())))
                    ' Amount columns are cut to 16 characters and passed through CheckImportAmt
                    ' before binding.
                    args(2) = New SQLiteParameter("@AmtTuition", CheckImportAmt(StringUtil.GetLeft(drImportedExcel.Item("f1"), 16)))
                    args(4) = New SQLiteParameter("@AmtAdjustments", CheckImportAmt(StringUtil.GetLeft(drImportedExcel.Item("f4"), 16)))
                    args(5) = New SQLiteParameter("@AmtGrants", CheckImportAmt(StringUtil.GetLeft(drImportedExcel.Item("f5"), 16)))
                    args(6) = New SQLiteParameter("@AmtAdjustPriorYear", CheckImportAmt(StringUtil.GetLeft(drImportedExcel.Item("f6"), 16)))
                    args(7) = New SQLiteParameter("@AmtRefund", CheckImportAmt(StringUtil.GetLeft(drImportedExcel.Item("f10"), 16)))

                    Dim f7val As String = String.Empty
                    Dim f7 = StringUtil.GetLeft(UCase(drImportedExcel.Item("f7_bit").ToString()), 5)

                    ' Maps checkbox text, uppercased and cut to five characters. "", "0" and
                    ' "FALSE" store "0"; "1" and "TRUE" store "1"; any other text leaves the empty
                    ' string. The same mapping is used for f8, f9 and RFINcert below.
                    Select Case f7
                        Case "", "0", "FALSE"
                            f7val = "0"
                            Exit Select
                        Case "1", "TRUE"
                            f7val = "1"
                    End Select
                    args(9) = New SQLiteParameter("@IsAcademicPeriod", f7val)

                    Dim f8val As String = String.Empty
                    Dim f8 = StringUtil.GetLeft(UCase(drImportedExcel.Item("f8_bit").ToString()), 5)

                    Select Case f8
                        Case "", "0", "FALSE"
                            f8val = "0"
                            Exit Select
                        Case "1", "TRUE"
                            f8val = "1"
                    End Select
                    args(10) = New SQLiteParameter("@IsHalfTime", f8val)

                    Dim f9val As String = String.Empty
                    Dim f9 = StringUtil.GetLeft(UCase(drImportedExcel.Item("f9_bit").ToString()), 5)

                    Select Case f9
                        Case "", "0", "FALSE"
                            f9val = "0"
                            Exit Select
                        Case "1", "TRUE"
                            f9val = "1"
                    End Select
                    args(11) = New SQLiteParameter("@IsGraduate", f9val)

                    args(12) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    args(13) = New SQLiteParameter("@IsFinished", 1)
                    args(14) = New SQLiteParameter("@ClientId", getTranAccess)
                    args(15) = New SQLiteParameter("@IsVoid", 0)
                    args(16) = New SQLiteParameter("@IsPrinted", 0)
                    args(17) = New SQLiteParameter("@IsCorrected", 0)
                    ' The account number is stored uppercased, trimmed and cut to 20 characters.
                    args(18) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(drImportedExcel.Item("raccountno"), 20).ToUpper().Trim())

                    Dim isSolicitedTIN As String = String.Empty
                    Dim solictedVal = StringUtil.GetLeft(UCase(drImportedExcel.Item("RFINcert").ToString()), 5)

                    Select Case solictedVal
                        Case "", "0", "FALSE"
                            isSolicitedTIN = "0"
                            Exit Select
                        Case "1", "TRUE"
                            isSolicitedTIN = "1"
                    End Select

                    args(19) = New SQLiteParameter("@IsSolicitedTIN", isSolicitedTIN)
                    args(20) = New SQLiteParameter("@FilerId", FilerId)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1098T, args)
                    Utilities.MyMsg.FlushMemory()
                End If
            Next

            ' Runs once after all inserts, with no parameters.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1098T, Nothing)

            ' Removing rolled-back rows leaves the table with only rows that received a form. VB
            ' compares the string with 0 numerically here.
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i).Item("Error").ToString = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies one row into a RecipientVm and an IrsForm1098Tvm, trimming text and title-casing
    ''' Province for non-US rows the same way Modify does. It then returns Validator1098T's messages
    ''' for that form. Each returned key carries field names after a '|', which ValidateExcelData
    ''' uses to attach the message to the row.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim vmRecip = New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)

        Dim tempProvince As String
        Dim usCulture As CultureInfo = New CultureInfo("en-US", False)
        Dim usTextInfo As TextInfo = usCulture.TextInfo

        'setting up excel validation.
        vmRecip.TaxId = drImportedExcel.Item("rfin").ToString().Trim()
        vmRecip.PersonNameFirst = drImportedExcel.Item("rname1").ToString().Trim()
        vmRecip.PersonNameMiddle = drImportedExcel.Item("MiddleName").ToString().Trim()
        vmRecip.PersonNameLast = drImportedExcel.Item("LastName").ToString().Trim()
        vmRecip.PersonNameSuffix = drImportedExcel.Item("Suffix").ToString().Trim()
        vmRecip.AddressLine1 = drImportedExcel.Item("raddress1").ToString().Trim()
        vmRecip.AddressLine2 = drImportedExcel.Item("raddress2").ToString().Trim()
        vmRecip.City = drImportedExcel.Item("rcity").ToString().Trim()
        vmRecip.CountryCode = drImportedExcel.Item("CountryCode").ToString().Trim()
        vmRecip.Phone.Number = drImportedExcel.Item("rphone").ToString()
        ' US rows validate rstate and rzip; all other rows validate Province and PostalCode
        ' through the same two properties.
        If UCase(vmRecip.CountryCode) = "US" Then
            vmRecip.StateOrProvince = drImportedExcel.Item("rstate").ToString().ToUpper().Trim()
            vmRecip.PostalCode = drImportedExcel.Item("rzip").ToString().Trim()
        Else
            tempProvince = drImportedExcel.Item("Province").ToString().ToLower.Trim()
            vmRecip.StateOrProvince = usTextInfo.ToTitleCase(tempProvince)
            vmRecip.PostalCode = drImportedExcel.Item("PostalCode").ToString().Trim()
        End If

        Dim vm = New IrsForm1098Tvm(vmRecip)
        vm.CurrFilerId = FilerId
        ' Checkbox columns are passed as uppercased text, and amounts are cut to 16 characters, as
        ' in UpdateTaxForm.
        vm.AccountNumber = StringUtil.GetLeft(drImportedExcel.Item("raccountno").ToString(), 22).ToUpper.Trim()
        vm.IsBegininJanuary = drImportedExcel.Item("f7_bit").ToString().ToUpper()
        vm.IsHalfTime = drImportedExcel.Item("f8_bit").ToString().ToUpper()
        vm.IsGraduate = drImportedExcel.Item("f9_bit").ToString().ToUpper()
        vm.AmtQualifiledReceived = StringUtil.GetLeft(drImportedExcel.Item("f1").ToString(), 16)
        vm.AmtAdjustmentsYear = StringUtil.GetLeft(drImportedExcel.Item("f4").ToString(), 16)
        vm.AmtScholarships = StringUtil.GetLeft(drImportedExcel.Item("f5").ToString(), 16)
        vm.AmtAdjustCsholarships = StringUtil.GetLeft(drImportedExcel.Item("f6").ToString(), 16)
        vm.AmtInsrefund = StringUtil.GetLeft(drImportedExcel.Item("f10").ToString(), 16)

        Utilities.MyMsg.FlushMemory()

        Dim validator = New Validator1098T()

        Return validator.ValidImport(vm)

    End Function

    ''' <summary>
    ''' Removes the entity that matches the encrypted, trimmed tax id, the first and last names, and
    ''' an empty name2, which is the same empty EntityName2 that Modify inserts. Returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        Dim rfin = DataEncryption.Encrypt(drImport.Item("rfin").ToString().Trim())
        Dim fname = drImport.Item("rname1").ToString().Trim()
        Dim lname = drImport.Item("LastName").ToString().Trim()
        Dim name2 = String.Empty

        Dim args(4) As SQLiteParameter
        args(0) = New SQLiteParameter("@TaxId", rfin)
        args(1) = New SQLiteParameter("@FirstName", fname)
        args(2) = New SQLiteParameter("@LastName", lname)
        args(3) = New SQLiteParameter("@name2", name2)
        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, args)

        Return Nothing
    End Function

End Class
