' Imports 1099-MISC recipient and payment rows from a template Excel workbook into the SQLite data
' store for the current filer. GetExcelData loads and shapes the sheet into DtImportedExcel.
' ValidateExcelData normalizes and checks each row. GetImportErrorData and SaveToErrorExcel report
' the failed rows, and DeleteExcelErrorData drops them and marks each remaining row as a new or an
' existing recipient. Modify writes the recipients, PrepareData runs shared preparation, and
' UpdateTaxForm inserts the forms. The per-row Error column carries state between these steps: it
' starts as a message or empty, becomes "1" or "2" after the recipient lookup, and UpdateTaxForm
' reads it as an integer, where 0 rolls the recipient back and any other value is used as the
' recipient id.
Imports System.Collections.Generic
Imports System.Data.DataTable
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms
Imports TaxSoftware.Library
Imports TaxSoftware.My
Imports DocumentFormat.OpenXml.Packaging
Imports System.Threading
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

Public Class ExcelImport1099MiscVm
    Inherits BaseExcelImport


    ''' <summary>
    ''' Name of the worksheet read from the workbook; the same text is stored as each row's FileType
    ''' and appears in the wrong-template message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099MISC"
    'Not count Header row
    Protected Property CountOfInstructionRows As Object = 9

    ''' <summary>
    ''' Cell range of the template's header row, columns A through AO.
    ''' </summary>
    Protected Property FirstRow As String = "A1:AO1"
    ''' <summary>
    ''' Column count handed to ReadExcelFile together with TotalRows.
    ''' </summary>
    Protected Property TotalColumns As Integer = 45


    ''' <summary>
    ''' Shared, so every instance sees the same value.
    ''' </summary>
    Public Shared Property Message As String

    ''' <summary>
    ''' Handed to every RecipientVm that ValidateFields builds for a row.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
    Public Property ListOfErrors As New List(Of LanraNix.TaxSoftware.Model.ErrorExcel)
    Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <summary>
    ''' Copies the chosen workbook to a fixed temp file, checks that the document Title mentions the
    ''' software's tax year, then reads the 1099MISC sheet into DtImportedExcel, strips the
    ''' instruction rows and adds the bookkeeping columns. Returns an empty string on success or a
    ''' user-facing message on failure; on success the shaped table also goes back to the caller
    ''' through excelDataTable.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileToImport As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        GetExcelData = String.Empty
        Dim tempFile As String = String.Empty
        Try
            Dim excelDoc As SpreadsheetDocument

            ' Any earlier copy is deleted first so FileCopy always writes a fresh file; the source
            ' workbook is only read from, and every later read uses the copy.
            If IO.File.Exists(TempFolderPath + "excel.xlsx") Then IO.File.Delete(TempFolderPath + "excel.xlsx")
            FileCopy(excelFileToImport, (TempFolderPath + "excel.xlsx"))
            tempFile = TempFolderPath + "excel.xlsx"

            Try
                ' Opened read-only just to reach the package properties; a file that is not a
                ' valid OpenXML package fails here and gets a generic message instead of an
                ' exception.
                excelDoc = SpreadsheetDocument.Open(tempFile, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' Title comes from the package core properties; a workbook with no Title is treated as
            ' not being the template.
            Dim excelTitle As String = excelDoc.PackageProperties.Title
            If excelTitle IsNot Nothing Then
                ' Disposed before ReadExcelFile reopens the same temp file, so this handle is
                ' released before the sheet is read.
                excelDoc.Dispose()
                ' The template is recognized only by its Title containing the tax year the
                ' software works with; a workbook from another year falls to the get-the-template
                ' message.
                If excelTitle.ToString.Contains(SoftwareTaxYear.ToString) Then
                    ' Rows to read are the requested records plus the instruction rows; for
                    ' example, 50 records with CountOfInstructionRows at 9 gives 59 rows.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Clears rows left from any previous import on this instance before
                        ' reading.
                        DtImportedExcel.Clear()
                        ' Any exception while reading the named sheet becomes the wrong-template
                        ' message rather than reaching the outer Catch.
                        ReadExcelFile(tempFile, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' An empty result means nothing usable was read, so the file is rejected
                    ' before any rows are removed.
                    If DtImportedExcel.Rows.Count = 0 Then Return "This Excel file is not a correct file."

                    ' Instruction rows go first so the added columns and every later loop only see
                    ' data rows; the returned message is not checked here.
                    RemoveImportInstructionRows()

                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    ' The caller receives DeleteExtraNum's result, while every later step in this
                    ' class keeps working on DtImportedExcel rather than on excelDataTable.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                Else
                    Return "Please get the template and try again."
                End If
            Else
                excelDoc.Dispose()
                Return "Please get the template and try again."
            End If
        Catch exError As Exception
            ' Removes the temp copy after an unexpected failure; a failure to delete it is ignored
            ' so the original error still reaches the user.
            Try
                Kill(tempFile)
            Catch KillEx As Exception
                ' Ignore exception
            End Try

            ' Unexpected errors are shown here, and their message is returned.
            MsgBox(exError.Message, MsgBoxStyle.Critical, "Data Import")
            Return exError.Message
        Finally
            ' Runs on every exit path, including the early returns inside the Try.
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes the leading instruction rows of DtImportedExcel in place; the empty Catch swallows
    ''' any removal error, and the method then still returns an empty string.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try

            ' A table with fewer rows than CountOfInstructionRows is reported as an error message
            ' rather than having a partial block removed.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", NameOf(RemoveImportInstructionRows))
            End If

            ' With CountOfInstructionRows at 9 this removes indices 7 down to 0, the first 8 rows;
            ' walking backwards keeps each remaining index valid after a RemoveAt.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the columns later steps write into: Error carries the per-row status, ExistId the
    ''' matched recipient id, and the rest receive defaults in ValidateExcelData.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataTableFields))
        End If

        ' Error acts as the marker that the whole set has been added, so a second call on the same
        ' instance does not try to add duplicate columns, which DataColumnCollection would reject.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ExistId", .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})

            ' FilerId is typed Integer, unlike the other added columns, and GetImportErrorData
            ' copies it as-is into the error table.
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Shapes DtError, the table of failed rows that GetImportErrorData fills and SaveToErrorExcel
    ''' writes out; its columns mirror the fields copied there.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        ' Checks the import table even though only DtError is changed below.
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataErrors))
        End If

        ' Same guard as CreateImportDataTableFields: Error is added last, so its presence means
        ' every column already exists.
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
    ''' Deletes this filer's 1099-MISC data, with FilerId as the only bound parameter.
    ''' </summary>
    Public Overrides Sub DeleteData()

        Try
            ' Three slots are allocated but only the first is set.
            Dim paramSqLite(2) As SQLiteParameter
            paramSqLite(0) = New SQLiteParameter("@FilerId", FilerId)
            ' Removes every 1099-MISC for this filer; failures are passed on to the caller.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Delete1099MiscByFiler, paramSqLite)
        Catch
            ' Rethrows the original exception unchanged.
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Normalizes and validates DtImportedExcel row by row, writing the accumulated messages into
    ''' each row's Error column, then drops fully blank recipients and stamps bookkeeping defaults
    ''' on the rest. Rows that pass keep an empty Error, which is what GetImportErrorData and
    ''' DeleteExcelErrorData key on. Returns an empty string, or the exception message after marking
    ''' the rows not yet processed.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

        ' Declared outside the loops so the Catch knows which index the failing loop had reached.
        Dim i As Integer = 0
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared across rows, so it is reset to the "Error |" prefix
                ' each time; GetImportErrorData recognizes failed rows by those first five
                ' characters.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' A missing country defaults to US; any other value goes through ValidCountryCode
                ' before validation, since ValidateFields and the save steps branch on "US".
                If DtImportedExcel.Rows(i)("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(i)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i)("CountryCode").ToString)
                End If
                Dim strGeneral As String
                'State
                strGeneral = DtImportedExcel.Rows(i)("rstate").ToString.ToUpper
                DtImportedExcel.Rows(i)("rstate") = strGeneral
                'AccountNumber
                strGeneral = DtImportedExcel.Rows(i)("raccountno").ToString.ToUpper
                DtImportedExcel.Rows(i)("raccountno") = strGeneral.Trim()
                'rfatca
                strGeneral = DtImportedExcel.Rows(i)("rfatca").ToString.ToUpper()
                ' The five flag columns pass through BooleanCheck before ValidateFields converts
                ' them with CBool; CBool throws on text it cannot read as a Boolean, and that
                ' would land in the Catch below.
                DtImportedExcel.Rows(i)("rfatca") = ExcelUtil.BooleanCheck(strGeneral)
                'r2notice
                strGeneral = DtImportedExcel.Rows(i)("r2notice").ToString.ToUpper()
                DtImportedExcel.Rows(i)("r2notice") = ExcelUtil.BooleanCheck(strGeneral)
                'f7_bit
                strGeneral = DtImportedExcel.Rows(i)("f7_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f7_bit") = ExcelUtil.BooleanCheck(strGeneral)
                'f17a_bit
                strGeneral = DtImportedExcel.Rows(i)("f17a_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f17a_bit") = ExcelUtil.BooleanCheck(strGeneral)
                'f17b_bit
                strGeneral = DtImportedExcel.Rows(i)("f17b_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f17b_bit") = ExcelUtil.BooleanCheck(strGeneral)


                ' Each key has the form "group|field1,field2": the part after the first pipe lists
                ' the columns the message applies to.
                Dim errForAllFields As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each item As KeyValuePair(Of String, String) In errForAllFields
                    ' Split the validation group field names into a string array.
                    Dim arrFieldName As String() = item.Key.Split("|")(1).Split(",")
                    For Each fieldName As String In arrFieldName

                        ' Names that are not columns of the table are skipped, so a message
                        ' reaches Error only through a listed column that exists; a row with no
                        ' matching messages keeps an empty Error.
                        If DtImportedExcel.Columns.Contains(fieldName) Then
                            StrValidationResult = item.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is rewritten after every append, so it ends up holding all
                            ' messages for the row.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next


                Next

                'remove blank recipient
                If DtImportedExcel.Rows(i)("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("LastName").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("CompanyName").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    ' A row with no first name, last name or company name and no validation error
                    ' is tagged Blank; the tag is what the next loop removes it by, and the
                    ' placeholder values go with it.
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("rfin") = "Blank"
                    DtImportedExcel.Rows(i)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"
                End If

                MyMsg.FlushMemory()
            Next

            ' Removed backwards so each RemoveAt leaves the indices still to be checked unchanged.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then DtImportedExcel.Rows.RemoveAt(i)
            Next

            ' Every surviving row, including those with errors, gets the same defaults: not void,
            ' not corrected, not printed, not e-filed, finished, ClientId "1", the software tax
            ' year, this filer, and the sheet name as FileType.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i)("IsVoid") = 0
                DtImportedExcel.Rows(i)("IsCorrected") = 0
                DtImportedExcel.Rows(i)("TaxYear") = SoftwareTaxYear
                DtImportedExcel.Rows(i)("IsPrinted") = 0
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = 0
                DtImportedExcel.Rows(i)("IsFinished") = 1
                DtImportedExcel.Rows(i)("FilerId") = FilerId
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting the DefaultView affects only views bound to it; Rows keeps its order, which
            ' the index loops in the later methods rely on.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            MyMsg.FlushMemory()

        Catch excError As Exception
            ' The user sees the exception once; i still holds the index reached by whichever of
            ' the three loops failed, since they all share it.
            MsgBox(excError.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For row As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Error |" & excError.Message & "|"
                End If
            Next
            Return excError.Message
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Copies every row whose Error begins with "Error" into DtError and hands DtError back through
    ''' excelErrorTable. Rows with an empty Error are skipped, so only rows flagged by
    ''' ValidateExcelData or by its Catch are reported; the method always returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clear removes old rows but keeps the columns created by CreateImportDataErrors.
            DtError.Clear()
            Dim errString As String
            Dim drError As DataRow
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                errString = DtImportedExcel.Rows(i)("Error").ToString()
                ' Length is checked first so an empty Error never reaches Substring.
                If errString.Length > 0 AndAlso errString.Substring(0, 5) = "Error" Then
                    drError = DtError.NewRow()
                    drError("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    drError("rfin") = DtImportedExcel.Rows(i)("rfin").ToString()
                    drError("rname1") = DtImportedExcel.Rows(i)("rname1").ToString()
                    drError("LastName") = DtImportedExcel.Rows(i)("LastName").ToString()
                    drError("CompanyName") = DtImportedExcel.Rows(i)("CompanyName").ToString()
                    drError("raddress1") = DtImportedExcel.Rows(i)("raddress1").ToString()
                    drError("raddress2") = DtImportedExcel.Rows(i)("raddress2").ToString()
                    drError("rcity") = DtImportedExcel.Rows(i)("rcity").ToString()
                    ' Non-US rows report Province and PostalCode under the rstate and rzip
                    ' columns, so the error sheet has a single address layout.
                    If DtImportedExcel.Rows(i)("CountryCode").ToString() = "US" Then
                        drError("rstate") = DtImportedExcel.Rows(i)("rstate").ToString()
                        drError("rzip") = DtImportedExcel.Rows(i)("rzip").ToString()
                    Else
                        drError("rstate") = DtImportedExcel.Rows(i)("Province").ToString()
                        drError("rzip") = DtImportedExcel.Rows(i)("PostalCode").ToString()
                    End If

                    ' FileType falls back to the sheet name when the row has none.
                    If String.IsNullOrEmpty(DtImportedExcel.Rows(i)("FileType").ToString()) Then
                        drError("FileType") = NameOfExcelWorksheet
                    Else
                        drError("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                    End If

                    drError("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                    DtError.Rows.Add(drError)
                End If
            Next
            ' The caller receives the DtError object itself, so later changes to DtError show in
            ' the caller's table.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch excError As Exception
            ' Errors are only shown; the method still returns an empty string.
            MsgBox(excError.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row that carries any Error text, then classifies the rest: "1" means a new
    ''' recipient, and "2" means a recipient with the same search key already exists for this filer,
    ''' with its id stored in ExistId. From here on Error holds a status code rather than a message,
    ''' which Modify reads.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        ' Any non-empty Error removes the row; backward order keeps the remaining indices valid.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For n As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' Every surviving row starts as a new recipient; the lookup below turns matches into
            ' "2".
            DtImportedExcel.Rows(n)("Error") = "1"
        Next

        Try

            'exists recipient
            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1

                Dim strTaxId As String = DtImportedExcel.Rows(j)("rfin").ToString.Trim

                Dim rname1 As String = DtImportedExcel.Rows(j)("rname1").ToString.Trim
                Dim LastName As String = DtImportedExcel.Rows(j)("LastName").ToString.Trim
                Dim CompanyName As String = DtImportedExcel.Rows(j)("CompanyName").ToString.Trim


                ' Search key is the encrypted tax id, first name, last name and company name
                ' joined by single spaces and trimmed, so an empty last name leaves a double
                ' space; Modify builds the stored Description the same way, so a recipient saved
                ' earlier is found again when its tax id fits in 11 characters and its names in
                ' 40.
                Dim searchTerm As String = DataEncryption.Encrypt(strTaxId) & " " & rname1 & " " & LastName & " " & CompanyName
                searchTerm = searchTerm.Trim
                ' Three slots, two of them set.
                Dim paramSqLite(2) As SQLiteParameter
                paramSqLite(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(j)("FilerId").ToString())
                paramSqLite(1) = New SQLiteParameter("@Number", searchTerm)

                Dim getExistReciDs As DataSet = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, paramSqLite)

                ' Only the first match is used, and column 1 of that row is taken as the existing
                ' recipient's id.
                If getExistReciDs.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(j)("Error") = "2"
                    DtImportedExcel.Rows(j)("ExistId") = getExistReciDs.Tables(0)(0)(1)
                End If
            Next
            MyMsg.FlushMemory()
        Catch excError As Exception
            ' A failed lookup leaves the remaining rows at "1", so Modify treats them as new
            ' recipients.
            MsgBox(excError.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' Writes DtError, not excelDataTable, to the error workbook for this filer.
        Return BaseExcelImport.SaveToErrorExcelWithName2(DtError, FilerId)
    End Function

    ''' <summary>
    ''' Writes recipients for rows whose Error is "1" (insert of a new entity plus a filer link) or
    ''' "2" (update of address and phone on ExistId); rows with any other Error value are skipped.
    ''' Text fields are cut to their column limits before binding.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dictionaryResult As New Dictionary(Of String, String)
        Dim stateProvince As String
        ' An en-US TextInfo with user overrides off, so province names are title-cased the same
        ' way on every machine.
        Dim ti = New CultureInfo("en-US", False).TextInfo
        Dim recipientVm As PersonVM
        Dim taxId As String
        Dim description As String
        Try
            recipientVm = New PersonVM
            For Each rowImported In DtImportedExcel.Rows
                ' rowImported has no declared type, so these comparisons with the Error value are
                ' late-bound.
                If rowImported("Error") = "1" Then
                    ' Only the first 11 characters of rfin are used, trimmed, then encrypted; the
                    ' encrypted text is what the recipient row stores and what the Description
                    ' starts with.
                    taxId = DataEncryption.Encrypt(StringUtil.GetLeft(rowImported("rfin"), 11).Trim())

                    recipientVm = New PersonVM
                    With recipientVm
                        ' Classified by the length of those 11 characters: "12-3456789" has 10 and
                        ' is stored as not SSN, while "123-45-6789" (11) or "123456789" (9) counts
                        ' as SSN.
                        If (StringUtil.GetLeft(rowImported("rfin"), 11).Trim.Length = 10) Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If
                        .EntityName2 = StringUtil.GetLeft(rowImported("CompanyName"), GLOBAL_MAX_LENGTH_40).Trim
                        .AddressLine1 = StringUtil.GetLeft(rowImported("raddress1"), GLOBAL_MAX_LENGTH_40).Trim
                        .AddressLine2 = StringUtil.GetLeft(rowImported("raddress2"), GLOBAL_MAX_LENGTH_40).Trim
                        .City = StringUtil.GetLeft(rowImported("rcity"), GLOBAL_MAX_LENGTH_40).Trim
                        .CountryCode = UCase(StringUtil.GetLeft(rowImported("CountryCode"), 2)).Trim
                        ' US is detected case-insensitively from the first two characters of
                        ' CountryCode.
                        If (StringUtil.GetLeft(rowImported("CountryCode"), 2).ToLower = "us") Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(rowImported("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(rowImported("rzip"), 10).Trim()
                        Else
                            'International Clients ONLY
                            stateProvince = StringUtil.GetLeft(rowImported("Province"), GLOBAL_MAX_LENGTH_25).ToLower.Trim()
                            ' Province is lowercased, trimmed and title-cased before GetProvince,
                            ' for example "NEW SOUTH WALES" becomes "New South Wales", and looked
                            ' up with the upper-cased country code.
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(rowImported("CountryCode"), 2).ToUpper, ti.ToTitleCase(stateProvince))
                            .PostalCode = UCase(StringUtil.GetLeft(rowImported("PostalCode"), 15)).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(rowImported("rphone"), 20).Trim()
                        ' Only US and Canadian numbers are reformatted by NorthAmericaPhoneNumber;
                        ' others keep their first 20 characters as typed.
                        If .CountryCode = "US" OrElse .CountryCode = "CA" Then
                            If .Phone.Number.Length > 0 Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If
                        .TaxId = taxId
                        .PersonNameLast = StringUtil.GetLeft(rowImported("LastName"), GLOBAL_MAX_LENGTH_40).Trim()
                        .PersonNameFirst = StringUtil.GetLeft(rowImported("rname1"), GLOBAL_MAX_LENGTH_40).Trim()
                        .PersonNameMiddle = StringUtil.GetLeft(rowImported("MiddleName"), 1).Trim.ToUpper()
                        .PersonNameSuffix = StringUtil.GetLeft(rowImported("Suffix"), 3).Trim()

                        ' Same layout as the search key in DeleteExcelErrorData: encrypted id,
                        ' first name, last name and company, space-separated and trimmed.
                        description = taxId + " " + StringUtil.GetLeft(rowImported("rname1"), GLOBAL_MAX_LENGTH_40).Trim + " " + StringUtil.GetLeft(rowImported("LastName"), GLOBAL_MAX_LENGTH_40).Trim + " " + StringUtil.GetLeft(rowImported("CompanyName"), GLOBAL_MAX_LENGTH_40).Trim
                        description = description.Trim()
                        .Description = description
                    End With

                    ' Seventeen slots, of which 0 to 15 are filled.
                    Dim paramSqLite(16) As SQLiteParameter
                    paramSqLite(0) = New SQLiteParameter("@EntityName2", recipientVm.EntityName2)
                    ' Every imported recipient is stored with entity type "P".
                    paramSqLite(1) = New SQLiteParameter("@EntityType", "P")
                    paramSqLite(2) = New SQLiteParameter("@TaxId", taxId)
                    paramSqLite(3) = New SQLiteParameter("@PersonNameLast", recipientVm.PersonNameLast)
                    paramSqLite(4) = New SQLiteParameter("@PersonNameFirst", recipientVm.PersonNameFirst)
                    paramSqLite(5) = New SQLiteParameter("@PersonNameMiddle", recipientVm.PersonNameMiddle)
                    paramSqLite(6) = New SQLiteParameter("@PersonNameSuffix", recipientVm.PersonNameSuffix)
                    paramSqLite(7) = New SQLiteParameter("@AddressStreetLine1", recipientVm.AddressLine1)
                    paramSqLite(8) = New SQLiteParameter("@AddressStreetLine2", recipientVm.AddressLine2)
                    paramSqLite(9) = New SQLiteParameter("@AddressCity", recipientVm.City)
                    paramSqLite(10) = New SQLiteParameter("@AddressStateOrProvince", recipientVm.StateOrProvince)
                    paramSqLite(11) = New SQLiteParameter("@AddressPostalCode", recipientVm.PostalCode)
                    paramSqLite(12) = New SQLiteParameter("@AddressCountryCode", recipientVm.CountryCode)
                    paramSqLite(13) = New SQLiteParameter("@Phone", recipientVm.Phone.Number)
                    paramSqLite(14) = New SQLiteParameter("@IsSSN", recipientVm.IsTaxIdSsn)
                    paramSqLite(15) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewImportBusinessRecipient, paramSqLite)
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)

                    ' A short pause before looking up the new row's id by names and encrypted tax
                    ' id; the id is found by these values, not returned by the insert.
                    Thread.Sleep(50)
                    Dim recipientId As String = DataAccess.GetNewlyCreatedID(recipientVm.PersonNameFirst, recipientVm.PersonNameLast, recipientVm.EntityName2, taxId)
                    ' With no id found, the entity row stays but no filer link is added.
                    If Not String.IsNullOrEmpty(recipientId) Then
                        ' insert the recipient's business name info
                        Dim newNamedId As String = recipientId
                        Dim paramSqLiteBusinessData(3) As SQLiteParameter
                        paramSqLiteBusinessData(0) = New SQLiteParameter("@RecipientId", newNamedId)
                        paramSqLiteBusinessData(1) = New SQLiteParameter("@FilerId", FilerId)
                        paramSqLiteBusinessData(2) = New SQLiteParameter("@Description", recipientVm.Description)
                        ' Links the new entity to this filer, storing the Description that later
                        ' imports search on.
                        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewRecipient, paramSqLiteBusinessData)
                    End If

                ElseIf rowImported("Error") = "2" Then
                    ' update the existing recipient's business name info
                    Dim existId As Object = rowImported("ExistId")

                    Dim stateCode As String
                    Dim zipCode As String
                    Dim countryCode As String
                    Dim phone As String

                    ' Same US and non-US split as the insert path, with the province title-cased
                    ' before GetProvince.
                    If StringUtil.GetLeft(rowImported("CountryCode"), 2).ToLower = "us" Then
                        stateCode = UCase(StringUtil.GetLeft(rowImported("rstate"), 2))
                        zipCode = StringUtil.GetLeft(rowImported("rzip"), 10).Trim()
                        countryCode = "US"
                    Else
                        stateProvince = StringUtil.GetLeft(rowImported("Province"), GLOBAL_MAX_LENGTH_25).ToLower.Trim()
                        stateCode = GetProvince(StringUtil.GetLeft(rowImported("CountryCode"), 2).ToUpper, ti.ToTitleCase(stateProvince))
                        zipCode = UCase(StringUtil.GetLeft(rowImported("PostalCode"), 15)).Trim

                        countryCode = StringUtil.GetLeft(rowImported("CountryCode"), 2).Trim.ToUpper
                    End If

                    phone = StringUtil.GetLeft(rowImported("rphone"), 20).Trim()
                    ' Phone formatting follows the insert path.
                    If (countryCode = "US") OrElse (countryCode = "CA") Then
                        If phone.Length > 0 Then
                            phone = StringUtil.NorthAmericaPhoneNumber(phone)
                        End If
                    End If

                    ' Ten slots, nine filled; only address, phone and ControlId change, while
                    ' names and tax id of the existing recipient stay as stored.
                    Dim paramSqLiteBusinessData(9) As SQLiteParameter
                    paramSqLiteBusinessData(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(rowImported("raddress1"), GLOBAL_MAX_LENGTH_40).Trim())
                    paramSqLiteBusinessData(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(rowImported("raddress2"), GLOBAL_MAX_LENGTH_40).Trim())
                    paramSqLiteBusinessData(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(rowImported("rcity"), GLOBAL_MAX_LENGTH_40).Trim())
                    paramSqLiteBusinessData(3) = New SQLiteParameter("@AddressStateOrProvince", stateCode)
                    ' Taken from the row again instead of countryCode; both give the upper-cased
                    ' first two characters, since US was matched case-insensitively.
                    paramSqLiteBusinessData(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(rowImported("CountryCode"), 2)).Trim())
                    paramSqLiteBusinessData(5) = New SQLiteParameter("@AddressPostalCode", zipCode)
                    paramSqLiteBusinessData(6) = New SQLiteParameter("@Phone", phone)
                    paramSqLiteBusinessData(7) = New SQLiteParameter("@Id", existId)
                    paramSqLiteBusinessData(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, paramSqLiteBusinessData)
                End If
                MyMsg.FlushMemory()
            Next
        Catch excError As Exception
            ' A failure stops all remaining rows; rows already written stay written.
            MsgBox(excError.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        ' The dictionary is returned only when it holds entries; otherwise the caller gets
        ' Nothing.
        If dictionaryResult.Count > 0 Then
            Return dictionaryResult
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub PrepareData()
        ' Hands the import table and the current filer's id to PrepareDataWithName2 and shows any
        ' message it returns; nothing goes back to the caller.
        Dim errStr As String
        errStr = BaseExcelImport.PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)
        If errStr <> String.Empty Then
            MsgBox(errStr, , "1099-MISC Import")
        End If
    End Sub

    ''' <summary>
    ''' Inserts one 1099-MISC row per imported row, reading Error as an integer: 0 rolls back the
    ''' recipient entity, any other value is used as the recipient id. Afterwards it runs the
    ''' follow-up statements, cleans the state id table and removes the rolled-back rows; it always
    ''' returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try

            For Each dataExcel As DataRow In DtImportedExcel.Rows
                ' Late-bound conversion of the trimmed text to Integer; text that is not a whole
                ' number throws here and ends the whole loop in the Catch.
                Dim errnum As Integer = Trim(dataExcel("Error").ToString)
                If errnum = 0 Then
                    'Delete business entity
                    RollBackBusinessEntity(dataExcel)
                Else
                    ' ClientId numbers forms for this recipient id: the current maximum plus one,
                    ' or 1 when none exists; for example, a maximum of "4" gives "5".
                    Dim maxTransaction As String = DataAccess.GetMaxTransaction("IrsFormData1099Misc", errnum)
                    If String.IsNullOrWhiteSpace(maxTransaction) Then
                        ' Assigning the Integer 1 stores the string "1".
                        maxTransaction = 1
                    Else
                        maxTransaction = (Integer.Parse(maxTransaction) + 1).ToString
                    End If

                    ' Forty-one slots, of which 0 to 38 are filled.
                    Dim paramSqLite(40) As SQLiteParameter
                    paramSqLite(0) = New SQLiteParameter("@AccountNumber", UCase(StringUtil.GetLeft(dataExcel("raccountno"), 20).Trim()))

                    'Boolean value
                    'rfatca
                    Dim isFATCA As String = String.Empty
                    ' Flags are read from the first five upper-cased characters: "", "0" and
                    ' "FALSE" give "0", "1" and "TRUE" give "1", and any other text leaves an
                    ' empty string; the three later flags use the same mapping.
                    Dim strItemImported As String = StringUtil.GetLeft(UCase(dataExcel("rfatca").ToString), 5)
                    If strItemImported = "" OrElse strItemImported = "0" OrElse strItemImported = "FALSE" Then
                        isFATCA = "0"
                    ElseIf strItemImported = "1" OrElse strItemImported = "TRUE" Then
                        isFATCA = "1"
                    End If
                    paramSqLite(1) = New SQLiteParameter("@IsFATCA", isFATCA)

                    'r2notice
                    Dim isSecondTaxIdNoted As String = String.Empty
                    strItemImported = StringUtil.GetLeft(UCase(dataExcel("r2notice").ToString), 5)
                    If strItemImported = "" OrElse strItemImported = "0" OrElse strItemImported = "FALSE" Then
                        isSecondTaxIdNoted = "0"
                    ElseIf strItemImported = "1" OrElse strItemImported = "TRUE" Then
                        isSecondTaxIdNoted = "1"
                    End If
                    paramSqLite(2) = New SQLiteParameter("@IsSecondTaxIdNoted", isSecondTaxIdNoted)


                    ' Each money column takes its first 16 characters through CheckImportAmt.
                    paramSqLite(3) = New SQLiteParameter("@AmtRent", CheckImportAmt(StringUtil.GetLeft(dataExcel("f1"), 16)))
                    paramSqLite(4) = New SQLiteParameter("@AmtRoyalties", CheckImportAmt(StringUtil.GetLeft(dataExcel("f2"), 16)))
                    paramSqLite(5) = New SQLiteParameter("@AmtOtherIncome", CheckImportAmt(StringUtil.GetLeft(dataExcel("f3"), 16)))
                    paramSqLite(6) = New SQLiteParameter("@AmtFederalIncomeTaxWithheld", CheckImportAmt(StringUtil.GetLeft(dataExcel("f4"), 16)))
                    paramSqLite(7) = New SQLiteParameter("@AmtFishingBoatProceeds", CheckImportAmt(StringUtil.GetLeft(dataExcel("f5"), 16)))
                    paramSqLite(8) = New SQLiteParameter("@AmtMedicalPayments", CheckImportAmt(StringUtil.GetLeft(dataExcel("f6"), 16)))

                    'f7
                    Dim isSoldResaleProducts5000Plus As String = String.Empty
                    strItemImported = StringUtil.GetLeft(UCase(dataExcel("f7_bit").ToString), 5)
                    If strItemImported = "" OrElse strItemImported = "0" OrElse strItemImported = "FALSE" Then
                        isSoldResaleProducts5000Plus = "0"
                    ElseIf strItemImported = "1" OrElse strItemImported = "TRUE" Then
                        isSoldResaleProducts5000Plus = "1"
                    End If
                    paramSqLite(9) = New SQLiteParameter("@IsSoldResaleProducts5000Plus", isSoldResaleProducts5000Plus)

                    paramSqLite(10) = New SQLiteParameter("@AmtSubstitutePayInLieuDivOrInt", CheckImportAmt(StringUtil.GetLeft(dataExcel("f8"), 16)))
                    paramSqLite(11) = New SQLiteParameter("@AmtCropInsuranceProceeds", CheckImportAmt(StringUtil.GetLeft(dataExcel("f9"), 16)))
                    paramSqLite(12) = New SQLiteParameter("@AmtGrossProceedsPaidAttorney", CheckImportAmt(StringUtil.GetLeft(dataExcel("f10"), 16)))
                    paramSqLite(13) = New SQLiteParameter("@AmtSection409ADeferrals", CheckImportAmt(StringUtil.GetLeft(dataExcel("f12"), 16)))
                    paramSqLite(14) = New SQLiteParameter("@AmtCashTips", CheckImportAmt(StringUtil.GetLeft(dataExcel("f13a"), 16)))

                    ' The two code columns keep 3 characters here, while ValidateFields hands 4 to
                    ' the validator.
                    paramSqLite(15) = New SQLiteParameter("@TTOC1", StringUtil.GetLeft(dataExcel("f13b_1"), 3))
                    paramSqLite(16) = New SQLiteParameter("@TTOC2", StringUtil.GetLeft(dataExcel("f13b_2"), 3))
                    paramSqLite(17) = New SQLiteParameter("@AmtOverTime", CheckImportAmt(StringUtil.GetLeft(dataExcel("f14"), 16)))
                    paramSqLite(18) = New SQLiteParameter("@AmtSection409AIncome", CheckImportAmt(StringUtil.GetLeft(dataExcel("f15"), 16)))
                    paramSqLite(19) = New SQLiteParameter("@AmtTaxWithheldState01", CheckImportAmt(StringUtil.GetLeft(dataExcel("f16a"), 16)))
                    ' State codes keep two upper-cased characters and payer state ids up to 20.
                    paramSqLite(20) = New SQLiteParameter("@StateCode01", UCase(StringUtil.GetLeft(dataExcel("f17a"), 2)).Trim())
                    paramSqLite(21) = New SQLiteParameter("@PayerStateCode01", UCase(StringUtil.GetLeft(dataExcel("f17aNum"), 20)).Trim())

                    'f17a_bit
                    Dim isStateFiling1 As String = String.Empty
                    strItemImported = StringUtil.GetLeft(UCase(dataExcel("f17a_bit").ToString), 5)
                    If strItemImported = "" OrElse strItemImported = "0" OrElse strItemImported = "FALSE" Then
                        isStateFiling1 = "0"
                    ElseIf strItemImported = "1" OrElse strItemImported = "TRUE" Then
                        isStateFiling1 = "1"
                    End If
                    paramSqLite(22) = New SQLiteParameter("@IsStateFiling1", isStateFiling1)

                    paramSqLite(23) = New SQLiteParameter("@AmtIncomeState01", CheckImportAmt(StringUtil.GetLeft(dataExcel("f18a"), 16)))
                    paramSqLite(24) = New SQLiteParameter("@AmtTaxWithheldState02", CheckImportAmt(StringUtil.GetLeft(dataExcel("f16b"), 16)))
                    paramSqLite(25) = New SQLiteParameter("@StateCode02", UCase(StringUtil.GetLeft(dataExcel("f17b"), 2)).Trim())
                    paramSqLite(26) = New SQLiteParameter("@PayerStateCode02", UCase(StringUtil.GetLeft(dataExcel("f17bNum"), 20)).Trim())

                    'f17b_bit
                    Dim isStateFiling2 As String = String.Empty
                    strItemImported = StringUtil.GetLeft(UCase(dataExcel("f17b_bit").ToString), 5)
                    If strItemImported = "" OrElse strItemImported = "0" OrElse strItemImported = "FALSE" Then
                        isStateFiling2 = "0"
                    ElseIf strItemImported = "1" OrElse strItemImported = "TRUE" Then
                        isStateFiling2 = "1"
                    End If
                    paramSqLite(27) = New SQLiteParameter("@IsStateFiling2", isStateFiling2)

                    paramSqLite(28) = New SQLiteParameter("@AmtIncomeState02", CheckImportAmt(StringUtil.GetLeft(dataExcel("f18b"), 16)))

                    paramSqLite(29) = New SQLiteParameter("@IsCorrected", 0)
                    paramSqLite(30) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                    paramSqLite(31) = New SQLiteParameter("@IsFinished", 1)
                    paramSqLite(32) = New SQLiteParameter("@ClientId", maxTransaction)
                    ' The same value as errnum, converted again from the row's text.
                    paramSqLite(33) = New SQLiteParameter("@RecipientId", CInt(Trim(dataExcel("Error").ToString)))
                    paramSqLite(34) = New SQLiteParameter("@IsVoid", 0)
                    paramSqLite(35) = New SQLiteParameter("@IsPrinted", 0)
                    paramSqLite(36) = New SQLiteParameter("@IsEFile", 0)
                    paramSqLite(37) = New SQLiteParameter("@FilerId", FilerId)
                    ' f11 is bound in the last filled slot, after the bookkeeping values.
                    paramSqLite(38) = New SQLiteParameter("@AmtFishPurchased", CheckImportAmt(StringUtil.GetLeft(dataExcel("f11"), 16)))
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1099Misc, paramSqLite)
                    MyMsg.FlushMemory()
                End If
            Next
            ' These statements run once after all inserts, not per row.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1099Misc)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Save1099MiscStateId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RemoveBlankStateId)
            ' A new MdiHostVm is created here only to run CleanupStateIdTable.
            Dim vm As New MdiHostVm
            vm.CleanupStateIdTable()
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Error text is compared numerically with 0, so only rolled-back rows are removed,
                ' walking backwards to keep indices valid.
                If DtImportedExcel.Rows(i)("Error").ToString = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
        Catch excError As Exception
            ' A failure leaves earlier rows inserted and skips the follow-up statements and the
            ' row removal.
            MsgBox(excError.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Copies one imported row into a RecipientVm and an IrsForm1099MiscVm and returns the results
    ''' of Validator1099Misc.ValidImport, whose keys ValidateExcelData splits on "|" and "," to find
    ''' the affected columns. Amounts are cut to 16 characters and the two code columns to 4 before
    ''' validation.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' Sync up the imported row with a recipient and a 1099-MISC form.
        Dim currRecipient As New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
        Dim stateProvince As String
        Dim ti = New CultureInfo("en-US", False).TextInfo

        currRecipient.TaxId = drImportedExcel("rfin").ToString.Trim
        currRecipient.PersonNameFirst = drImportedExcel("rname1").ToString.Trim
        currRecipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString.Trim
        currRecipient.PersonNameLast = drImportedExcel("LastName").ToString.Trim
        currRecipient.PersonNameSuffix = drImportedExcel("Suffix").ToString.Trim
        currRecipient.EntityName2 = drImportedExcel("CompanyName").ToString.Trim
        currRecipient.AddressLine1 = drImportedExcel("raddress1").ToString.Trim
        currRecipient.AddressLine2 = drImportedExcel("raddress2").ToString.Trim
        currRecipient.City = drImportedExcel("rcity").ToString.Trim
        currRecipient.CountryCode = drImportedExcel("CountryCode").ToString.Trim
        ' Phone keeps its raw text here; it is reformatted only when Modify saves it.
        currRecipient.Phone.Number = drImportedExcel("rphone").ToString
        ' Case-insensitive US test; other countries use Province and PostalCode, with the province
        ' title-cased, for example "ONTARIO" becomes "Ontario".
        If UCase(currRecipient.CountryCode) = "US" Then
            currRecipient.StateOrProvince = drImportedExcel("rstate").ToString.ToUpper.Trim
            currRecipient.PostalCode = drImportedExcel("rzip").ToString.Trim
        Else
            stateProvince = drImportedExcel("Province").ToString.ToLower.Trim
            currRecipient.StateOrProvince = ti.ToTitleCase(stateProvince)
            currRecipient.PostalCode = drImportedExcel("PostalCode").ToString.Trim
        End If

        Dim curr1099MiscVm As New IrsForm1099MiscVm(currRecipient)
        curr1099MiscVm.CurrFilerId = FilerId
        ' Account number is cut to 22 characters here, while UpdateTaxForm stores only 20.
        curr1099MiscVm.AccountNumber = StringUtil.GetLeft(drImportedExcel("raccountno").ToString, 22).ToUpper.Trim
        ' These five columns must already hold text CBool accepts; ValidateExcelData passes them
        ' through BooleanCheck before calling here.
        curr1099MiscVm.IsFatcaFilingRequirement = CBool(drImportedExcel("rfatca").ToString.Trim)
        curr1099MiscVm.IsSecondTaxIdNotice = CBool(drImportedExcel("r2notice").ToString.Trim)
        curr1099MiscVm.HasPayerMadeDirectSalesGt5000 = CBool(drImportedExcel("f7_bit").ToString.Trim)
        curr1099MiscVm.IsStateFiling1 = CBool(drImportedExcel("f17a_bit").ToString.Trim)
        curr1099MiscVm.IsStateFiling2 = CBool(drImportedExcel("f17b_bit").ToString.Trim)
        curr1099MiscVm.Rents = StringUtil.GetLeft(drImportedExcel("f1").ToString, 16)
        curr1099MiscVm.Royalties = StringUtil.GetLeft(drImportedExcel("f2").ToString, 16)
        curr1099MiscVm.OtherIncome = StringUtil.GetLeft(drImportedExcel("f3").ToString, 16)
        curr1099MiscVm.FederalTaxWithheld = StringUtil.GetLeft(drImportedExcel("f4").ToString, 16)
        curr1099MiscVm.FishingBoatProceeds = StringUtil.GetLeft(drImportedExcel("f5").ToString, 16)
        curr1099MiscVm.PmtMedicalAndHealthCare = StringUtil.GetLeft(drImportedExcel("f6").ToString, 16)
        curr1099MiscVm.PmtSubstituteInLieuOfDivOrInt = StringUtil.GetLeft(drImportedExcel("f8").ToString, 16)
        curr1099MiscVm.CropInsuranceProceeds = StringUtil.GetLeft(drImportedExcel("f9").ToString, 16)
        curr1099MiscVm.PmtGrossProceedsToAttorney = StringUtil.GetLeft(drImportedExcel("f10").ToString, 16)
        curr1099MiscVm.FishPurchased = StringUtil.GetLeft(drImportedExcel("f11").ToString, 16)
        curr1099MiscVm.Section409ADeferrals = StringUtil.GetLeft(drImportedExcel("f12").ToString, 16)
        curr1099MiscVm.CashTips = StringUtil.GetLeft(drImportedExcel("f13a").ToString, 16)
        curr1099MiscVm.TTOC1 = StringUtil.GetLeft(drImportedExcel("f13b_1").ToString, 4)
        curr1099MiscVm.TTOC2 = StringUtil.GetLeft(drImportedExcel("f13b_2").ToString, 4)
        curr1099MiscVm.Overtime = StringUtil.GetLeft(drImportedExcel("f14").ToString, 16)
        curr1099MiscVm.Section409AIncome = StringUtil.GetLeft(drImportedExcel("f15").ToString, 16)
        curr1099MiscVm.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f16a").ToString, 16)
        curr1099MiscVm.StateCode1 = drImportedExcel("f17a").ToString.ToUpper.Trim
        curr1099MiscVm.StateId1 = drImportedExcel("f17aNum").ToString.ToUpper.Trim
        curr1099MiscVm.StateIncome1 = StringUtil.GetLeft(drImportedExcel("f18a").ToString, 16)
        curr1099MiscVm.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f16b").ToString, 16)
        curr1099MiscVm.StateCode2 = drImportedExcel("f17b").ToString.ToUpper.Trim
        curr1099MiscVm.StateId2 = drImportedExcel("f17bNum").ToString.ToUpper.Trim
        curr1099MiscVm.StateIncome2 = StringUtil.GetLeft(drImportedExcel("f18b").ToString, 16)
        MyMsg.FlushMemory()

        Dim validator = New Validator1099Misc

        Return validator.ValidImport(curr1099MiscVm)
    End Function

    ''' <summary>
    ''' Deletes the recipient entity matched by encrypted tax id, first name, last name and company
    ''' name; UpdateTaxForm calls it for rows whose Error is 0, and it always returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        ' Encrypted from the whole trimmed rfin, while Modify encrypts only its first 11
        ' characters, so a longer tax id does not match the stored value.
        Dim taxId As Object = DataEncryption.Encrypt(drImport("rfin").ToString.Trim)
        Dim firstName As String = drImport("rname1").ToString.Trim
        Dim lastName As String = drImport("LastName").ToString.Trim
        Dim name2 As String = drImport("CompanyName").ToString.Trim
        ' Five slots, four filled.
        Dim paramSqLite(4) As SQLiteParameter
        paramSqLite(0) = New SQLiteParameter("@TaxId", taxId)
        paramSqLite(1) = New SQLiteParameter("@FirstName", firstName)
        paramSqLite(2) = New SQLiteParameter("@LastName", lastName)
        paramSqLite(3) = New SQLiteParameter("@name2", name2)
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, paramSqLite)

        Return Nothing
    End Function

End Class
