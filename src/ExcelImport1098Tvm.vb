' Reads a 1098-T Excel workbook, validates each row, and writes recipients and 1098-T forms
' through stored procedures and the entity context. GetExcelData copies the workbook, checks its
' Title, reads the sheet with OLE DB into the shared DtImportedExcel, strips the instruction rows
' and adds bookkeeping columns. ValidateExcelData then marks each row, GetImportErrorData and
' SaveToErrorExcel copy failing rows out through DtError, and DeleteExcelErrorData keeps the clean
' rows. Modify or Update save recipients, PrepareData maps rows to recipient ids and UpdateTaxForm
' saves the forms. Each stage reads the row state the one before left in the Error column, so the
' calls must run in this order.
Imports System.Data.Entity
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging

Public Class ExcelImport1098Tvm
    Inherits _BaseExcelImport

    ' Set the vm the form needs
    Private _vm As FilerVm
    Public WriteOnly Property SetVmFiler As FilerVm
        Set
            _vm = Value
        End Set
    End Property
    ''' <summary>
    ''' Passed to every RecipientVM built in ValidateFields, Modify and Update, so SetVmMdiHost
    ''' should be set before validation starts.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' The setter takes Object and converts it to MdiHostVM on assignment, so a value of any other
    ''' type fails here rather than later.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set
            _currMdiHostVm = Value
        End Set
    End Property

    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set
            _currRecipientVm = Value
        End Set
    End Property

    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' The sheet name is used three ways: in the OLE DB range as "1098T$", as the FileType written
    ''' to every imported and error row, and in the message shown when the sheet can't be read.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
        Set
            _NameOfExcelWorksheet = Value
        End Set
        Get
            Return _NameOfExcelWorksheet
        End Get
    End Property

    Private _CountOfInstructionRows As Object
    ''' <summary>
    ''' Counts the template rows above the first record, header row included; both the end row of
    ''' the read range and the number of rows RemoveImportInstructionRows drops are derived from it.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
        Set
            _CountOfInstructionRows = Value
        End Set
        Get
            Return _CountOfInstructionRows
        End Get
    End Property

    Private _FirstRow As String
    Protected Property FirstRow As String
        Set
            _FirstRow = Value
        End Set
        Get
            Return _FirstRow
        End Get
    End Property

    Private _StartCell As String
    Protected Property StartCell As String
        Set
            _StartCell = Value
        End Set
        Get
            Return _StartCell
        End Get
    End Property

    Private _EndCell As String
    ''' <summary>
    ''' Rebuilt on each import as column Z plus a row number, so only columns A through Z of the
    ''' sheet are ever read.
    ''' </summary>
    Protected Property EndCell As String
        Set
            _EndCell = Value
        End Set
        Get
            Return _EndCell
        End Get
    End Property

    Private Shared _Message As String
    Public Shared Property Message As String
        Set(value As String)
            _Message = value
        End Set
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' Fixes the template layout: records are read from sheet 1098T starting at cell A1, with nine
    ''' header and instruction rows ahead of the first record.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1098T"
        CountOfInstructionRows = 9
        FirstRow = "A1:AN1"
        StartCell = "A1"
    End Sub

    ''' <summary>
    ''' Returns the code it was given when the lookup finds a row. When there is no match,
    ''' FirstOrDefault yields Nothing and ToString on it throws, so the catch returns an empty
    ''' string; any other lookup failure also gives an empty string.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String

        Try
            Dim countryName As String = (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Name).FirstOrDefault.ToString
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function
    Protected Overrides Sub SetSettings()

        ' Do nothing

    End Sub

    ''' <summary>
    ''' Returns an empty string on success and a user message otherwise; the caller gets the result
    ''' of DeleteExtraNum through excelDataTable, while DtImportedExcel stays the table every later
    ''' stage reads and changes.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String

        Try
            Dim copiedFlieLocation = "Temp"
            ' The working copy is always Temp\excel.xlsx under the application folder, so that
            ' folder must exist for FileCopy to succeed, and two imports at once would share one
            ' file.
            Dim copiedFileFullPath = My.Application.Info.DirectoryPath + "\" + copiedFlieLocation + "\"

            FileCopy(excelFileLocation, copiedFileFullPath + "excel.xlsx")
            copiedFileFullPath = copiedFileFullPath + "excel.xlsx"

            'Check the correct template
            Dim mySpreadsheet As SpreadsheetDocument
            Try
                ' Opened read-only just to read the package Title; Close must run before the OLE
                ' DB connection opens the same file.
                mySpreadsheet = SpreadsheetDocument.Open(copiedFileFullPath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            Dim Title = mySpreadsheet.PackageProperties.Title
            mySpreadsheet.Close()
            If Title IsNot Nothing Then
                ' Only a workbook whose Title contains "2017" is accepted; a workbook with no
                ' Title or any other title gets the template message.
                If Title.ToString.Contains("2017") Then
                    EndCell = "Z"
                    ' Example: 5 records requested gives "Z14", so the range is A1:Z14; row 1
                    ' becomes the header and rows 2 to 14 give 13 data rows, of which the first 8
                    ' are instructions, leaving 5 records.
                    EndCell = EndCell & CStr(CountOfRecordsRequested + CountOfInstructionRows)

                    ' Establish the Connection
                    Using myConnection As OleDbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & copiedFileFullPath & ";Extended Properties=""Excel 12.0;HDR=YES;""")
                    ' Checked before any query runs; with zero, the range would end at row 9 and
                    ' hold only instruction rows.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' With the values above the query is SELECT * FROM [1098T$A1:Z14]; because
                    ' HDR=YES, the cell texts in row 1 become the column names that every later
                    ' stage reads by name.
                    Dim SqlTwo As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Using myCommand As OleDbDataAdapter = New OleDbDataAdapter(SqlTwo, myConnection)
                        ' Cleared first so a second import on the same instance does not append to
                        ' rows from the previous file.
                        DtImportedExcel.Clear()
                        myCommand.Fill(DtImportedExcel)
                        End Using

                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try
                    End Using
                    ' An empty result means the range held nothing, which is taken as the wrong
                    ' workbook.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    'Remove Instruction Rows
                    RemoveImportInstructionRows()

                    'Create DtImportedExcel Data Field
                    CreateImportDataTableFields()

                    'Create Error DataTable Fields
                    CreateImportDataErrors()

                    ' The instruction rows are removed before the bookkeeping columns are added,
                    ' and both steps run before the caller's table is produced, so validation
                    ' always sees record rows only.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The working copy is deleted only on this path; every early return above
                    ' leaves it in the Temp folder.
                    Kill(copiedFileFullPath)
                    Return String.Empty
                Else
                    Return "Please get the template and try again."
                End If
            Else
                Return "Please get the template and try again."
            End If

        Catch ex As OleDb.OleDbException
            ' That one OLE DB error code is reported as the workbook still being open; every other
            ' OLE DB error is returned with its text.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return $"Error in {NameOf(GetExcelData)} : {ex.Message})"

        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Example: with CountOfInstructionRows 9 the loop removes indexes 7 down to 0, eight rows,
    ''' which are sheet rows 2 to 9 since row 1 became the header; removing from the top index down
    ''' keeps the lower indexes valid.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String

        ' With fewer than nine rows nothing is removed and only the message string reports it; the
        ' return value is the only signal.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
        End If

        ' remove instruction rows

        For i As Integer = (CountOfInstructionRows - 2) To 0 Step -1

            DtImportedExcel.Rows.RemoveAt(i)
        Next

        Return String.Empty

    End Function

    ''' <summary>
    ''' Adds the columns later stages fill. Error carries each row's state between stages: empty or
    ''' "Error |..." after validation, "Blank" until blank rows go, "1" or "2" after
    ''' DeleteExcelErrorData, then a recipient id or "0".
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String

        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If

        ' The Error column serves as the marker that the set already exists, so a repeated call
        ' adds nothing and does not fail on duplicate names.
        If (Not DtImportedExcel.Columns.Contains("Error")) Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is an Integer here but a String in DtError, so GetImportErrorData copies it
            ' across with a type change.
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' The guard tests DtImportedExcel, but the columns go into DtError, and they are exactly the
    ''' columns GetImportErrorData copies and SaveToErrorExcel reads.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If

        ' Add Error Data Column
        If (Not DtError.Columns.Contains("Error")) Then
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rfin", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LastName", .DataType = GetType(String)})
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
    ''' This removes every 1098-T form of the current filer through the stored procedure. Any
    ''' failure is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()

        Try
            Dim sqlParams(2) As SqlParameter

            ' The stored procedure receives the form table name and the current filer id.
            sqlParams(0) = New SqlParameter("@FormTable", "IrsFormData1098T")
            sqlParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DbConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParams)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Walks DtImportedExcel three times: it normalizes and validates each row, removes the rows
    ''' found blank, then stamps the fixed bookkeeping values on every row that is left.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the catch knows the first row the failure may have left
        ' unvalidated.
        Dim rowIndex = 0
        Try

            Dim rowCount = DtImportedExcel.Rows.Count - 1
            Dim ValData As String

            For rowIndex = 0 To rowCount
                ' The builder is reset per row, so each row's Error text holds only its own
                ' messages after the "Error |" prefix.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' An empty country becomes "US", which later sends the row down the state and ZIP
                ' branch in ValidateFields, Modify and Update.
                If DtImportedExcel.Rows(rowIndex)("CountryCode").ToString = String.Empty Then

                    DtImportedExcel.Rows(rowIndex)("CountryCode") = "US"
                Else
                    ' A code the lookup can't find comes back empty, so the row then takes the
                    ' non-US branch with Province and PostalCode.
                    DtImportedExcel.Rows(rowIndex)("CountryCode") = GetCountry(DtImportedExcel.Rows(rowIndex)("CountryCode").ToString)
                End If

                ' The four checkbox columns are normalized in place, and ValidateFields then
                ' applies BooleanCheck to them again before Boolean.Parse.
                ValData = DtImportedExcel.Rows(rowIndex)("f9_bit").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex)("f9_bit") = ExcelUtil.BooleanCheck(ValData)
                ValData = DtImportedExcel.Rows(rowIndex)("f3_bit").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex)("f3_bit") = ExcelUtil.BooleanCheck(ValData)
                ValData = DtImportedExcel.Rows(rowIndex)("f7_bit").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex)("f7_bit") = ExcelUtil.BooleanCheck(ValData)
                ValData = DtImportedExcel.Rows(rowIndex)("f8_bit").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex)("f8_bit") = ExcelUtil.BooleanCheck(ValData)

                ' Each key holds a "|" and then a comma list of columns; a key with no "|" makes
                ' index 1 throw, and the catch then marks the remaining rows.
                Dim ValidationResults As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(rowIndex))
                For Each kvp As KeyValuePair(Of String, String) In ValidationResults

                    ' Example: a key "x|rfin,rname1" gives two fields, and if both columns exist
                    ' the same message is appended twice.
                    Dim listOfFields = kvp.Key.Split("|")(1).Split(",")

                    For Each cField In listOfFields

                        If DtImportedExcel.Columns.Contains(cField) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The row's Error receives the whole text built so far, so the last
                            ' field that matches leaves all of the row's messages in it.
                            DtImportedExcel.Rows(rowIndex)("Error") = StrErrorResult
                        End If
                    Next
                Next

                'If blank line confirmed, mark row deleted
                If DtImportedExcel.Rows(rowIndex)("rname1").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(rowIndex)("LastName").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(rowIndex)("Error").ToString = String.Empty Then
                    ' Only rows with no names and no errors are marked, so a row that has errors
                    ' but no name still goes to the error table instead of being dropped.
                    DtImportedExcel.Rows(rowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("rfin") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("rname1") = "Name_Missing"
                End If

            Next
            Threading.Thread.Sleep(100)

            ' Remove Blanks
            rowIndex = DtImportedExcel.Rows.Count - 1
            ' Walks backward so RemoveAt does not shift rows the loop has not reached yet.
            Do While rowIndex >= 0
                If DtImportedExcel.Rows(rowIndex)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(rowIndex)
                End If
                rowIndex -= 1
            Loop

            rowCount = DtImportedExcel.Rows.Count - 1
            rowIndex = 0
            For rowIndex = 0 To rowCount

                ' These values go on every surviving row, including rows that carry errors, so the
                ' error table also gets FilerId and FileType.
                DtImportedExcel.Rows(rowIndex)("IsVoid") = "False"
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = "False"
                ' The TaxYear column gets "2017", but UpdateTaxForm sends _BaseVM.SoftwareTaxYear
                ' to the form procedure and does not read this column.
                DtImportedExcel.Rows(rowIndex)("TaxYear") = "2017"
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = "False"
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = "False"
                DtImportedExcel.Rows(rowIndex)("IsFinished") = "True"
                DtImportedExcel.Rows(rowIndex)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet

            Next

            ' Only DefaultView is sorted; the Rows collection keeps its order, so every
            ' index-based loop in this class is unaffected.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"

            Threading.Thread.Sleep(100)

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = rowIndex To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try

    End Function

    ''' <summary>
    ''' Copies every row whose Error text starts with "Error" into DtError and hands the same
    ''' DtError object back through excelErrorTable.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            ' Cleared so a repeated call does not add duplicate error rows.
            DtError.Clear()
            Dim rowCount As Integer = DtImportedExcel.Rows.Count - 1
            Dim rowIndex As Integer = 0
            Dim StrErrorVal As String
            Dim NewErrorRow = DtError.NewRow()


            For rowIndex = 0 To rowCount
                ' Check Error Data
                StrErrorVal = String.Empty

                StrErrorVal = DtImportedExcel.Rows(rowIndex)("Error").ToString
                If StrErrorVal.Length > 0 Then
                    ' Relies on ValidateExcelData having run, when Error is either empty or starts
                    ' with "Error |"; a non-empty value shorter than five characters makes
                    ' Substring throw, and the catch ends the copy.
                    If StrErrorVal.Substring(0, 5) = "Error" Then
                        ' Current row "i" has error data, neet to add to dataerror table
                        NewErrorRow = DtError.NewRow

                        ' Copy all columns for DtImportedExcel row to DtError Row
                        NewErrorRow("FilerId") = DtImportedExcel.Rows(rowIndex)("FilerId")
                        NewErrorRow("rfin") = DtImportedExcel.Rows(rowIndex)("rfin").ToString
                        NewErrorRow("rname1") = DtImportedExcel.Rows(rowIndex)("rname1").ToString
                        NewErrorRow("LastName") = DtImportedExcel.Rows(rowIndex)("LastName").ToString
                        NewErrorRow("raddress1") = DtImportedExcel.Rows(rowIndex)("raddress1").ToString
                        NewErrorRow("raddress2") = DtImportedExcel.Rows(rowIndex)("raddress2").ToString
                        NewErrorRow("rcity") = DtImportedExcel.Rows(rowIndex)("rcity").ToString
                        NewErrorRow("rstate") = DtImportedExcel.Rows(rowIndex)("rstate").ToString
                        NewErrorRow("rzip") = DtImportedExcel.Rows(rowIndex)("rzip").ToString
                        NewErrorRow("FileType") = DtImportedExcel.Rows(rowIndex)("FileType").ToString
                        NewErrorRow("Error") = DtImportedExcel.Rows(rowIndex)("Error").ToString

                        '---add code to add new row
                        DtError.Rows.Add(NewErrorRow)

                    End If
                End If

            Next

            excelErrorTable = DtError

            Threading.Thread.Sleep(100)
        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try
        Return String.Empty

    End Function
    ''' <summary>
    ''' Drops every row with any Error text, marks the rest "1" as new, then marks "2" on each row
    ''' whose name key already matches a recipient of the current filer.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        ' Remove non Data Rows
        Dim i As Integer = DtImportedExcel.Rows.Count - 1

        Do While i >= 0

            ' At this point any non-empty Error means a validation failure, and those rows were
            ' already copied to DtError.
            If DtImportedExcel.Rows(i)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
            i -= 1

        Loop

        Dim rowIndex As Integer = 0
        Dim rowCount = DtImportedExcel.Rows.Count - 1

        For rowIndex = 0 To rowCount

            DtImportedExcel.Rows(rowIndex)("Error") = "1"

        Next

        Dim NewFirstName = String.Empty
        Dim NewMiddleName = String.Empty
        Dim NewLastName = String.Empty
        Dim NewName = String.Empty

        ' Check TaxId Against Existing Recipients
        Try
            Dim rowIndex1 = 0
            Dim rowCount1 = DtImportedExcel.Rows.Count - 1

            For rowIndex1 = 0 To rowCount1

                NewFirstName = DtImportedExcel.Rows(rowIndex1)("rfin").ToString
                NewMiddleName = DtImportedExcel.Rows(rowIndex1)("rname1").ToString
                NewLastName = DtImportedExcel.Rows(rowIndex1)("LastName").ToString
                ' Example: rfin "111", rname1 "Ann", LastName "Lee" give "111 Ann Lee"; with an
                ' empty rname1 the inner double space stays and only the ends are trimmed.
                NewName = NewFirstName + " " + NewMiddleName + " " + NewLastName

                NewName = NewName.Trim()
                ' Check Existing Recipient Records
                Dim sqlParams(2) As SqlParameter
                sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlParameter("@Number", NewName)
                Dim ds As DataSet = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)

                ' A row marked "2" no longer passes the "1" test in Modify and Update, so existing
                ' recipients found here are left unchanged there.
                If ds.Tables(0).Rows.Count > 0 Then

                    DtImportedExcel.Rows(rowIndex1)("Error") = "2"
                End If

            Next

        Catch ex As Exception
            ' not going to change model info
            MsgBox(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' Replaces the current filer's stored error rows with the rows now in DtError; the delete is
    ''' saved before the Try, so a failure after it leaves the old rows gone.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' Re-Fresh Error Table
        Dim Errors = From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id
        ' Removing first means a re-import never mixes old and new error rows for the same filer.
        _Context.ErrorExcels.RemoveRange(Errors)
        _Context.SaveChanges()

        Try
            Dim i = DtError.Rows.Count - 1
            Dim grpRecordCount As Integer = 0

            Dim ErrorExcel As ErrorExcel
            Do While i >= 0
                ' Numbering follows the backward walk: with three error rows, DtError row 2 gets
                ' RecordCountPerFiler 1 and row 0 gets 3.
                grpRecordCount = grpRecordCount + 1
                ErrorExcel = New ErrorExcel
                ErrorExcel.FilerId = CurrFilerVm.Id.ToString
                ErrorExcel.RecordCountPerFiler = grpRecordCount
                ErrorExcel.TaxId = DtError.Rows(i)("rfin").ToString
                ErrorExcel.FirstName = DtError.Rows(i)("rname1").ToString
                ErrorExcel.LastName = DtError.Rows(i)("LastName").ToString
                ErrorExcel.Address1 = DtError.Rows(i)("raddress1").ToString
                ErrorExcel.Address2 = DtError.Rows(i)("raddress2").ToString
                ErrorExcel.City = DtError.Rows(i)("rcity").ToString
                ErrorExcel.State = DtError.Rows(i)("rstate").ToString
                ErrorExcel.Zip = DtError.Rows(i)("rzip").ToString
                ErrorExcel.FileType = DtError.Rows(i)("FileType").ToString
                ErrorExcel.ValidationError = DtError.Rows(i)("Error").ToString

                _Context.ErrorExcels.Add(ErrorExcel)


                ' Each row is saved on its own, so a failure partway leaves the rows already saved
                ' in place.
                If _Context.ChangeTracker.HasChanges() Then
                    _Context.SaveChanges()
                End If
                i -= 1
            Loop

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' For each row marked "1", builds a RecipientVM from the row and saves it, first trying the
    ''' name key and then the encrypted tax id with names, and writes the matched recipient id into
    ''' the row's Error.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim StrValidationResults As New Dictionary(Of String, String)
        Dim ColumnDictionary As New Dictionary(Of String, String)()

        Try

            Dim strFirstName = String.Empty
            Dim strName = String.Empty
            Dim NewIndex As Integer = 0

            For Each row In DtImportedExcel.Rows

                ' "column" is an array of all the values from the fields specified in the entry key
                ' A column can be made of multiple actual values seperated by a comma.
                ' The array is just to match what might be a comma delimited list of columns to a
                ' single value error.
                Dim column As String() = row.ToString().Split("|")
                ' Modify Existing Recipient
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    ' Only rows marked "1" by DeleteExcelErrorData and given ClientId "1" by
                    ' ValidateExcelData are handled; once Error holds an id, a later pass skips
                    ' the row unless that id compares equal to "1".
                    NewIndex = DtImportedExcel.Rows.IndexOf(row)
                    ' The name key starts with the first 11 characters of rfin and names cut to
                    ' 41, so it matches the keys in DeleteExcelErrorData and PrepareData only
                    ' while the values fit those lengths.
                    strFirstName = StringUtil.GetLeft(row("rfin"), 11)

                    Dim recipientModifyVm As New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)

                    With recipientModifyVm

                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("CountryCode"), 2)

                        ' Example: "US" and "us" both take this branch; any other code, empty
                        ' included, uses the Province and PostalCode columns instead.
                        If StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("rstate"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 16)


                        ' TaxId keeps 12 characters of rfin, while the lookup key and the
                        ' encrypted tax id use 11.
                        .TaxId = StringUtil.GetLeft(row("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 4)

                        strName = strFirstName + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41)
                        .Description = strName

                    End With


                    strName = strFirstName + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41)
                    strName = strName.Trim()
                    ' Check Existing Recipient Records
                    Dim sqlParams(2) As SqlParameter
                    sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams(1) = New SqlParameter("@Number", strName)
                    ' The first column of the result is read as the recipient id and the second as
                    ' its business entity id.
                    Dim ds As DataSet = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                    Dim dt As DataTable = ds.Tables(0)
                    If dt.Rows.Count > 0 Then
                        DtImportedExcel(NewIndex).Item("Error") = ds.Tables(0).Rows(0).Item(0)
                        recipientModifyVm.Id = dt.Rows(0).Item(0)
                        recipientModifyVm.BusinessEntityId = dt.Rows(0).Item(1)
                        recipientModifyVm.Update()
                    Else
                        ' Look for BusinessentityId
                        Dim sqlParams1(5) As SqlParameter
                        ' The tax id is encrypted before lookup, so stored tax ids are compared in
                        ' encrypted form.
                        sqlParams1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strFirstName))
                        sqlParams1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("rname1"), 41))
                        sqlParams1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParams1(3) = New SqlParameter("@CompanyName", "")
                        sqlParams1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        ds = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams1)
                        If ds.Tables(0).Rows.Count > 0 Then

                            Dim sqlParams2(2) As SqlParameter

                            sqlParams2(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0).Item(0))
                            sqlParams2(1) = New SqlParameter("@FullName", strName)

                            ' When the entity is found, the recipient's full name is updated and
                            ' the procedure returns the recipient id, which replaces the row's
                            ' Error.
                            Dim dsUpdate = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams2)

                            DtImportedExcel(NewIndex).Item("Error") = dsUpdate.Tables(0).Rows(0).Item(0)
                            recipientModifyVm.Id = dsUpdate.Tables(0).Rows(0).Item(0)
                            recipientModifyVm.BusinessEntityId = ds.Tables(0).Rows(0).Item(0)
                        End If
                        ' Update runs whether or not an entity was found; with no match the view
                        ' model keeps Id 0 as built.
                        recipientModifyVm.Update()
                    End If
                    NewIndex += 1
                End If
            Next
            ' Saves any context changes made during the loop in one call after all rows.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If StrValidationResults.Count > 0 Then
            Return StrValidationResults
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' This has the same flow as Modify.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        ' Matches Modify except that the name key used for the lookup is strName from the With
        ' block without Trim.
        Dim StrValidationResults As New Dictionary(Of String, String)
        Dim ColumnDictionary As New Dictionary(Of String, String)()

        Try

            Dim strFirstName = String.Empty
            Dim strName = String.Empty
            Dim NewIndex As Integer = 0

            For Each row In DtImportedExcel.Rows

                ' "column" is an array of all the values from the fields specified in the entry key
                ' A column can be made of multiple actual values seperated by a comma.
                ' The array is just to match what might be a comma delimited list of columns to a
                ' single value error.
                Dim column As String() = row.ToString().Split("|")

                ' Modify Existing Recipient
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    NewIndex = DtImportedExcel.Rows.IndexOf(row)
                    strFirstName = StringUtil.GetLeft(row("rfin"), 11)

                    Dim recipientModifyVm As New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)

                    With recipientModifyVm

                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("CountryCode"), 2)

                        If StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("rstate"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 16)


                        .TaxId = StringUtil.GetLeft(row("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 4)

                        strName = strFirstName + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41)
                        .Description = strName

                    End With

                    ' Check Existing Recipient Records
                    Dim sqlParams(2) As SqlParameter
                    sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    ' Example: with an empty LastName the key is "111 Ann " with a trailing space,
                    ' whereas Modify, DeleteExcelErrorData and PrepareData trim it to "111 Ann".
                    sqlParams(1) = New SqlParameter("@Number", strName)
                    Dim ds As DataSet = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                    Dim dt As DataTable = ds.Tables(0)

                    If dt.Rows.Count > 0 Then

                        DtImportedExcel(NewIndex).Item("Error") = ds.Tables(0).Rows(0).Item(0)
                        recipientModifyVm.Id = dt.Rows(0).Item(0)
                        recipientModifyVm.BusinessEntityId = dt.Rows(0).Item(1)
                        recipientModifyVm.Update()
                    Else
                        ' Look for BusinessentityId
                        Dim sqlParams1(5) As SqlParameter
                        sqlParams1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strFirstName))
                        sqlParams1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("rname1"), 41))
                        sqlParams1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParams1(3) = New SqlParameter("@CompanyName", "")
                        sqlParams1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        ds = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams1)
                        If ds.Tables(0).Rows.Count > 0 Then

                            Dim sqlParams2(2) As SqlParameter

                            sqlParams2(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0).Item(0))
                            sqlParams2(1) = New SqlParameter("@FullName", strName)

                            Dim dsUpdate = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams2)

                            DtImportedExcel(NewIndex).Item("Error") = dsUpdate.Tables(0).Rows(0).Item(0)
                            recipientModifyVm.Id = dsUpdate.Tables(0).Rows(0).Item(0)
                            recipientModifyVm.BusinessEntityId = ds.Tables(0).Rows(0).Item(0)
                        End If
                        recipientModifyVm.Update()
                    End If
                    NewIndex += 1
                End If
            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If StrValidationResults.Count > 0 Then
            Return StrValidationResults
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Does no work and reports success with an empty string.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return String.Empty

    End Function

    ''' <summary>
    ''' Must run after recipients are saved, since the name key lookup only finds recipients that
    ''' already exist for the current filer.
    ''' </summary>
    Public Overrides Sub PrepareData()

        Dim strFirstName As String
        Dim strMiddleName As String
        Dim strLastName As String
        Dim strName As String

        Try

            ' Error is replaced by the matching recipient id so that UpdateTaxForm can read it.
            ' Rows without a match get 0, so their marker is not read as a recipient id.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                strFirstName = DtImportedExcel(i)("rfin").ToString()
                strMiddleName = DtImportedExcel(i)("rname1").ToString()
                strLastName = DtImportedExcel(i)("LastName").ToString()
                strName = strFirstName + " " + strMiddleName + " " + strLastName

                strName = strName.Trim()

                ' Check Existing Recipient Records
                Dim sqlParams(2) As SqlParameter
                sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlParameter("@Number", strName)
                ' The key is built as in DeleteExcelErrorData: full rfin, rname1 and LastName
                ' joined by spaces and trimmed.
                Dim newTbl As DataTable = DBUtils.ExecuteDataset(DbConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams).Tables(0)

                If newTbl.Rows.Count > 0 Then
                    DtImportedExcel(i)("Error") = newTbl.Rows(0).Item(0)
                Else
                    DtImportedExcel(i)("Error") = "0"
                End If
            Next
        Catch ex As Exception

            ' A failing lookup ends the loop, so later rows keep their earlier Error value, which
            ' may be a marker such as "1".
            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Saves one 1098-T form per row through SaveForm1098T, numbering each form's ClientId one past
    ''' the highest existing ClientId of that recipient.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try

            For Each row In DtImportedExcel.Rows

                'Save New Form
                Dim formNew = row
                ' Error must hold a numeric recipient id by this point, since CInt throws on text
                ' such as "Error |...". PrepareData writes the id only for rows whose name key
                ' matches a recipient, so recipients must be saved first; the others hold 0 and
                ' get no form.
                Dim RId = CInt(Trim(row("Error").ToString))
                If RId = 0 Then Continue For
                ' Ordering by length and then text gives numeric order for digit strings: with "9"
                ' and "10" stored, "10" is chosen, and the new ClientId is 11.
                Dim form = (From form1 In _Context.IrsFormData1098t Where form1.RecipientId = RId Order By form1.ClientId.Length Descending, form1.ClientId Descending Take 1 Select LastClientId = form1.ClientId).FirstOrDefault()

                Dim ClientID As String

                ' A recipient with no forms yet starts at 1; the integer is stored in the String
                ' as its digits.
                If String.IsNullOrWhiteSpace(form) Then
                    ClientID = 1
                Else
                    ' A stored ClientId that is not an integer makes Parse throw, and the catch
                    ' ends the whole loop.
                    ClientID = Integer.Parse(form) + 1
                End If

                Dim column As String() = row.ToString().Split("|")

                Dim sqlParams(20) As SqlParameter
                sqlParams(0) = New SqlParameter("@IsEFIle", "False")
                sqlParams(1) = New SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                ' Amounts are cut to the 14 characters ValidateFields checks.
                sqlParams(2) = New SqlParameter("@AmtTuition", StringUtil.GetLeft(row("f1"), 14))
                sqlParams(3) = New SqlParameter("@AmtRelatedExpenses", StringUtil.GetLeft(row("f2"), 14))
                sqlParams(4) = New SqlParameter("@AmtAdjustments", StringUtil.GetLeft(row("f4"), 14))
                sqlParams(5) = New SqlParameter("@AmtGrants", StringUtil.GetLeft(row("f5"), 14))
                sqlParams(6) = New SqlParameter("@AmtAdjustpriorYear", StringUtil.GetLeft(row("f6"), 14))
                sqlParams(7) = New SqlParameter("@AmtRefund", StringUtil.GetLeft(row("f10"), 14))
                ' An empty flag becomes "False"; any other value is uppercased and cut to five
                ' characters, the length of "FALSE".
                sqlParams(8) = New SqlParameter("@IsReportMethod", StringUtil.GetLeft(If(UCase(row("f3_bit").ToString) = "", "False", UCase(row("f3_bit").ToString)), 5))
                sqlParams(9) = New SqlParameter("@IsGraduate", StringUtil.GetLeft(If(UCase(row("f9_bit").ToString) = "", "False", UCase(row("f9_bit").ToString)), 5))
                sqlParams(10) = New SqlParameter("@IsAcademicPeriod", StringUtil.GetLeft(If(UCase(row("f7_bit").ToString) = "", "False", UCase(row("f7_bit").ToString)), 5))
                sqlParams(11) = New SqlParameter("@IsHalfTime", StringUtil.GetLeft(If(UCase(row("f8_bit").ToString) = "", "False", UCase(row("f8_bit").ToString)), 5))
                ' The tax year comes from _BaseVM.SoftwareTaxYear, not from the row's TaxYear
                ' column.
                sqlParams(12) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                sqlParams(13) = New SqlParameter("@IsFinished", "True")
                sqlParams(14) = New SqlParameter("@ClientId", ClientID)
                sqlParams(15) = New SqlParameter("@IsVoid", "False")
                sqlParams(16) = New SqlParameter("@IsPrinted", "False")
                sqlParams(17) = New SqlParameter("@IsCorrected", "False")
                sqlParams(18) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(row("raccountno"), 20))
                sqlParams(19) = New SqlParameter("@IsEdit", "False")
                sqlParams(20) = New SqlParameter("@IsSolicitedTIN", StringUtil.GetLeft(If(UCase(row("RFINcert").ToString) = "", "False", UCase(row("RFINcert").ToString)), 5))

                ' Each form is saved on its own call, so forms saved before a failure stay saved.
                DBUtils.ExecuteNonQuery(DbConnString, CommandType.StoredProcedure, "SaveForm1098T", sqlParams)

            Next

        Catch ex As Exception
            ' The message box shows the first failure, and the rows after it get no form.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try

    End Function

    ''' <summary>
    ''' Builds a recipient and a 1098-T view model from the raw row and returns the validator's
    ''' results, whose keys ValidateExcelData splits on "|" and ",".
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim newrecipient As New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)
        newrecipient.TaxId = drImportedExcel("rfin").ToString()
        newrecipient.PersonNameFirst = drImportedExcel("rname1").ToString()
        newrecipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString()
        newrecipient.PersonNameLast = drImportedExcel("LastName").ToString()
        newrecipient.PersonNameSuffix = drImportedExcel("Suffix").ToString()
        ' A fresh AddressInfo is set before its fields are filled, so the view model's own address
        ' object is not reused.
        newrecipient.EntityAddress = New AddressInfo
        newrecipient.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString()
        newrecipient.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString()
        newrecipient.EntityAddress.City = drImportedExcel("rcity").ToString()
        newrecipient.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString()
        newrecipient.Phone.Number = drImportedExcel("rphone").ToString()
        ' The US test ignores case, as the lower-case test in Modify and Update does.
        If UCase(newrecipient.EntityAddress.CountryCode) = "US" Then
            newrecipient.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString()
            newrecipient.EntityAddress.PostalCode = drImportedExcel("rzip").ToString()
        Else
            newrecipient.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString()
            newrecipient.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString()
        End If


        Dim newTaxForm As New IrsForm1098TVM(newrecipient)
        ' BooleanCheck must return text that Boolean.Parse accepts; anything else throws and lands
        ' in the catch of ValidateExcelData.
        newTaxForm.IsMethod = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f3_bit").ToString.ToUpper()))
        newTaxForm.IsGraduate = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f9_bit").ToString.ToUpper()))
        newTaxForm.IsBegininJanuary = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f7_bit").ToString.ToUpper()))
        newTaxForm.IsHalfTime = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f8_bit").ToString.ToUpper()))
        newTaxForm.AmtInsrefund = StringUtil.GetLeft(drImportedExcel("f10").ToString(), 14)
        newTaxForm.AmtAmountsBilled = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 14)
        newTaxForm.AmtAdjustmentsYear = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 14)
        newTaxForm.AmtQualifiledReceived = StringUtil.GetLeft(drImportedExcel("f1").ToString(), 14)
        newTaxForm.AmtScholarships = StringUtil.GetLeft(drImportedExcel("f5").ToString(), 14)
        newTaxForm.AmtAdjustCsholarships = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 14)


        Dim newValidator As New Form1098TValidator
        ' Validation runs on view model values only; no database write happens here.
        Return newValidator.ValidImport(newTaxForm)

    End Function
End Class
