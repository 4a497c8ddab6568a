' Imports 1099-R rows from an Excel template into the SQLite store for the current filer. The
' workbook is copied and its title checked, then its rows are read into DtImportedExcel,
' normalised and validated. Error rows are listed in DtError, recipients are matched or created,
' and one 1099-R record is written per remaining row. The Error column of DtImportedExcel carries
' the state between steps: first "Error |..." messages, then "Blank", then "1" or "2" for new or
' existing recipients, and finally an integer that UpdateTaxForm reads as the recipient id. Each
' step reads what an earlier one wrote, so the steps must run in that order.
Imports System.Data.SQLite
Imports System.Globalization
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ViewModel.Forms2026
Imports LanraNix.TaxSoftware.ViewModel.Forms2026.Interfaces
Imports LanraNix.TaxSoftware.Enums.Forms2026
Imports LanraNix.TaxSoftware.ImportExport
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.ReadExcel
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports SpreadsheetDocument = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

''' <summary>
''' Each override works on the shared tables DtImportedExcel and DtError and supplies the 1099-R
''' sheet name, column set and queries.
''' </summary>
Public Class ExcelImport1099Rvm
    Inherits BaseExcelImport

    ''' <summary>
    ''' Serves three roles: the worksheet name handed to ReadExcelFile, part of the wrong-template
    ''' message, and the value written to every row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099R"
    ''' <summary>
    ''' The number of template rows above the data. GetExcelData adds it to the record count to know
    ''' how many rows to read, and RemoveImportInstructionRows uses it as both the minimum row count
    ''' and the bound for the rows it removes.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9
    ''' <summary>
    ''' The column count passed to ReadExcelFile, so the template's columns must fit within these
    ''' 52.
    ''' </summary>
    Protected Property TotalColumns As Integer = 52
    Public Shared Property Message As String
    ''' <summary>
    ''' Handed, through its backing field, to each RecipientVm that ValidateFields builds; it stays
    ''' Nothing unless a caller sets it.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <summary>
    ''' Reads the worksheet into DtImportedExcel and returns an empty string on success or a
    ''' user-facing message on failure; the finished table also goes back through excelDataTable.
    ''' Only a temporary copy is opened and read, so the workbook the user chose is only ever read
    ''' by FileCopy.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim excelTitle As String = String.Empty
        Dim excelChekFilePath As String = String.Empty

        Try
            ' Every import uses the same fixed file name in the temp folder, so a copy left by an
            ' earlier run is removed before the new one is made.
            If IO.File.Exists(TempFolderPath & "excel.xlsx") Then
                IO.File.Delete(TempFolderPath & "excel.xlsx")
            End If
            FileCopy(excelFileLocation, TempFolderPath & "excel.xlsx")
            excelChekFilePath = TempFolderPath & "excel.xlsx"

            Dim sourceDoc As SpreadsheetDocument

            Try
                ' Opened read-only only to get the package Title. A file that is not a valid
                ' OpenXML spreadsheet fails here and gets the generic wrong-file message.
                sourceDoc = SpreadsheetDocument.Open(excelChekFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' Title comes from the package's core properties, which the template is expected to
            ' carry.
            excelTitle = sourceDoc.PackageProperties.Title

            ' A workbook with no Title is treated as not coming from the template. The document is
            ' disposed on both branches before ReadExcelFile opens the same copy again.
            If excelTitle IsNot Nothing Then
                sourceDoc.Dispose()

                ' The title must contain the text of SoftwareTaxYear, so a template made for
                ' another tax year is rejected with the get-the-template message.
                If excelTitle.ToString.Contains(SoftwareTaxYear.ToString) Then
                    ' The rows to read cover the instruction rows plus the requested records; for
                    ' example, 100 records give 109 rows.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        ' DataTable.Clear drops the rows of any earlier import but keeps the
                        ' columns, so the guards in the Create methods then skip adding them
                        ' again.
                        DtImportedExcel.Clear()

                        ' Any exception while reading is reported as a wrong template rather than
                        ' passed on.
                        ReadExcelFile(excelChekFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' A read that succeeds but yields no rows is also treated as a wrong file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If

                    ' Instruction rows must go before validation, which treats every remaining row
                    ' as data; the extra columns are added afterwards for ValidateExcelData and
                    ' GetImportErrorData to fill.
                    RemoveImportInstructionRows()

                    CreateImportDataTableFields()

                    CreateImportDataErrors()

                    ' The caller receives whatever DeleteExtraNum returns for the table.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                ' The document is released here too, before the early return.
                sourceDoc.Dispose()
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            ' On an unexpected error, the temp copy is removed, the message is shown and
            ' returned.
            Try
                Kill(excelChekFilePath)
            Catch
            End Try

            MsgBox(ex.Message, vbCritical, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every path, including the early returns inside the Try.
            MyMsg.FlushMemory()
        End Try

        Return String.Empty
    End Function

    ''' <summary>Remove the instruction rows.</summary>
    ''' <returns>string.</returns>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' With fewer rows than CountOfInstructionRows, the method returns a message and
            ' removes nothing.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
            End If

            ' Removes indices CountOfInstructionRows - 2 down to 0, which with 9 means rows 7 to
            ' 0, eight rows in all. Going from the highest index down keeps each remaining target
            ' at its index as earlier rows are removed.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception

        End Try

        ' Any exception in the loop is swallowed and the method still returns an empty string.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the columns that later steps write: Error for messages and status codes, ExistId for
    ''' matched recipients, the form defaults set in ValidateExcelData, and FilerId as an integer.
    ''' It returns a message only when the table is missing.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If

        ' The Error column stands for the whole set, so a second call on the same table adds
        ' nothing and does not raise a duplicate-column exception.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "ExistId", .DataType = GetType(String)})
            ' Named isVoid here while ValidateExcelData writes IsVoid; when only one name matches,
            ' DataTable column lookup falls back to a case-insensitive match, so both names reach
            ' this column.
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New Data.DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Prepares DtError's columns, which mirror what GetImportErrorData copies from each failed
    ''' row: the recipient's identity and address, FileType and the error text.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If

        ' Guarded by the Error column, so repeated imports reuse the existing schema.
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "rfin", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "LastName", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "CompanyName", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "raddress1", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "raddress2", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "rcity", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "rstate", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "rzip", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New Data.DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes every 1099-R form of the current filer; any error is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim args(2) As SQLiteParameter
            args(0) = New SQLiteParameter("@FilerId", FilerId)

            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099RByFiler, args)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normalises each row, records validation messages in Error, drops blank rows and fills
    ''' the default form fields. An exception stops all remaining rows, is shown in a message
    ''' box and its message is returned.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so that the Catch knows which row failed and can mark that row
        ' and every later one.
        Dim currentRow As Integer = 0
        Try

            Dim accountNo As String
            Dim CheckCode As String
            Dim StateCode As String
            ' Three passes follow: normalise and validate each row, remove blank rows, then set
            ' the form defaults on the rows that remain.
            For currentRow = 0 To DtImportedExcel.Rows.Count - 1

                ' StrErrorResult is reused for every row, so it is cleared and restarted with the
                ' "Error |" prefix that GetImportErrorData later checks for.
                StrErrorResult.Clear()

                StrErrorResult.Append("Error |")

                ' An empty country defaults to US, and any other value goes through
                ' BaseIrsFormVm.ValidCountryCode. Later steps choose between rstate/rzip and
                ' Province/PostalCode by this value.
                If DtImportedExcel.Rows(currentRow)("CountryCode").ToString() = String.Empty Then
                    DtImportedExcel.Rows(currentRow)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(currentRow)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(currentRow)("CountryCode").ToString())
                End If

                ' The state and account number are upper-cased in the row itself, so validation
                ' and the later saves see the same text; the account number is also trimmed.
                StateCode = DtImportedExcel.Rows(currentRow)("rstate").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("rstate") = StateCode

                accountNo = DtImportedExcel.Rows(currentRow)("raccountno").ToString().ToUpper().Trim()
                DtImportedExcel.Rows(currentRow)("raccountno") = accountNo

                ' Each checkbox column is upper-cased and replaced by ExcelUtil.BooleanCheck's
                ' result before validation. UpdateTaxForm later maps "", "0" and "FALSE" to 0, and
                ' "1" and "TRUE" to 1.
                CheckCode = DtImportedExcel.Rows(currentRow)("rfatca").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("rfatca") = ExcelUtil.BooleanCheck(CheckCode)

                CheckCode = DtImportedExcel.Rows(currentRow)("f2b1_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f2b1_bit") = ExcelUtil.BooleanCheck(CheckCode)

                CheckCode = DtImportedExcel.Rows(currentRow)("f2b2_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f2b2_bit") = ExcelUtil.BooleanCheck(CheckCode)

                CheckCode = DtImportedExcel.Rows(currentRow)("f7b_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f7b_bit") = ExcelUtil.BooleanCheck(CheckCode)

                CheckCode = DtImportedExcel.Rows(currentRow)("f7c_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f7c_bit") = ExcelUtil.BooleanCheck(CheckCode)

                CheckCode = DtImportedExcel.Rows(currentRow)("f15a_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f15a_bit") = ExcelUtil.BooleanCheck(CheckCode)  ' Checked State Flag

                CheckCode = DtImportedExcel.Rows(currentRow)("f15b_bit").ToString().ToUpper()
                DtImportedExcel.Rows(currentRow)("f15b_bit") = ExcelUtil.BooleanCheck(CheckCode)  ' Checked State Flag

                ' ValidateFields returns one entry per problem. Each key holds, after its first
                ' "|", a comma-separated list of column names, and each value is the message.
                Dim validationResults As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(currentRow))

                For Each pair As KeyValuePair(Of String, String) In validationResults
                    ' For example, the key "x|rfin,rname1" yields rfin and rname1. The message is
                    ' appended once for each listed name that is a column. A key without "|"
                    ' throws and ends validation through the Catch.
                    Dim keys = pair.Key.Split("|")(1).Split(",")
                    For Each key As String In keys
                        If DtImportedExcel.Columns.Contains(key) Then
                            StrValidationResult = pair.Value

                            StrErrorResult.Append(StrValidationResult + "|")

                            ' Error is overwritten with the whole text gathered so far, so after
                            ' the loop it holds every message for the row, each followed by "|".
                            DtImportedExcel.Rows(currentRow)("Error") = StrErrorResult
                        End If
                    Next

                Next

                ' A row with no first, last or company name and no validation message is treated
                ' as an empty template line. A row with no names but some message keeps its error
                ' text and is reported instead.
                If DtImportedExcel.Rows(currentRow)("rname1").ToString() = String.Empty AndAlso DtImportedExcel.Rows(currentRow)("LastName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(currentRow)("CompanyName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(currentRow)("Error").ToString() = String.Empty Then
                    ' "Blank" marks the row for removal below; the placeholders fill the identity
                    ' fields in the meantime.
                    DtImportedExcel.Rows(currentRow)("Error") = "Blank"
                    DtImportedExcel.Rows(currentRow)("rfin") = "Blank"
                    DtImportedExcel.Rows(currentRow)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(currentRow)("CompanyName") = "Name_Missing"
                End If

                MyMsg.FlushMemory()
            Next

            ' Blank rows are removed from the highest index down, so removals do not shift rows
            ' still to be checked.
            For currentRow = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(currentRow)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(currentRow)
                End If
            Next

            ' Every surviving row, including rows with errors, gets the same defaults: not void,
            ' not corrected, not printed, not e-filed, finished, ClientId "1", this filer and
            ' FileType "1099R". GetImportErrorData copies FilerId and FileType from these.
            For currentRow = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(currentRow)("IsVoid") = 0
                DtImportedExcel.Rows(currentRow)("IsCorrected") = 0
                DtImportedExcel.Rows(currentRow)("TaxYear") = SoftwareTaxYear
                DtImportedExcel.Rows(currentRow)("IsPrinted") = 0
                DtImportedExcel.Rows(currentRow)("ClientId") = "1"
                DtImportedExcel.Rows(currentRow)("IsEfile") = 0
                DtImportedExcel.Rows(currentRow)("IsFinished") = 1
                DtImportedExcel.Rows(currentRow)("FilerId") = FilerId
                DtImportedExcel.Rows(currentRow)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting the default view orders what a bound view shows but leaves the order of Rows
            ' unchanged, and the later loops use Rows.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = currentRow To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds DtError from every row whose Error text starts with "Error" and hands it out
    ''' through excelErrorTable. Rows with no message are skipped. An exception only shows a message
    ''' box, and the method still returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim KeyValue As String
            Dim row As DataRow
            Dim rowCount As Integer = DtImportedExcel.Rows.Count - 1
            For currentRow As Integer = 0 To rowCount
                KeyValue = DtImportedExcel.Rows(currentRow)("Error").ToString()
                ' Substring(0, 5) needs at least five characters. At this stage Error is either
                ' empty or starts with "Error |", because ValidateExcelData has already removed
                ' the "Blank" rows.
                If KeyValue.Length > 0 Then
                    If KeyValue.Substring(0, 5) = "Error" Then
                        row = DtError.NewRow()
                        row("FilerId") = DtImportedExcel.Rows(currentRow)("FilerId")
                        row("rfin") = DtImportedExcel.Rows(currentRow)("rfin").ToString()
                        row("rname1") = DtImportedExcel.Rows(currentRow)("rname1").ToString()
                        row("LastName") = DtImportedExcel.Rows(currentRow)("LastName").ToString()
                        row("CompanyName") = DtImportedExcel.Rows(currentRow)("CompanyName").ToString()
                        row("raddress1") = DtImportedExcel.Rows(currentRow)("raddress1").ToString()
                        row("raddress2") = DtImportedExcel.Rows(currentRow)("raddress2").ToString()
                        row("rcity") = DtImportedExcel.Rows(currentRow)("rcity").ToString()
                        ' For non-US rows, the error table's rstate and rzip columns show Province
                        ' and PostalCode instead, so one pair of columns covers both address
                        ' forms.
                        If DtImportedExcel.Rows(currentRow)("CountryCode").ToString() = "US" Then
                            row("rstate") = DtImportedExcel.Rows(currentRow)("rstate").ToString()
                            row("rzip") = DtImportedExcel.Rows(currentRow)("rzip").ToString()
                        Else
                            row("rstate") = DtImportedExcel.Rows(currentRow)("Province").ToString()
                            row("rzip") = DtImportedExcel.Rows(currentRow)("PostalCode").ToString()
                        End If

                        row("FileType") = DtImportedExcel.Rows(currentRow)("FileType").ToString()

                        row("Error") = DtImportedExcel.Rows(currentRow)("Error").ToString()

                        DtError.Rows.Add(row)
                    End If
                End If
            Next

            ' excelErrorTable refers to DtError itself, so later changes to DtError show in the
            ' caller's table.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Removes every row that has any Error text. It then marks each remaining row as a new
    ''' recipient with "1", or with "2" and its id in ExistId when a recipient with the same
    ''' description already exists for this filer. Modify acts on these two codes.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Walks from the end so that RemoveAt does not shift rows not yet checked. Any non-empty
        ' Error removes the row.
        For currentRow As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(currentRow)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(currentRow)
            End If
        Next

        ' From here on, Error is a status code; "1" means no match has been found yet.
        For currentRow As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(currentRow)("Error") = "1"
        Next

        Try
            Dim tid, name1, lastname, entityname2 As String
            Dim nameStr As String
            For currentRow As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' The description is built exactly as Modify builds it for new recipients: the
                ' encrypted TIN cut to 11 characters, then the first, last and company names cut
                ' to 40, joined by spaces and trimmed at the ends. For example, Ann and Lee with
                ' no company give "<encrypted TIN> Ann Lee", and inner double spaces from empty
                ' names stay.
                tid = StringUtil.GetLeft(DtImportedExcel.Rows(currentRow)("rfin"), 11).Trim()
                name1 = StringUtil.GetLeft(DtImportedExcel.Rows(currentRow)("rname1"), 40).Trim()
                lastname = StringUtil.GetLeft(DtImportedExcel.Rows(currentRow)("LastName"), 40).Trim()
                entityname2 = StringUtil.GetLeft(DtImportedExcel.Rows(currentRow)("CompanyName"), 40).Trim()

                nameStr = DataEncryption.Encrypt(tid) & " " & name1 & " " & lastname & " " & entityname2
                nameStr = nameStr.Trim()

                Dim args(2) As SQLiteParameter
                args(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(currentRow)("FilerId").ToString())
                args(1) = New SQLiteParameter("@Number", nameStr)
                Dim ds As DataSet

                ' Looks the description up among this filer's recipients.
                ds = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, args)

                ' On a match, the second column of the first result row is taken as the existing
                ' recipient's id, and any further matches are ignored.
                If (ds.Tables(0).Rows.Count > 0) Then
                    DtImportedExcel.Rows(currentRow)("Error") = "2"
                    DtImportedExcel.Rows(currentRow)("ExistId") = ds.Tables(0).Rows(0)(1)

                End If
            Next

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' A database error shows a message, and rows not yet looked up keep "1".
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Writes the file from DtError, which GetImportErrorData filled, rather than from
    ''' excelDataTable, and passes FilerId along.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        Return SaveToErrorExcelWithName2(DtError, FilerId)

    End Function

    ''' <summary>
    ''' Saves recipients for rows marked "1", by inserting a business entity and linking it to the
    ''' filer, or "2", by updating the address of the matched recipient. It returns Nothing when the
    ''' loop finishes, or a dictionary whose single entry holds the message of the exception that
    ''' stopped it; rows after that one are not saved.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim IsUpdated = New Dictionary(Of String, String)()

        Try
            Dim recipientVm As PersonVM = New PersonVM()
            Dim tid, taxid, name1, lastname, entityname As String
            Dim nameStr As String
            ' Created once, this en-US TextInfo title-cases province names before GetProvince
            ' looks them up.
            Dim myTI As Globalization.TextInfo = New CultureInfo("en-US", False).TextInfo
            Dim ProvinceName As String

            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                ' Rows holding any other Error value are left alone.
                If drImportedExcel("Error") = "1" Then
                    ' The TIN is cut to 11 characters and trimmed before encryption, the same form
                    ' DeleteExcelErrorData used when matching, so a stored recipient can be found
                    ' again by its description.
                    taxid = DataEncryption.Encrypt(StringUtil.GetLeft(drImportedExcel("rfin"), 11).Trim())
                    recipientVm = New PersonVM()
                    With recipientVm
                        ' The TIN type follows the length of the trimmed text: "12-3456789" has 10
                        ' characters and is stored as not an SSN, while "123456789" (9 characters)
                        ' or "123-45-6789" (11 characters) counts as an SSN.
                        If StringUtil.GetLeft(drImportedExcel("rfin"), 11).Trim().Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If
                        .EntityName2 = StringUtil.GetLeft(drImportedExcel("CompanyName"), 40).Trim()
                        .AddressLine1 = StringUtil.GetLeft(drImportedExcel("raddress1"), 40).Trim()
                        .AddressLine2 = StringUtil.GetLeft(drImportedExcel("raddress2"), 40).Trim()
                        .City = StringUtil.GetLeft(drImportedExcel("rcity"), 40).Trim()
                        .CountryCode = UCase(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2)).Trim()
                        ' For US rows the state is cut to two characters and upper-cased.
                        ' Otherwise the province is lower-cased, title-cased and resolved through
                        ' GetProvince with the upper-cased country code; for example, "NOVA
                        ' SCOTIA" becomes "Nova Scotia" before the lookup.
                        If StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("rzip"), 10).Trim()
                        Else
                            ProvinceName = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower().Trim()
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper(), myTI.ToTitleCase(ProvinceName))
                            .PostalCode = UCase(StringUtil.GetLeft(drImportedExcel("PostalCode"), 15)).Trim()
                        End If
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("rphone"), 20).Trim()
                        ' Only US and Canadian numbers go through NorthAmericaPhoneNumber, and
                        ' only when not empty; all others are stored as typed, up to 20
                        ' characters.
                        If .CountryCode = "US" OrElse .CountryCode = "CA" Then
                            If .Phone.Number.Length > 0 Then .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                        End If
                        .TaxId = taxid
                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel("LastName"), 40).Trim()
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel("rname1"), 40).Trim()
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MiddleName"), 1).Trim().ToUpper
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("Suffix"), 3).Trim()

                        tid = taxid
                        name1 = StringUtil.GetLeft(drImportedExcel("rname1"), 40).Trim()
                        lastname = StringUtil.GetLeft(drImportedExcel("LastName"), 40).Trim()
                        entityname = StringUtil.GetLeft(drImportedExcel("CompanyName"), 40).Trim()

                        ' This description matches the text DeleteExcelErrorData searches for, so
                        ' a later import of the same recipient for this filer takes the "2" update
                        ' path.
                        nameStr = tid + " " + name1 + " " + lastname + " " + entityname
                        nameStr = nameStr.Trim()

                        .Description = nameStr
                    End With

                    Dim args(16) As SQLiteParameter
                    args(0) = New SQLiteParameter("@EntityName2", recipientVm.EntityName2)
                    args(1) = New SQLiteParameter("@EntityType", "P")
                    args(2) = New SQLiteParameter("@TaxId", taxid)
                    args(3) = New SQLiteParameter("@PersonNameLast", recipientVm.PersonNameLast)
                    args(4) = New SQLiteParameter("@PersonNameFirst", recipientVm.PersonNameFirst)
                    args(5) = New SQLiteParameter("@PersonNameMiddle", recipientVm.PersonNameMiddle)
                    args(6) = New SQLiteParameter("@PersonNameSuffix", recipientVm.PersonNameSuffix)

                    args(7) = New SQLiteParameter("@AddressStreetLine1", recipientVm.AddressLine1)
                    args(8) = New SQLiteParameter("@AddressStreetLine2", recipientVm.AddressLine2)
                    args(9) = New SQLiteParameter("@AddressCity", recipientVm.City)
                    args(10) = New SQLiteParameter("@AddressStateOrProvince", recipientVm.StateOrProvince)
                    args(11) = New SQLiteParameter("@AddressPostalCode", recipientVm.PostalCode)
                    args(12) = New SQLiteParameter("@AddressCountryCode", recipientVm.CountryCode)
                    args(13) = New SQLiteParameter("@Phone", recipientVm.Phone.Number)
                    args(14) = New SQLiteParameter("@IsSSN", recipientVm.IsTaxIdSsn)
                    args(15) = New SQLiteParameter("@ControlId", String.Empty)

                    ' Inserts the business entity, then runs a query for its null values, waits 50
                    ' ms, and finds the new row's id by first, last and company name plus the
                    ' encrypted TIN.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, args)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)
                    Threading.Thread.Sleep(50)

                    Dim recipId As String = DataAccess.GetNewlyCreatedID(recipientVm.PersonNameFirst, recipientVm.PersonNameLast,
                                                              recipientVm.EntityName2, taxid)

                    ' The recipient is linked to the filer with its description only when an id
                    ' comes back; otherwise the entity stays without that link.
                    If Not String.IsNullOrEmpty(recipId) Then
                        args = New SQLiteParameter(3) {}
                        args(0) = New SQLiteParameter("@RecipientId", recipId)
                        args(1) = New SQLiteParameter("@FilerId", FilerId)
                        args(2) = New SQLiteParameter("@Description", recipientVm.Description)

                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, args)
                    End If
                ElseIf drImportedExcel("Error") = "2" Then
                    Dim existId As Object = drImportedExcel("ExistId")
                    Dim ProvinceName1 As String
                    Dim stateOrProvince, postalCode As String
                    Dim CountryCode1 As String

                    ' For existing recipients, only the address, country and phone are
                    ' updated; names and TIN stay as stored.
                    If StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToLower = "us" Then
                        stateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel("rstate"), 2))
                        postalCode = StringUtil.GetLeft(drImportedExcel("rzip"), 10).Trim()
                        CountryCode1 = "US"
                    Else
                        ProvinceName1 = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower().Trim()
                        stateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper(), myTI.ToTitleCase(ProvinceName1))
                        postalCode = UCase(StringUtil.GetLeft(drImportedExcel("PostalCode"), 15)).Trim()
                        CountryCode1 = StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).Trim().ToUpper()
                    End If

                    ' Phone handling matches the new-recipient branch and is keyed on the resolved
                    ' country.
                    Dim phone As String = StringUtil.GetLeft(drImportedExcel("rphone"), 20).Trim()
                    If CountryCode1 = "US" OrElse CountryCode1 = "CA" Then
                        If phone.Length > 0 Then phone = StringUtil.NorthAmericaPhoneNumber(phone)
                    End If
                    Dim args(9) As SQLiteParameter
                    args(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(drImportedExcel("raddress1"), 40).Trim())
                    args(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(drImportedExcel("raddress2"), 40).Trim())
                    args(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(drImportedExcel("rcity"), 40).Trim())
                    args(3) = New SQLiteParameter("@AddressStateOrProvince", stateOrProvince)
                    args(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).Trim()))
                    args(5) = New SQLiteParameter("@AddressPostalCode", postalCode)
                    args(6) = New SQLiteParameter("@Phone", phone)
                    args(7) = New SQLiteParameter("@Id", existId)
                    args(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, args)
                End If

                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
            IsUpdated("Save Recipient Records") = ex.Message
        End Try

        If IsUpdated.Count > 0 Then
            Return IsUpdated
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Passes the whole table and the current filer's Id to PrepareDataWithName2. A non-empty
    ''' returned string is shown to the user, and nothing else is done with it.
    ''' </summary>
    Public Overrides Sub PrepareData()

        Dim returnStr As String = PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)

        If returnStr <> String.Empty Then
            MsgBox(returnStr, , "1099-R Import")
        End If

    End Sub

    ''' <summary>
    ''' Writes one 1099-R record per row and reads Error as the recipient id. A 0 instead rolls back
    ''' that row's business entity and skips the row; such rows are removed from the table at the
    ''' end. The method always returns Nothing, and an exception only shows a message box, leaving
    ''' earlier rows saved and later ones not.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each drImport As DataRow In DtImportedExcel.Rows
                ' Error is converted implicitly to Integer, so by now it must hold a whole number;
                ' text such as "Error |..." throws and ends the loop through the Catch.
                Dim currId As Integer = Trim(drImport("Error").ToString())
                If currId = 0 Then
                    RollBackBusinessEntity(drImport)
                    Continue For
                End If

                ' ClientId numbers this recipient's 1099-R records: it is 1 when there is no
                ' earlier record, and when the highest stored is "3" the new one gets 4.
                Dim maxTransaction As String = DataAccess.GetMaxTransaction("IrsFormData1099R", currId)
                Dim clientId As String

                If String.IsNullOrWhiteSpace(maxTransaction) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(maxTransaction) + 1
                End If

                Dim args(48) As SQLiteParameter
                ' The account number is cut to 20 characters and upper-cased.
                args(1) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(drImport("raccountno"), 20).Trim().ToUpper())

                Dim IsFatca As String = String.Empty
                ' Each checkbox is upper-cased and cut to five characters, then becomes "0" for
                ' empty, "0" or "FALSE", and "1" for "1" or "TRUE"; any other text leaves an empty
                ' string.
                Dim fatcaCheck = StringUtil.GetLeft(UCase(drImport("rfatca").ToString()), 5)
                If fatcaCheck = "" OrElse fatcaCheck = "0" OrElse fatcaCheck = "FALSE" Then
                    IsFatca = "0"
                ElseIf (fatcaCheck = "1" OrElse fatcaCheck = "TRUE") Then
                    IsFatca = "1"
                End If
                args(2) = New SQLiteParameter("@IsFATCA", IsFatca)

                ' Amounts keep the first 16 characters of the cell text before CheckImportAmt,
                ' as many as validation saw.
                args(3) = New SQLiteParameter("@AmtGrossDistribution", CheckImportAmt(StringUtil.GetLeft(drImport("f1"), 16)))
                args(4) = New SQLiteParameter("@AmtTaxable", CheckImportAmt(StringUtil.GetLeft(drImport("f2a"), 16)))

                Dim IsNotDetermined = String.Empty
                Dim IsNotDeterminedFlag = StringUtil.GetLeft(UCase(drImport("f2b1_bit").ToString()), 5)
                If IsNotDeterminedFlag = "" OrElse IsNotDeterminedFlag = "0" OrElse IsNotDeterminedFlag = "FALSE" Then
                    IsNotDetermined = "0"
                ElseIf (IsNotDeterminedFlag = "1" OrElse IsNotDeterminedFlag = "TRUE") Then
                    IsNotDetermined = "1"
                End If
                args(5) = New SQLiteParameter("@IsNotDetermined", IsNotDetermined)

                Dim IsTotalDistribution = String.Empty

                Dim IsTotalDistributionFlag = StringUtil.GetLeft(UCase(drImport("f2b2_bit").ToString()), 5)
                If IsTotalDistributionFlag = "" OrElse IsTotalDistributionFlag = "0" OrElse IsTotalDistributionFlag = "FALSE" Then
                    IsTotalDistribution = "0"
                ElseIf (IsTotalDistributionFlag = "1" OrElse IsTotalDistributionFlag = "TRUE") Then
                    IsTotalDistribution = "1"
                End If
                args(6) = New SQLiteParameter("@IsTotalDistribution", IsTotalDistribution)

                args(7) = New SQLiteParameter("@AmtCapitalGain", CheckImportAmt(StringUtil.GetLeft(drImport("f3"), 16)))
                args(8) = New SQLiteParameter("@AmtFederalTax", CheckImportAmt(StringUtil.GetLeft(drImport("f4"), 16)))
                args(9) = New SQLiteParameter("@AmtInsurance", CheckImportAmt(StringUtil.GetLeft(drImport("f5"), 16)))
                args(10) = New SQLiteParameter("@AmtSecurities", CheckImportAmt(StringUtil.GetLeft(drImport("f6"), 16)))
                args(11) = New SQLiteParameter("@DistributionCode", UCase(StringUtil.GetLeft(drImport("f7a"), 14)))

                Dim IsIRASEPSIMPLE = String.Empty
                Dim IsIRASEPSIMPLEFlag = StringUtil.GetLeft(UCase(drImport("f7b_bit").ToString()), 5)
                If IsIRASEPSIMPLEFlag = "" OrElse IsIRASEPSIMPLEFlag = "0" OrElse IsIRASEPSIMPLEFlag = "FALSE" Then
                    IsIRASEPSIMPLE = "0"
                ElseIf (IsIRASEPSIMPLEFlag = "1" OrElse IsIRASEPSIMPLEFlag = "TRUE") Then
                    IsIRASEPSIMPLE = "1"
                End If
                args(12) = New SQLiteParameter("@IsIRASEPSIMPLE", IsIRASEPSIMPLE)
                args(13) = New SQLiteParameter("@AmtOther", CheckImportAmt(StringUtil.GetLeft(drImport("f8a"), 16)))
                ' The percentages keep their first two characters and the first Roth year its
                ' first four; these fields do not go through CheckImportAmt.
                args(14) = New SQLiteParameter("@PercentOther", StringUtil.GetLeft(drImport("f8b"), 2))
                args(15) = New SQLiteParameter("@YourPercentage", StringUtil.GetLeft(drImport("f9a"), 2))
                args(16) = New SQLiteParameter("@AmtTotalContribution", CheckImportAmt(StringUtil.GetLeft(drImport("f9b"), 16)))
                args(17) = New SQLiteParameter("@AmtToIRR", CheckImportAmt(StringUtil.GetLeft(drImport("f10"), 16)))
                args(18) = New SQLiteParameter("@FirstYearOfRoth", StringUtil.GetLeft(drImport("f11"), 4))

                args(19) = New SQLiteParameter("@StateTaxWithheld1", CheckImportAmt(StringUtil.GetLeft(drImport("f14a"), 16)))
                args(20) = New SQLiteParameter("@StateTaxWithheld2", CheckImportAmt(StringUtil.GetLeft(drImport("f14b"), 16)))

                args(21) = New SQLiteParameter("@StateIdNo1", StringUtil.GetLeft(drImport("f15aNum"), 20).ToUpper().Trim())
                args(22) = New SQLiteParameter("@StateIdNo2", StringUtil.GetLeft(drImport("f15bNum"), 20).ToUpper().Trim())

                args(23) = New SQLiteParameter("@StateDistribution1", CheckImportAmt(StringUtil.GetLeft(drImport("f16a"), 16)))
                args(24) = New SQLiteParameter("@StateDistribution2", CheckImportAmt(StringUtil.GetLeft(drImport("f16b"), 16)))

                args(25) = New SQLiteParameter("@LocalTaxWithheld1", CheckImportAmt(StringUtil.GetLeft(drImport("f17a"), 16)))
                args(26) = New SQLiteParameter("@LocalTaxWithheld2", CheckImportAmt(StringUtil.GetLeft(drImport("f17b"), 16)))
                args(27) = New SQLiteParameter("@LocalDistribution1", CheckImportAmt(StringUtil.GetLeft(drImport("f19a"), 16)))
                args(28) = New SQLiteParameter("@LocalDistribution2", CheckImportAmt(StringUtil.GetLeft(drImport("f19b"), 16)))
                args(29) = New SQLiteParameter("@Local1", UCase(StringUtil.GetLeft(drImport("f18a"), 15)).Trim())
                args(30) = New SQLiteParameter("@Local2", UCase(StringUtil.GetLeft(drImport("f18b"), 15)).Trim())
                args(31) = New SQLiteParameter("@State1", UCase(StringUtil.GetLeft(drImport("f15a"), 2)).ToUpper().Trim())
                args(32) = New SQLiteParameter("@State2", UCase(StringUtil.GetLeft(drImport("f15b"), 2)).ToUpper().Trim())

                ' The state-filing flags go out as text rather than 0/1: an empty cell becomes
                ' "False", otherwise the upper-cased text cut to five characters.
                args(33) = New SQLiteParameter("@IsStateFiling1", StringUtil.GetLeft(If(UCase(drImport("f15a_bit").ToString()) = "", "False", UCase(drImport("f15a_bit").ToString())), 5))
                args(34) = New SQLiteParameter("@IsStateFiling2", StringUtil.GetLeft(If(UCase(drImport("f15b_bit").ToString()) = "", "False", UCase(drImport("f15b_bit").ToString())), 5))

                ' The payment date goes through GetDateTimeStr, as it did during validation, so
                ' both see the same converted text.
                args(35) = New SQLiteParameter("@PaymentDate", GetDateTimeStr(drImport("rpaymentdate").ToString()))
                args(36) = New SQLiteParameter("@IsEFile", 0)
                args(37) = New SQLiteParameter("@IsCorrected", 0)
                args(38) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                args(39) = New SQLiteParameter("@IsFinished", True)
                args(40) = New SQLiteParameter("@ClientId", clientId)

                ' RecipientId is the same Error value as currId, read again.
                args(41) = New SQLiteParameter("@RecipientId", CInt(Trim(drImport("Error").ToString())))
                args(42) = New SQLiteParameter("@IsVoid", 0)
                args(43) = New SQLiteParameter("@IsPrinted", 0)
                args(44) = New SQLiteParameter("@FilerId", FilerId)

                Dim IsTrumpAccount = String.Empty
                Dim IsTrumpAccountFlag = StringUtil.GetLeft(UCase(drImport("f7c_bit").ToString()), 5)
                If IsTrumpAccountFlag = "" OrElse IsTrumpAccountFlag = "0" OrElse IsTrumpAccountFlag = "FALSE" Then
                    IsTrumpAccount = "0"
                ElseIf (IsTrumpAccountFlag = "1" OrElse IsTrumpAccountFlag = "TRUE") Then
                    IsTrumpAccount = "1"
                End If
                args(45) = New SQLiteParameter("@IsTrumpAccount", IsTrumpAccount)

                args(46) = New SQLiteParameter("@AmtEarningsExcess", CheckImportAmt(StringUtil.GetLeft(drImport("f7d"), 16)))
                ' One insert per row; the parameter names above must match those in
                ' CreateForm1099R.
                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099R, args)

                MyMsg.FlushMemory()
            Next

            ' Once every row is inserted, these three queries run without parameters, in this
            ' order, and then CleanupStateIdTable runs on a new MdiHostVm.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099R)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Save1099RStateId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RemoveBlankStateId)

            Dim mdiHostVM = New MdiHostVm()
            mdiHostVM.CleanupStateIdTable()

            ' Rolled-back rows (Error 0) are removed last, from the end so indices stay valid.
            ' This runs only when no exception occurred, and it leaves only the rows that were
            ' saved.
            For currentRow As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If CDbl(DtImportedExcel.Rows(currentRow)("Error").ToString()) = 0 Then
                    DtImportedExcel.Rows.RemoveAt(currentRow)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies one row into a RecipientVm and an IrsForm1099Rvm and returns the result of
    ''' Validator1099R.ValidImport, whose keys ValidateExcelData splits into column names. Nothing
    ''' is written back to the row here.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipientVm As New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        Dim ProvinceName As String
        Dim myTI As Globalization.TextInfo = New CultureInfo("en-US", False).TextInfo

        recipientVm.TaxId = drImportedExcel("rfin").ToString().Trim()
        recipientVm.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        recipientVm.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        recipientVm.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        recipientVm.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        recipientVm.EntityName2 = drImportedExcel("CompanyName").ToString().Trim()
        recipientVm.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        recipientVm.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        recipientVm.City = drImportedExcel("rcity").ToString().Trim()
        recipientVm.CountryCode = drImportedExcel("CountryCode").ToString().Trim()
        recipientVm.Phone.Number = drImportedExcel("rphone").ToString()
        ' Unlike Modify, non-US provinces are only title-cased here, not resolved through
        ' GetProvince.
        If UCase(recipientVm.CountryCode) = "US" Then
            recipientVm.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            recipientVm.PostalCode = drImportedExcel("rzip").ToString().Trim()
        Else
            ProvinceName = drImportedExcel("Province").ToString().ToLower().Trim()
            recipientVm.StateOrProvince = myTI.ToTitleCase(ProvinceName)
            recipientVm.PostalCode = drImportedExcel("PostalCode").ToString().Trim()
        End If

        Dim irsFormVm1099R As New IrsForm1099Rvm(recipientVm)
        irsFormVm1099R.CurrFilerId = FilerId
        irsFormVm1099R.AccountNumber = StringUtil.GetLeft(drImportedExcel("raccountno").ToString(), 22).ToUpper().Trim()
        irsFormVm1099R.IsFatca = drImportedExcel("rfatca").ToString()

        ' Most amount fields are cut to 16 characters, as in UpdateTaxForm; the gross distribution
        ' is passed whole.
        irsFormVm1099R.AmtGrossDistribution = drImportedExcel("f1").ToString()
        irsFormVm1099R.AmtTaxable = StringUtil.GetLeft(drImportedExcel("f2a").ToString(), 16)
        irsFormVm1099R.IsNotDetermined = drImportedExcel("f2b1_bit").ToString()
        irsFormVm1099R.IsTotalDistribution = drImportedExcel("f2b2_bit").ToString()

        irsFormVm1099R.DistributionCode = UCase(drImportedExcel("f7a").ToString())
        irsFormVm1099R.IsNotDetermined = drImportedExcel("f2b1_bit").ToString()
        irsFormVm1099R.AmtCapitalGain = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 16)
        irsFormVm1099R.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 16)
        irsFormVm1099R.AmtInsurance = StringUtil.GetLeft(drImportedExcel("f5").ToString(), 16)
        irsFormVm1099R.AmtSecurities = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 16)

        irsFormVm1099R.IsIraSepSimple = drImportedExcel("f7b_bit").ToString()

        irsFormVm1099R.IsTrumpAccount = drImportedExcel("f7c_bit").ToString()
        irsFormVm1099R.AmtEarningsExcess = StringUtil.GetLeft(drImportedExcel("f7d").ToString(), 16)

        irsFormVm1099R.AmtOther = StringUtil.GetLeft(drImportedExcel("f8a").ToString(), 16)
        irsFormVm1099R.PercentOther = drImportedExcel("f8b").ToString()
        irsFormVm1099R.YourPercentage = drImportedExcel("f9a").ToString()

        irsFormVm1099R.AmtTotalContribution = StringUtil.GetLeft(drImportedExcel("f9b").ToString(), 16)
        irsFormVm1099R.AmtToIrr = StringUtil.GetLeft(drImportedExcel("f10").ToString(), 16)

        irsFormVm1099R.FirstYearOfRoth = drImportedExcel("f11").ToString()
        irsFormVm1099R.PaymentDate = GetDateTimeStr(drImportedExcel("rpaymentdate").ToString())

        irsFormVm1099R.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f14a").ToString(), 16)
        irsFormVm1099R.State1 = drImportedExcel("f15a").ToString().ToUpper().Trim()
        irsFormVm1099R.StateIdNo1 = drImportedExcel("f15aNum").ToString().ToUpper().Trim()
        irsFormVm1099R.StateDistribution1 = StringUtil.GetLeft(drImportedExcel("f16a").ToString(), 16)
        irsFormVm1099R.LocalTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f17a").ToString(), 16)
        irsFormVm1099R.Local1 = StringUtil.GetLeft(drImportedExcel("f18a").ToString(), 15).ToUpper().Trim()
        irsFormVm1099R.LocalDistribution1 = StringUtil.GetLeft(drImportedExcel("f19a").ToString(), 16)

        irsFormVm1099R.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f14b").ToString(), 16)
        irsFormVm1099R.State2 = drImportedExcel("f15b").ToString().ToUpper().Trim()
        irsFormVm1099R.StateIdNo2 = drImportedExcel("f15bNum").ToString().ToUpper().Trim()
        irsFormVm1099R.StateDistribution2 = StringUtil.GetLeft(drImportedExcel("f16b").ToString(), 16)
        irsFormVm1099R.LocalTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f17b").ToString(), 16)
        irsFormVm1099R.Local2 = StringUtil.GetLeft(drImportedExcel("f18b").ToString(), 15).ToUpper().Trim()
        irsFormVm1099R.LocalDistribution2 = StringUtil.GetLeft(drImportedExcel("f19b").ToString(), 16)

        ' These hold the BooleanCheck results that ValidateExcelData wrote back, trimmed.
        irsFormVm1099R.IsStateFiling1 = drImportedExcel("f15a_bit").ToString().Trim()
        irsFormVm1099R.IsStateFiling2 = drImportedExcel("f15b_bit").ToString().Trim()

        MyMsg.FlushMemory()

        Dim validator1099R As New Validator1099R

        Return validator1099R.ValidImport(irsFormVm1099R)
    End Function

    ''' <summary>
    ''' Identifies the entity by the encrypted TIN and the first, last and company names from the
    ''' row. These are trimmed but not shortened, whereas Modify cut them to 11 and 40 characters.
    ''' Always returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(ByVal drImport As DataRow) As String
        Dim taxid As Object = DataEncryption.Encrypt(drImport("rfin").ToString().Trim())
        Dim name1 As String = drImport("rname1").ToString().Trim()
        Dim lastname As String = drImport("LastName").ToString().Trim()
        Dim entityname As String = drImport("CompanyName").ToString().Trim()

        Dim args(4) As SQLiteParameter
        args(0) = New SQLiteParameter("@TaxId", taxid)
        args(1) = New SQLiteParameter("@FirstName", name1)
        args(2) = New SQLiteParameter("@LastName", lastname)
        args(3) = New SQLiteParameter("@name2", entityname)

        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, args)

        Return Nothing
    End Function

End Class
