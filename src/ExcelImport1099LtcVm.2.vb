' Imports a 1099-LTC Excel template into the local SQLite tax database for one filer, turning each
' worksheet row into a recipient and a long-term care form. The rows live in DtImportedExcel, and
' its added "Error" column carries each row's state from step to step. After ValidateExcelData it
' is empty or an "Error |" message. After DeleteExcelErrorData it is "1" or "2", and after Modify,
' Update or PrepareData it is a recipient id or "0". GetExcelData fills the table and adds the
' columns every later step writes to, GetImportErrorData copies failed rows into DtError for
' SaveToErrorExcel, and UpdateTaxForm reads the ids left in "Error" to insert the forms.
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports System.IO
Imports System.Globalization
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging

Public Class ExcelImport1099LtcVm
    Inherits BaseExcelImport
    ''' <summary>
    ''' Used as the worksheet name ReadExcelFile reads, as the FileType value written to every
    ''' imported row, and as the template name in GetExcelData's error message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099LTC"
    ''' <summary>
    ''' Number of template rows above the data. GetExcelData adds it to the requested record count
    ''' before reading, and RemoveImportInstructionRows strips rows from the top based on it.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 2
    ''' <summary>
    ''' Column width handed to ReadExcelFile together with TotalRows.
    ''' </summary>
    Protected Property TotalColumns As Integer = 31
    Public Shared Property Message As String
    ''' <summary>
    ''' Reached through its backing field _CurrMdiHostVm and passed to every RecipientVm this class
    ''' creates, in Modify, Update and ValidateFields.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <summary>
    ''' Left empty; this import's settings come from the property initializers above.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' Returns the country code upper-cased when a lkupCountries row has that code. With no match,
    ''' or when the lookup itself fails, the result is "UN". ValidateExcelData writes the result
    ''' back into COUNTRYCODE, so later steps compare against "US" or an upper-cased code.
    ''' </summary>
    Public Function GetCountry(countryCode As String) As String
        Try
            Dim country = Context.lkupCountries.Where(Function(form) form.Code = countryCode).Select(Of String)(Function(form) form.Name).FirstOrDefault()
            If country.ToString IsNot Nothing Then
                Return countryCode.ToUpper()
            Else
                Return "UN"
            End If
        Catch ex As Exception
            Return "UN"
        End Try
    End Function

    ''' <summary>
    ''' Loads the chosen workbook into DtImportedExcel and prepares it for validation. It returns an
    ''' empty string on success and a user-facing message on any failure. The cleaned table is
    ''' handed back through excelDataTable.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim workSheetName As String
        Dim strError As String = String.Empty

        Try
            ' The workbook is copied to a fixed temp name, so each import replaces the previous
            ' copy and every read below works on the copy rather than the user's file.
            If File.Exists(BaseVm.TempFolderPath & "excel.xlsx") Then
                File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If
            FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")
            ' From here on strError holds the temp copy's path, not an error text. The outer Catch
            ' uses it to delete the copy.
            strError = BaseVm.TempFolderPath & "excel.xlsx"
            'Open XML Excel file to read title.
            Dim spreadsheetDoc As SpreadsheetDocument
            Try
                ' Opened read-only (False) only to read the package Title. A file that is not a
                ' valid Open XML package is rejected here with a message, not an exception.
                spreadsheetDoc = SpreadsheetDocument.Open(strError, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' The document Title must exist and contain BaseVm.SoftwareTaxYear. A workbook without
            ' a Title, or one made for another tax year, is refused with the "get the template"
            ' message before any rows are read.
            workSheetName = spreadsheetDoc.PackageProperties.Title
            If workSheetName IsNot Nothing Then
                ' Closed before ReadExcelFile reads the same temp copy.
                spreadsheetDoc.Close()
                If workSheetName.ToString.Contains(BaseVm.SoftwareTaxYear) Then

                    ' The read covers the data rows plus the instruction rows; for example,
                    ' countOfRecords = 100 gives TotalRows = 102.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Cleared so that rows from an earlier import in this instance do not
                        ' remain in the table.
                        DtImportedExcel.Clear()
                        ReadExcelFile(strError, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " & NameOfExcelWorksheet & " template."
                    End Try

                    ' Zero rows means the worksheet produced nothing to import, so the file is
                    ' refused.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If
                    ' The order matters: instruction rows are dropped before the bookkeeping
                    ' columns and the error table are created. The result of DeleteExtraNum is
                    ' what the caller receives.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                spreadsheetDoc.Close()
                Return "Please get the template and try again."
            End If


        Catch ex As Exception
            Try
                ' Removing the temp copy is best-effort, and a failure to delete it is ignored so
                ' that the original exception message is still shown and returned.
                Kill(strError)
            Catch exx As Exception
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every exit path, including the early Returns inside the Try.
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Strips the template's instruction rows from the top of DtImportedExcel. Problems are
    ''' reported through the returned text, and exceptions are swallowed.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' A missing table, or one with fewer rows than CountOfInstructionRows, returns a
            ' message instead of removing anything.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", NameOf(RemoveImportInstructionRows))
            Else
                ' With CountOfInstructionRows = 2 the loop runs once, for i = 0, and removes only
                ' the first row. Counting downward keeps the lower indexes valid if more rows are
                ' ever removed.
                For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                    DtImportedExcel.Rows.RemoveAt(i)
                Next
            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the bookkeeping columns that ValidateExcelData and the save steps fill. The check on
    ''' "Error" keeps a second call from adding them again, which DataColumnCollection.Add would
    ''' reject with a duplicate-name exception.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataTableFields))
        Else
            If Not DtImportedExcel.Columns.Contains("Error") Then
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                ' FilerId is the only integer column. The others are strings, so the numbers 0 and
                ' 1 written later are stored as text, which is why later code compares "Error" and
                ' "ClientId" with "1".
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines DtError with the columns that GetImportErrorData fills and SaveToErrorExcel reads.
    ''' As in the method above, the check on "Error" keeps a repeat call from adding the columns
    ''' twice.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataErrors))
        Else
            If Not DtError.Columns.Contains("Error") Then
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "TIN", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "NAME2", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "CITY", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "STATE", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ZIP", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            End If
        End If
        Return String.Empty
    End Function

    Public Overrides Sub DeleteData()
        Try
            Dim paramInfo(2) As SQLiteParameter
            paramInfo(0) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Delete1099LtcByFiler, paramInfo)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes each row in place, validates it, and records failures in "Error". It then drops
    ''' empty sheet lines and stamps defaults on every remaining row. It returns an empty string on
    ''' success, or the exception text after marking the rows not yet reached.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim rowIndex As Integer
        Try
            Dim state As String
            Dim accNum As String
            Dim boolValue As String
            Dim validationErrors As Dictionary(Of String, String)
            Dim fieldNames() As String
            Dim fieldName As String

            For rowIndex = 0 To DtImportedExcel.Rows.Count - 1
                'Because we create the object twice(Datatable and Model)
                'we have to clear the Error at beginning.
                StrErrorResult.Clear()
                ' Every message for this row is appended after this prefix, so a failing row reads
                ' like "Error |msg1|msg2|". GetImportErrorData picks out failed rows by the
                ' leading "Error".
                StrErrorResult.Append("Error |")
                'Check and modify COUNTRYCODE
                If DtImportedExcel.Rows(rowIndex)("COUNTRYCODE").ToString() = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(rowIndex)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(rowIndex)("COUNTRYCODE").ToString())
                End If

                'Check and modify State
                state = DtImportedExcel.Rows(rowIndex)("STATE").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex)("STATE") = state

                'Check and modify ACCOUNT_NO
                accNum = DtImportedExcel.Rows(rowIndex)("ACCOUNT_NO").ToString.ToUpper
                ' The account number is upper-cased before StringUtil.AlphaNumericOnly filters it,
                ' and the filtered text replaces the cell.
                DtImportedExcel.Rows(rowIndex)("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(accNum)

                'Check and modify BOX3_PERDIEM
                boolValue = DtImportedExcel.Rows(rowIndex)("BOX3_PERDIEM").ToString().ToUpper()
                ' Each of the five check-box columns is upper-cased and passed to
                ' ExcelUtil.BooleanCheck. Its result replaces the cell before validation and
                ' before UpdateTaxForm reads it.
                DtImportedExcel.Rows(rowIndex)("BOX3_PERDIEM") = ExcelUtil.BooleanCheck(boolValue)

                'Check and modify BOX3_REIMBURSED
                boolValue = DtImportedExcel.Rows(rowIndex)("BOX3_REIMBURSED").ToString().ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX3_REIMBURSED") = ExcelUtil.BooleanCheck(boolValue)

                'Check and modify BOX4
                boolValue = DtImportedExcel.Rows(rowIndex)("BOX4").ToString().ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX4") = ExcelUtil.BooleanCheck(boolValue)

                'Check and modify BOX5_CHRONICALLY
                boolValue = DtImportedExcel.Rows(rowIndex)("BOX5_CHRONICALLY").ToString().ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX5_CHRONICALLY") = ExcelUtil.BooleanCheck(boolValue)

                'Check and modify BOX5_TERMINALLY
                boolValue = DtImportedExcel.Rows(rowIndex)("BOX5_TERMINALLY").ToString().ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX5_TERMINALLY") = ExcelUtil.BooleanCheck(boolValue)

                'Validate fields and assemble error messages if invalid
                validationErrors = ValidateFields(DtImportedExcel.Rows(rowIndex))
                For Each item As KeyValuePair(Of String, String) In validationErrors
                    ' Only the part after the first '|' is used. For a key like "K|TIN,ZIP" the
                    ' names are TIN and ZIP, and the message is appended once for each of them
                    ' that exists as a column.
                    fieldNames = item.Key.Split("|")(1).Split(",")
                    For Each fieldName In fieldNames
                        If DtImportedExcel.Columns.Contains(fieldName) = True Then
                            StrValidationResult = item.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The cell is rewritten on every append, so it always holds the full
                            ' prefix and all messages gathered so far.
                            DtImportedExcel.Rows(rowIndex)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first, last or company name and no validation error counts as an
                ' empty sheet line. The placeholder values set here mark it so that the next loop
                ' removes it.
                If DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(rowIndex)("NAME2").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(rowIndex)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("TIN") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(rowIndex)("NAME2") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            ' Walked from the end so that RemoveAt does not shift rows that are still to be
            ' checked.
            For rowIndex = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(rowIndex)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(rowIndex)
                End If
            Next
            ' Defaults are written to every remaining row, failed ones included. ClientId "1" is
            ' the value that Modify and Update require before they save a recipient.
            For rowIndex = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(rowIndex)("IsVoid") = 0
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = 0
                DtImportedExcel.Rows(rowIndex)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = 0
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = 0
                DtImportedExcel.Rows(rowIndex)("IsFinished") = 1
                DtImportedExcel.Rows(rowIndex)("FilerId") = FilerId
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet
            Next

            'Sort the datatable. 
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = rowIndex To DtImportedExcel.Rows.Count - 1
                ' Rows that already carry text, such as earlier validation errors, keep it.
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            ' The exception text is both shown and returned, so the caller sees a non-empty result
            ' as failure.
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies every row that failed validation into DtError, in a single address shape, and hands
    ''' DtError back through excelErrorTable.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Only the rows are removed, and the columns from CreateImportDataErrors stay, so
            ' repeated calls do not pile up old errors.
            DtError.Clear()
            Dim errorStr As String
            Dim dr As DataRow
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                errorStr = DtImportedExcel.Rows(i)("Error").ToString
                ' Only texts starting with "Error" are failures. An empty cell is a valid row, and
                ' "Blank" rows were already removed during validation.
                If errorStr.Length > 0 Then
                    If errorStr.Substring(0, 5) = "Error" Then
                        dr = DtError.NewRow()
                        dr("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                        dr("TIN") = DtImportedExcel.Rows(i)("TIN").ToString
                        dr("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                        dr("NAME2") = DtImportedExcel.Rows(i)("NAME2").ToString
                        dr("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString
                        dr("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString
                        dr("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString
                        dr("CITY") = DtImportedExcel.Rows(i)("CITY").ToString
                        ' Foreign rows report PROVINCE and POSTALCODE in the STATE and ZIP
                        ' columns, so DtError holds one address layout for both cases. Validation
                        ' has already turned COUNTRYCODE into "US", "UN" or an upper-cased code,
                        ' so this plain comparison applies.
                        If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString = "US" Then
                            dr("STATE") = DtImportedExcel.Rows(i)("STATE").ToString
                            dr("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString
                        Else
                            dr("STATE") = DtImportedExcel.Rows(i)("PROVINCE").ToString
                            dr("ZIP") = DtImportedExcel.Rows(i)("POSTALCODE").ToString
                        End If
                        dr("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                        dr("Error") = DtImportedExcel.Rows(i)("Error").ToString
                        DtError.Rows.Add(dr)
                    End If
                End If
            Next
            ' The caller receives DtError itself, not a copy, so SaveToErrorExcel and the caller
            ' see the same rows.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        ' Returns an empty string even when the Catch ran; failures are reported only through the
        ' message box.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps only the rows that passed validation and tags each one as new ("1") or already stored
    ''' for this filer ("2"). Modify and Update act only on rows tagged "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' Any text in "Error" means the row failed, so it is removed. The loop walks from the
            ' end so that removals keep the remaining indexes valid.
            If Not DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' From here on "Error" serves as a status flag rather than a message.
            DtImportedExcel.Rows(j)("Error") = "1"
        Next
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                Dim TIN As String
                Dim FName As String
                Dim LName As String
                Dim Name2 As String

                TIN = DtImportedExcel.Rows(i)("TIN").ToString
                FName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                LName = DtImportedExcel.Rows(i)("LASTNAME").ToString
                Name2 = DtImportedExcel.Rows(i)("NAME2").ToString
                ' The lookup key is TIN, first, last and company name joined by spaces. For
                ' example, TIN 99, Ann, Lee and an empty company give "99 Ann Lee". Only the ends
                ' of the joined text are trimmed here, so spaces inside the cells remain.
                Dim rName = TIN + " " + FName + " " + LName + " " + Name2
                rName = rName.Trim

                'Check whether the combination of TAXID, FIRSTNAME, LASTNAME of recipient are already exist in the DB or not.
                Dim paramInfo(2) As SQLiteParameter
                paramInfo(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i)("FilerId").ToString)
                paramInfo(1) = New SQLiteParameter("@Number", rName)
                Dim dtSearch As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, paramInfo).Tables(0)
                ' A match means this filer already has a recipient with this key, so the row is
                ' tagged "2" and Modify and Update pass it by.
                If dtSearch.Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                End If
            Next
        Catch exp As Exception
            ' A failed query ends the loop. Rows already checked keep their tags, and the rest
            ' stay "1".
            MsgBox(exp.Message)
        End Try

        Return String.Empty
    End Function

    '==========================================================
    '  Save the error data of the Excel import to the database
    '==========================================================
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' This filer's earlier error records are deleted and saved before the new ones are
        ' written, so the table holds only the latest import's errors. This step runs outside the
        ' Try, so a database failure here reaches the caller.
        Context.ErrorExcels.RemoveRange(
        From x In Context.ErrorExcels
        Where x.FilerId = FilerId)

        Context.SaveChanges()

        Try

            Dim errCount As Integer = DtError.Rows.Count - 1
            Dim errModel As ErrorExcel
            Dim iRowNum As Integer = 0
            ' DtError is walked from its last row back, so RecordCountPerFiler 1 goes to the last
            ' error row. With three rows, indexes 2, 1 and 0 get the numbers 1, 2 and 3.
            For i As Integer = errCount To 0 Step -1
                iRowNum = iRowNum + 1
                errModel = New ErrorExcel()
                errModel.FilerId = CurrFilerVm.Id.ToString
                errModel.RecordCountPerFiler = iRowNum
                errModel.TaxId = DtError.Rows(i)("TIN").ToString
                errModel.FirstName = DtError.Rows(i)("FIRSTNAME").ToString
                errModel.LastName = DtError.Rows(i)("LASTNAME").ToString
                errModel.CompanyName = DtError.Rows(i)("NAME2").ToString
                errModel.Address1 = DtError.Rows(i)("ADDRESS1").ToString
                errModel.Address2 = DtError.Rows(i)("ADDRESS2").ToString
                errModel.City = DtError.Rows(i)("CITY").ToString
                errModel.State = DtError.Rows(i)("STATE").ToString
                errModel.Zip = DtError.Rows(i)("ZIP").ToString
                errModel.FileType = DtError.Rows(i)("FileType").ToString
                errModel.ValidationError = DtError.Rows(i)("Error").ToString

                ' Each record is added and saved in its own new context. Inside the Using block
                ' the name Context refers to this local, not to the class's Context used above.
                Using Context As New TaxSoftwareDBModelContainer
                    Context.ErrorExcels.Add(errModel)
                    If Context.ChangeTracker.HasChanges Then Context.SaveChanges()
                End Using
            Next
            MyMsg.FlushMemory()
            DtError.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Saves a recipient for each row tagged "1" with ClientId "1", then writes that recipient's id
    ''' into "Error" for UpdateTaxForm. It returns the dictionary from the last recipient.Update
    ''' call, or Nothing when that dictionary is empty.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim StrZipResult As String
        ' en-US TextInfo without user overrides, used to title-case foreign province names
        ' regardless of the machine's culture.
        Dim cultInfo As CultureInfo = New CultureInfo("en-US", False)
        Dim txtInfo As Globalization.TextInfo = cultInfo.TextInfo
        Try
            Dim inx As Integer = 0
            For Each excelRow As DataRow In DtImportedExcel.Rows
                If excelRow("Error") = "1" AndAlso excelRow("ClientId") = "1" Then
                    ' The tax id is cut to 11 characters and trimmed; a 12-character value loses
                    ' its last character. This cut value starts the lookup key and is what gets
                    ' encrypted for the entity search.
                    Dim tempTIN As String = StringUtil.GetLeft(excelRow("TIN"), 11).Trim
                    Dim recipient As New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)
                    With recipient
                        ' Cell values are cut to field widths before trimming: 40 for names,
                        ' address lines and city, 2 for country and US state, 10 for ZIP, 25 for
                        ' province, 15 for phone and foreign postal code, 1 for middle name and 3
                        ' for suffix.
                        .EntityName2 = StringUtil.GetLeft(excelRow("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(excelRow("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(excelRow("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(excelRow("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(excelRow("COUNTRYCODE"), 2)).Trim
                        ' The US test compares the first two characters case-insensitively. Any
                        ' other country takes PROVINCE, lowered and title-cased, and maps it
                        ' through GetProvince for that country code; for example, "ONTARIO"
                        ' becomes "Ontario" before the lookup.
                        If StringUtil.GetLeft(excelRow("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(excelRow("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(excelRow("ZIP"), 10).Trim
                        Else
                            StrZipResult = StringUtil.GetLeft(excelRow("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(excelRow("CountryCode"), 2).ToUpper, txtInfo.ToTitleCase(StrZipResult))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(excelRow("POSTALCODE"), 15)
                        End If
                        .Phone.Number = StringUtil.GetLeft(excelRow("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(excelRow("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(excelRow("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(excelRow("SUFFIX"), 3).Trim
                        ' Description gets the same text as the lookup key built below, joined
                        ' from the cut and trimmed parts.
                        Dim fullName As String = tempTIN + " " + StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("NAME2"), 40).Trim
                        .Description = fullName.Trim
                    End With
                    Dim fullname2 As String = tempTIN + " " + StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("NAME2"), 40).Trim
                    fullname2 = fullname2.Trim
                    Dim paramInfo(2) As SQLiteParameter
                    paramInfo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    paramInfo(1) = New SQLiteParameter("@Number", fullname2)
                    ' When this filer already has a recipient with the same key, it is updated in
                    ' place. Its id, from the first column, goes into "Error", and the second
                    ' column gives its business entity id.
                    Dim dtSearch As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, paramInfo).Tables(0)
                    If dtSearch.Rows.Count > 0 Then
                        excelRow.Item("Error") = dtSearch.Rows(0).Item(0)
                        recipient.Id = dtSearch.Rows(0).Item(0)
                        recipient.BusinessEntityId = dtSearch.Rows(0).Item(1)
                        result = recipient.Update()
                        dtSearch.Dispose()
                    Else
                        ' With no key match, an existing entity is searched by encrypted tax id
                        ' and names. The query is chosen by whether a company name is present.
                        Dim paramInfoApp(5) As SQLiteParameter
                        paramInfoApp(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(tempTIN))
                        paramInfoApp(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim)
                        paramInfoApp(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim)
                        paramInfoApp(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(excelRow("NAME2"), 40).Trim)
                        paramInfoApp(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsResult As DataSet
                        If String.IsNullOrEmpty(StringUtil.GetLeft(excelRow("NAME2"), 40).Trim) Then
                            dsResult = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, paramInfoApp)
                        Else
                            dsResult = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, paramInfoApp)
                        End If
                        ' When an entity is found, UpdateRecipient runs with the entity id and the
                        ' key text and returns a recipient id in its first cell. That id is
                        ' written into "Error" and set on the view model before the update below.
                        If dsResult.Tables(0).Rows.Count > 0 Then
                            Dim paramInfoUpdate(2) As SQLiteParameter
                            paramInfoUpdate(0) = New SQLiteParameter("@RecipientEntityId", dsResult.Tables(0).Rows(0).Item(0))
                            paramInfoUpdate(1) = New SQLiteParameter("@FullName", fullname2)
                            Dim dsSaveRecipient As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, paramInfoUpdate)
                            excelRow.Item("Error") = dsSaveRecipient.Tables(0).Rows(0).Item(0)
                            recipient.Id = dsSaveRecipient.Tables(0).Rows(0).Item(0)
                            recipient.BusinessEntityId = dsResult.Tables(0).Rows(0).Item(0)
                            dsResult.Tables(0).Dispose()
                            dsSaveRecipient.Tables(0).Dispose()
                        End If
                        ' With no entity found, recipient.Update runs with Id still 0.
                        result = recipient.Update()
                        ' If Update reported messages and left Id at 0, "Error" becomes "0", and
                        ' UpdateTaxForm skips that row.
                        If result.Count > 0 AndAlso recipient.Id = 0 Then excelRow("Error") = "0"
                    End If
                    inx += 1
                    MyMsg.FlushMemory()
                End If
            Next
            Using Content = New TaxSoftwareDBModelContainer
                Content.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        ' result is replaced on every row, so only the last recipient.Update outcome is returned.
        ' An empty dictionary becomes Nothing.
        If result.Count > 0 Then
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the same recipient save as Modify on rows tagged "1" with ClientId "1", writing a
    ''' recipient id or "0" into "Error" for UpdateTaxForm. The foreign postal code is trimmed here
    ''' as well. The return value follows the same rule: the last Update's dictionary, or Nothing
    ''' when it is empty.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim strZip As String
        Dim cultInfo As CultureInfo = New CultureInfo("en-US", False)
        Dim txtInfo As Globalization.TextInfo = cultInfo.TextInfo
        Try
            Dim inx As Integer = 0
            For Each excelRow As DataRow In DtImportedExcel.Rows
                If excelRow("Error") = "1" AndAlso excelRow("ClientId") = "1" Then
                    Dim tempTIN As String = StringUtil.GetLeft(excelRow("TIN"), 11).Trim
                    Dim recipient As New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)
                    Dim fullName As String
                    With recipient
                        .EntityName2 = StringUtil.GetLeft(excelRow("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(excelRow("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(excelRow("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(excelRow("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(excelRow("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(excelRow("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(excelRow("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(excelRow("ZIP"), 10).Trim
                        Else
                            strZip = StringUtil.GetLeft(excelRow("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(excelRow("CountryCode"), 2).ToUpper, txtInfo.ToTitleCase(strZip))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(excelRow("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(excelRow("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(excelRow("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(excelRow("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(excelRow("SUFFIX"), 3).Trim
                        fullName = tempTIN + " " + StringUtil.GetLeft(excelRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(excelRow("NAME2"), 40).Trim
                        .Description = fullName.Trim
                    End With
                    Dim paramInfo(2) As SQLiteParameter
                    paramInfo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    ' The trimmed fullName is used both as Description and as the lookup key, so
                    ' both carry the same text.
                    paramInfo(1) = New SQLiteParameter("@Number", fullName.Trim)
                    Dim dtSearch As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, paramInfo).Tables(0)
                    If dtSearch.Rows.Count > 0 Then
                        excelRow.Item("Error") = dtSearch.Rows(0).Item(0)
                        recipient.Id = dtSearch.Rows(0).Item(0)
                        recipient.BusinessEntityId = dtSearch.Rows(0).Item(1)
                        result = recipient.Update()
                    Else
                        Dim paramInfoApp(5) As SQLiteParameter
                        paramInfoApp(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(tempTIN))
                        paramInfoApp(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(excelRow("FirstName"), 40).Trim)
                        paramInfoApp(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(excelRow("LastName"), 40).Trim)
                        paramInfoApp(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(excelRow("NAME2"), 40).Trim)
                        paramInfoApp(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsResult As DataSet
                        If String.IsNullOrEmpty(StringUtil.GetLeft(excelRow("NAME2"), 40).Trim) Then
                            dsResult = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, paramInfoApp)
                        Else
                            dsResult = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, paramInfoApp)
                        End If
                        If dsResult.Tables(0).Rows.Count > 0 Then
                            Dim paramInfoUpdate(2) As SQLiteParameter
                            paramInfoUpdate(0) = New SQLiteParameter("@RecipientEntityId", dsResult.Tables(0).Rows(0).Item(0))
                            paramInfoUpdate(1) = New SQLiteParameter("@FullName", fullName.Trim)
                            Dim dsSaveRecipient As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, paramInfoUpdate)
                            excelRow.Item("Error") = dsSaveRecipient.Tables(0).Rows(0).Item(0)
                            recipient.Id = dsSaveRecipient.Tables(0).Rows(0).Item(0)
                            recipient.BusinessEntityId = dsResult.Tables(0).Rows(0).Item(0)
                            dsResult.Tables(0).Dispose()
                            dsSaveRecipient.Tables(0).Dispose()
                        End If
                        result = recipient.Update()
                        ' A row whose save left no recipient id gets "0", which UpdateTaxForm
                        ' passes over.
                        If result.Count > 0 AndAlso recipient.Id = 0 Then excelRow("Error") = "0"
                    End If
                    inx += 1
                    MyMsg.FlushMemory()
                End If
            Next
            Using Content = New TaxSoftwareDBModelContainer
                Content.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If result.Count > 0 Then
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' For each row whose key is found for the current filer, writes that recipient's id into
    ''' "Error" so UpdateTaxForm can attach forms to it. Rows without a match keep their current
    ''' value. Unlike DeleteExcelErrorData, each part is trimmed before joining, so " Ann "
    ''' contributes "Ann".
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try

            Dim TIN As String
            Dim FName As String
            Dim LName As String
            Dim Name2 As String
            Dim rName As String

            For i = 0 To DtImportedExcel.Rows.Count - 1


                TIN = DtImportedExcel.Rows(i)("TIN").ToString.Trim
                FName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString.Trim
                LName = DtImportedExcel.Rows(i)("LASTNAME").ToString.Trim
                Name2 = DtImportedExcel.Rows(i)("NAME2").ToString.Trim
                rName = TIN + " " + FName + " " + LName + " " + Name2
                rName = rName.Trim

                'Check whether the combination of TAXID, FIRSTNAME, LASTNAME of recipient are already exist in the DB or not.
                Dim paramInfo(2) As SQLiteParameter
                paramInfo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                paramInfo(1) = New SQLiteParameter("@Number", rName)
                Dim dtSearch As DataTable
                dtSearch = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, paramInfo).Tables(0)
                If dtSearch.Rows.Count > 0 Then
                    ' The first column of the first match is taken as the recipient id.
                    DtImportedExcel.Rows(i)("Error") = dtSearch.Rows(0).Item(0)
                End If

            Next

        Catch ex As Exception
            ' A failed query ends the loop; rows already matched keep their ids.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one long-term care form per row, using the recipient id held in "Error"; a row
    ''' whose recipient could not be saved holds "0" and is skipped. A value
    ''' that CInt cannot parse throws. The Catch then ends the loop, so rows before it stay
    ''' saved and later rows are skipped.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each excelRow As DataRow In DtImportedExcel.Rows

                Dim recipientId As Integer = CInt(Trim(excelRow("Error").ToString()))
                If recipientId = 0 Then Continue For
                ' The next ClientId for this recipient is the ClientId of its form with the
                ' highest Id plus one, or 1 when it has no form. For example, a latest ClientId of
                ' "3" gives 4. Because query is a String, the number is stored back as text.
                Dim query = Context.IrsFormData1099Ltc.
                    Where(Function(form) form.RecipientId = recipientId).
                    OrderByDescending(Function(form) form.Id).Take(1).Select(Of String)(Function(form) form.ClientId).FirstOrDefault
                If String.IsNullOrWhiteSpace(query) Then
                    query = 1
                Else
                    query = Integer.Parse(query) + 1
                End If

                Dim paramInfo(25) As SQLiteParameter
                paramInfo(0) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(excelRow("ACCOUNT_NO"), 20).Trim)
                ' Amounts go through ExcelUtil.GetAmount, are cut to 13 characters, then pass
                ' through CheckImportAmt before binding.
                paramInfo(1) = New SQLiteParameter("@AmtGrossBenefits", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(excelRow("BOX1")), 13)))
                paramInfo(2) = New SQLiteParameter("@AmtDeathBenefits", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(excelRow("BOX2")), 13)))

                'Check and modify IsPerdiem
                Dim isPerDiem As String = String.Empty
                Dim isPerDiemStrin As String = StringUtil.GetLeft(UCase(excelRow("BOX3_PERDIEM").ToString()), 5)
                ' Flags are upper-cased and cut to five characters. Blank, 0 or FALSE give "0",
                ' and 1 or TRUE give "1". Any other text leaves an empty string, which is bound as
                ' is.
                If isPerDiemStrin = "" OrElse isPerDiemStrin = "0" OrElse isPerDiemStrin = "FALSE" Then
                    isPerDiem = "0"
                ElseIf isPerDiemStrin = "1" OrElse isPerDiemStrin = "TRUE" Then
                    isPerDiem = "1"
                End If
                paramInfo(3) = New SQLiteParameter("@IsPerDiem", isPerDiem)

                'Check and modify IsReimbursed
                Dim isReimbursed As String = String.Empty
                Dim isReimbursedString As String = StringUtil.GetLeft(UCase(excelRow("BOX3_REIMBURSED").ToString()), 5)
                If isReimbursedString = "" OrElse isReimbursedString = "0" OrElse isReimbursedString = "FALSE" Then
                    isReimbursed = "0"
                ElseIf isReimbursedString = "1" OrElse isReimbursedString = "TRUE" Then
                    isReimbursed = "1"
                End If
                paramInfo(4) = New SQLiteParameter("@IsReimbursed", isReimbursed)

                'Check and modify IsQualifiedCont
                Dim IsQualifiedCont As String = String.Empty
                Dim IsQualifiedContString As String = StringUtil.GetLeft(UCase(excelRow("BOX4").ToString()), 5)
                If IsQualifiedContString = "" OrElse IsQualifiedContString = "0" OrElse IsQualifiedContString = "FALSE" Then
                    IsQualifiedCont = "0"
                ElseIf IsQualifiedContString = "1" OrElse IsQualifiedContString = "TRUE" Then
                    IsQualifiedCont = "1"
                End If
                paramInfo(5) = New SQLiteParameter("@IsQualifiedContract", IsQualifiedCont)
                ' Insured fields use the same widths as in ValidateFields (11 for tax id, 39 for
                ' name, address and city), so the stored values match what was validated.
                paramInfo(6) = New SQLiteParameter("@InsuredTaxId", StringUtil.GetLeft(excelRow("INSURED_TIN"), 11).Trim)
                paramInfo(7) = New SQLiteParameter("@InsuredName1", StringUtil.GetLeft(excelRow("INSURED_NAME"), 39).Trim)
                paramInfo(9) = New SQLiteParameter("@InsuredAddress1", StringUtil.GetLeft(excelRow("INSURED_ADDRESS"), 39).Trim)
                paramInfo(10) = New SQLiteParameter("@InsuredCity", StringUtil.GetLeft(excelRow("INSURED_CITY"), 39).Trim)

                'Check and modify InsuredCounty
                Dim InsuredCounty As String = String.Empty
                ' The BOX5_CHRONICALLY cell feeds @IsChronically under the same flag rules as
                ' above.
                Dim InsuredCountyString As String = StringUtil.GetLeft(UCase(excelRow("BOX5_CHRONICALLY").ToString()), 5)
                If InsuredCountyString = "" OrElse InsuredCountyString = "0" OrElse InsuredCountyString = "FALSE" Then
                    InsuredCounty = "0"
                ElseIf InsuredCountyString = "1" OrElse InsuredCountyString = "TRUE" Then
                    InsuredCounty = "1"
                End If
                paramInfo(11) = New SQLiteParameter("@IsChronically", InsuredCounty)

                'Check and modify IsCounty
                Dim IsCounty As String = String.Empty
                ' The BOX5_TERMINALLY cell feeds @IsTerminally under the same flag rules.
                Dim IsCountyString As String = StringUtil.GetLeft(UCase(excelRow("BOX5_TERMINALLY").ToString()), 5)
                If IsCountyString = "" OrElse IsCountyString = "0" OrElse IsCountyString = "FALSE" Then
                    IsCounty = "0"
                ElseIf IsCountyString = "1" OrElse IsCountyString = "TRUE" Then
                    IsCounty = "1"
                End If
                paramInfo(12) = New SQLiteParameter("@IsTerminally", IsCounty)
                ' DATE_CERTIFIED goes through GetDateTimeStr, as it does in ValidateFields.
                paramInfo(13) = New SQLiteParameter("@DateCertified", GetDateTimeStr(excelRow("DATE_CERTIFIED").ToString()))
                paramInfo(14) = New SQLiteParameter("@IsEFIle", 0)

                paramInfo(15) = New SQLiteParameter("@IsCorrected", 0)
                paramInfo(16) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                paramInfo(17) = New SQLiteParameter("@IsFinished", 1)
                paramInfo(18) = New SQLiteParameter("@ClientId", query)
                ' The recipient id is read from "Error" again; the check above has already ruled
                ' out 0.
                paramInfo(19) = New SQLiteParameter("@RecipientId", CInt(Trim(excelRow("Error").ToString())))
                paramInfo(20) = New SQLiteParameter("@IsVoid", 0)
                paramInfo(21) = New SQLiteParameter("@IsPrinted", 0)
                paramInfo(22) = New SQLiteParameter("@FilerId", FilerId)
                ' The province is cut to 23 characters and upper-cased, matching the value built
                ' in ValidateFields.
                paramInfo(23) = New SQLiteParameter("@InsuredProvince", StringUtil.GetLeft(excelRow("INSURED_PROVINCE"), 23).ToUpper().Trim)
                Dim InsuredCountry As String = StringUtil.GetLeft(excelRow("INSURED_COUNTRYCODE"), 2).Trim
                Dim InsuredPostal As String = StringUtil.GetLeft(excelRow("INSURED_POSTAL"), 15).Trim
                ' A US insured keeps just the postal code. Otherwise the country and postal code
                ' are joined; for example, MX and 12345 give "MX 12345".
                If InsuredCountry.ToUpper() = "US" OrElse InsuredCountry.ToUpper() = "USA" OrElse InsuredCountry.ToUpper() = "U.S." Then
                    InsuredCountry = ""
                End If
                Dim strAddrss As String = InsuredCountry.ToUpper() & " " & InsuredPostal.ToUpper()
                paramInfo(24) = New SQLiteParameter("@InsuredPostal", strAddrss.Trim())

                ' One CreateForm1099Ltc insert runs per row, with the parameters built above.
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Ltc, paramInfo)

                MyMsg.FlushMemory()
            Next
            ' Runs once after every row has been inserted, with no parameters.
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateBoolean1099Ltc, Nothing)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        ' Always returns Nothing; errors surface only through the message box.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a RecipientVm and an IrsForm1099LtcVm from one already normalized row and returns
    ''' Validator1099Ltc.ValidImport's dictionary. ValidateExcelData splits that dictionary's keys
    ''' into column names. Recipient fields are passed only trimmed, amounts cut to 16 characters,
    ''' and insured fields cut to the widths UpdateTaxForm uses.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipient As New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)
        Dim strZipResult As String
        Dim txtInfo As Globalization.TextInfo
        'Get current culture info
        Dim cultInfo As CultureInfo = New CultureInfo("en-US", False)
        'Get text info which we use to get proper text casing
        txtInfo = cultInfo.TextInfo
        recipient.TaxId = drImportedExcel("TIN").ToString.Trim
        recipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString.Trim
        recipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString.Trim
        recipient.PersonNameLast = drImportedExcel("LASTNAME").ToString.Trim
        recipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString.Trim
        ' A fresh AddressInfo replaces whatever EntityAddress the constructor set, so the fields
        ' below are the only address data validated.
        recipient.EntityAddress = New AddressInfo
        recipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString.Trim
        recipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString.Trim
        recipient.EntityAddress.City = drImportedExcel("CITY").ToString.Trim
        recipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim
        recipient.EntityName2 = drImportedExcel("NAME2").ToString.Trim
        recipient.Phone.Number = drImportedExcel("PHONE").ToString
        ' The country test is case-insensitive. A foreign province is lowered and title-cased with
        ' en-US rules, so "new south wales" becomes "New South Wales", while a US state and ZIP
        ' pass as typed.
        If UCase(recipient.EntityAddress.CountryCode) = "US" Then
            recipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim
            recipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim
        Else
            strZipResult = drImportedExcel("PROVINCE").ToString.ToLower.Trim
            recipient.EntityAddress.StateOrProvince = txtInfo.ToTitleCase(strZipResult)
            recipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim
        End If

        Dim form As New IrsForm1099LtcVm(recipient) With {
            .AccountNumber = drImportedExcel("ACCOUNT_NO").ToString.Trim,
            .AmtGrossBenefits = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 16),
            .AmtDeathBenefits = StringUtil.GetLeft(drImportedExcel("BOX2").ToString(), 16),
            .IsPerDiem = drImportedExcel("BOX3_PERDIEM").ToString.ToUpper,
            .IsReimbursed = drImportedExcel("BOX3_REIMBURSED").ToString.ToUpper,
            .IsQualifiedContract = drImportedExcel("BOX4").ToString.ToUpper,
            .InsuredTaxId = drImportedExcel("INSURED_TIN").ToString.Trim,
            .InsuredName1 = StringUtil.GetLeft(drImportedExcel("INSURED_NAME").ToString(), 39).Trim,
            .InsuredAddress1 = StringUtil.GetLeft(drImportedExcel("INSURED_ADDRESS").ToString(), 39).Trim,
            .InsuredCity = StringUtil.GetLeft(drImportedExcel("INSURED_CITY").ToString(), 39).Trim,
            .InsuredProvince = StringUtil.GetLeft(drImportedExcel("INSURED_PROVINCE").ToString(), 23).ToUpper().Trim,
            .InsuredCountry = StringUtil.GetLeft(drImportedExcel("INSURED_COUNTRYCODE").ToString(), 2).Trim,
            .InsuredPostal = StringUtil.GetLeft(drImportedExcel("INSURED_POSTAL").ToString(), 15).Trim,
            .IsChronically = drImportedExcel("BOX5_CHRONICALLY").ToString.ToUpper,
            .IsTerminally = drImportedExcel("BOX5_TERMINALLY").ToString.ToUpper,
            .DateCertified = GetDateTimeStr(drImportedExcel("DATE_CERTIFIED").ToString())
            }


        MyMsg.FlushMemory()

        ' The validator's dictionary is returned unchanged; an empty one means the row passed.
        Dim validator As New Validator1099Ltc
        Return validator.ValidImport(form)
    End Function
End Class
