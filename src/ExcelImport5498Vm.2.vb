' Imports a spreadsheet of 5498 records for the current filer into the SQLite data store, one
' stage per overridden BaseExcelImport method. Rows are read into the inherited DtImportedExcel
' table, normalized and validated, and failures are written as text into its Error column. Later
' stages read that column: rows with a message are copied to DtError and then removed. The
' remaining rows are coded 1 for a new recipient or 2 for a recipient already stored for this
' filer, and recipients are then inserted or updated before the form rows are created. Each stage
' reads the Error values left by the stage before it, so the stages depend on running in that
' sequence against the same table, with failures reported mostly through message boxes and
' returned strings rather than exceptions.
Imports System.Globalization
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.ViewModel.Base.DataAccess
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Data.SQLite
Imports DocumentFormat.OpenXml.Packaging
Imports TaxSoftware.Library
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.FileIO


''' <summary>
''' Every stage works on the inherited DtImportedExcel and DtError tables, so one instance carries
''' the state of a single import from reading the file through saving the forms.
''' </summary>
Public Class ExcelImport5498Vm
    Inherits BaseExcelImport

    Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    ''' <summary>
    ''' Serves as the worksheet name handed to ReadExcelFile and as the FileType stamped on every
    ''' row, and is also concatenated into the wrong-template message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "5498"
    ''' <summary>
    ''' Number of template instruction rows above the data; it widens the read range in GetExcelData
    ''' and is the minimum row count RemoveImportInstructionRows accepts before removing anything.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 2
    ''' <summary>
    ''' Column count passed to ReadExcelFile, so the read covers this many columns of the template
    ''' sheet.
    ''' </summary>
    Protected Property TotalColumns As Integer = 39
    Public Shared Property Message As String
    ''' <summary>
    ''' Its backing field _CurrMdiHostVm is what ValidateFields hands to each RecipientVm it builds.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

    ''' <summary>
    ''' Returns an empty string on success and a user-facing message otherwise; excelDataTable is
    ''' assigned only on success, to the result of DeleteExtraNum over the loaded rows.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal countOfRecords As Integer,
                                           ByRef excelDataTable As DataTable) As String
        Dim tempPath As String = String.Empty

        Try
            ' The import works on a fixed-name copy in the temp folder so the user's file is never
            ' opened directly; a copy left by an earlier import is deleted first so FileCopy can
            ' write the new one.
            If IO.File.Exists(BaseVm.TempFolderPath & "excel.xlsx") Then
                IO.File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If

            FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")
            tempPath = BaseVm.TempFolderPath & "excel.xlsx"
            Dim title As String
            Dim spreadsheetDoc As SpreadsheetDocument
            Try
                ' Opened read-only just to read package properties; a file the Open XML SDK cannot
                ' open as a spreadsheet is reported as not a correct file.
                spreadsheetDoc = SpreadsheetDocument.Open(tempPath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            ' The document Title has to contain the software's tax year, which ties the file to
            ' this year's template; a workbook with no Title gets the same get-the-template
            ' message.
            title = spreadsheetDoc.PackageProperties.Title
            If title IsNot Nothing Then
                ' The package is disposed before ReadExcelFile opens the same copy again, so it is
                ' not held open twice.
                spreadsheetDoc.Dispose()
                If title.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' The read range covers the instruction rows as well as the requested records,
                    ' e.g. 100 records plus 2 instruction rows gives 102 rows.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        ' Clearing first keeps rows left from a previous import out of this one.
                        DtImportedExcel.Clear()

                        ReadExcelFile(tempPath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        ' NameOfExcelWorksheet is an Object holding "5498", so this yields "Please
                        ' choose a correct 5498 template."
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    ' A sheet that read without an exception but produced no rows is treated as
                    ' the wrong file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    Else
                        ' Instruction rows are dropped, the working columns used by later stages
                        ' are added to the imported table, and DtError gets its columns; the
                        ' messages these steps return are not checked here.
                        RemoveImportInstructionRows()

                        CreateImportDataTableFields()

                        CreateImportDataErrors()
                        excelDataTable = DeleteExtraNum(DtImportedExcel)

                        Return String.Empty
                    End If
                Else
                    Return "Please get the template and try again."
                End If

            Else
                spreadsheetDoc.Dispose()
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            ' Best-effort removal of the temp copy; a failure to delete is swallowed so the
            ' original exception message is the one shown and returned.
            Try
                Kill(tempPath)
            Catch
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every exit path, including each early Return inside the Try.
            MyMsg.FlushMemory()
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Leaves the table untouched and returns a message when it is missing or shorter than
    ''' CountOfInstructionRows; an exception during removal is swallowed and the method still
    ''' returns an empty string.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
            End If
            ' Removing the instruction rows used when creating the excel template
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                ' Rows are removed from the highest index down so a removal never shifts a row
                ' still to be removed; with CountOfInstructionRows at 2 the loop runs once, for i
                ' = 0, removing only the first row.
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch exp As Exception

        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the Error column and the bookkeeping columns later stages write; the check on Error
    ''' stands for all eleven, so calling this again on the same table adds nothing.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If
        ' Add some fields for needed for tax form data creating
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ExistId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only integer column; the others hold text, including the flags later
            ' set to 0 or 1.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' DtError holds the recipient identity and address shown to the user for rejected rows; for
    ''' non-US rows its rstate and rzip columns carry province and postal code, as
    ''' GetImportErrorData fills them.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If
        'create the table for errors.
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

    Public Overrides Sub DeleteData()
        Try
            Dim sqlParameterArray(2) As SQLiteParameter
            sqlParameterArray(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Delete5498ByFiler, sqlParameterArray)
        Catch exp As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes each row in place, runs the form validator on it and records its messages in
    ''' Error, then drops blank rows and stamps defaults on the rest. Returns an empty string on
    ''' success; on an exception it returns the message after marking the rows not yet processed.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim rstate1 As String
        Dim i As Integer
        Try
            ' Rows are only changed in this loop, never removed, so the count fixed here stays
            ' valid throughout.
            Dim lastIndex As Integer = DtImportedExcel.Rows.Count - 1
            For i = 0 To lastIndex
                ' StrErrorResult is shared across rows, so it is reset to the "Error |" prefix for
                ' each one; GetImportErrorData later recognizes rejected rows by that leading
                ' word.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' An empty country becomes US, which later selects the state and ZIP columns
                ' rather than province and postal code; any other value is rewritten by
                ' ValidCountryCode.
                If DtImportedExcel.Rows(i)("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(i)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i)("CountryCode").ToString)
                End If
                ' State and account number are upper-cased in the table itself, so the validator
                ' and later stages see the normalized text.
                rstate1 = DtImportedExcel.Rows(i)("rstate").ToString.ToUpper
                DtImportedExcel.Rows(i)("rstate") = rstate1
                Dim accountNumber As String = DtImportedExcel.Rows(i)("ACCOUNT_NO").ToString.ToUpper().Trim
                DtImportedExcel.Rows(i)("ACCOUNT_NO") = accountNumber

                ' BOX 7 , Checkboxes are in excel sheet.
                Dim result As String = DtImportedExcel.Rows(i)("BOX7_IRA").ToString.ToUpper
                ' Checkbox cells are upper-cased and rewritten through BooleanCheck, giving the
                ' text UpdateTaxForm later maps to 0 or 1.
                DtImportedExcel.Rows(i)("BOX7_IRA") = ExcelUtil.BooleanCheck(result)

                result = DtImportedExcel.Rows(i)("BOX7_SEP").ToString.ToUpper
                DtImportedExcel.Rows(i)("BOX7_SEP") = ExcelUtil.BooleanCheck(result)

                result = DtImportedExcel.Rows(i)("BOX7_SIMPLE").ToString.ToUpper
                DtImportedExcel.Rows(i)("BOX7_SIMPLE") = ExcelUtil.BooleanCheck(result)

                result = DtImportedExcel.Rows(i)("BOX7_ROTH_IRA").ToString.ToUpper
                DtImportedExcel.Rows(i)("BOX7_ROTH_IRA") = ExcelUtil.BooleanCheck(result)

                result = DtImportedExcel.Rows(i)("BOX11").ToString.ToUpper
                DtImportedExcel.Rows(i)("BOX11") = ExcelUtil.BooleanCheck(result)

                result = DtImportedExcel.Rows(i)("BOX13C").ToString.Trim
                ' Box 13c and box 14b codes are trimmed and rewritten by the ExcelUtil helpers
                ' before validation reads them.
                DtImportedExcel.Rows(i)("BOX13C") = ExcelUtil.ArrangeCode13Of5498(result)

                result = DtImportedExcel.Rows(i)("BOX14B").ToString.Trim
                DtImportedExcel.Rows(i)("BOX14B") = ExcelUtil.ArrangeCode14Of5498(result)

                ' Validation runs after all normalization above, so its rules see the rewritten
                ' values.
                Dim resultDic = Me.ValidateFields(DtImportedExcel.Rows(i))
                For Each resultPair In resultDic
                    ' Each key carries comma-separated column names after its first "|", e.g.
                    ' "X|BOX1,BOX2". The message is appended once for each listed column that
                    ' exists in the table, so a message naming two existing columns appears twice,
                    ' and a key naming no existing column adds nothing.
                    Dim columnNames = resultPair.Key.Split("|")(1).Split(",")
                    For Each columnName As String In columnNames
                        If DtImportedExcel.Columns.Contains(columnName) Then

                            StrValidationResult = resultPair.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' Error is overwritten with the accumulated text each time, so it ends
                            ' up holding every message for the row behind the "Error |" prefix; a
                            ' row with no matching message keeps Error empty.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult

                        End If
                    Next
                Next

                'remove blank row
                If DtImportedExcel.Rows(i)("rname1").ToString = String.Empty AndAlso
                   DtImportedExcel.Rows(i)("LastName").ToString = String.Empty AndAlso
                   DtImportedExcel.Rows(i)("CompanyName").ToString = String.Empty AndAlso
                   DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    ' Only rows with no names and no validation message are marked Blank, so a
                    ' nameless row that failed validation keeps its messages and reaches the error
                    ' report; placeholders are written over its empty identity fields.
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("rfin") = "Blank"
                    DtImportedExcel.Rows(i)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"
                End If
                MyMsg.FlushMemory()

            Next
            ' Blank rows are removed in a separate backward pass so that removals don't shift rows
            ' still to be checked.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The column was added as isVoid; DataTable column lookup falls back to a
                ' case-insensitive match, so IsVoid reaches it, and integers stored in these text
                ' columns become strings such as "0".
                DtImportedExcel.Rows(i)("IsVoid") = 0
                DtImportedExcel.Rows(i)("IsCorrected") = 0
                DtImportedExcel.Rows(i)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(i)("IsPrinted") = 0
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = 0
                DtImportedExcel.Rows(i)("IsFinished") = 1
                ' Every row gets this filer and the 5498 file type, which GetImportErrorData later
                ' copies into DtError.
                DtImportedExcel.Rows(i)("FilerId") = FilerId
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting the DefaultView orders only what is bound to the view; DtImportedExcel.Rows
            ' keeps its order, which is the order the later index loops walk.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"

            MyMsg.FlushMemory()


        Catch exp As Exception
            ' i still holds the index of the row being processed when the exception occurred, so
            ' the marking loop below starts at that row.
            MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & exp.Message & "|"
                End If
            Next
            Return exp.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds DtError on every call, copying only rows whose Error starts with "Error", so rows
    ''' marked Blank never appear; excelErrorTable receives the DtError object itself.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()

            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim error1 As String = DtImportedExcel.Rows(i)("Error").ToString
                If error1.Length > 0 Then
                    If error1.Substring(0, 5) = "Error" Then
                        Dim row1 As DataRow = DtError.NewRow()
                        row1("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                        row1("rfin") = DtImportedExcel.Rows(i)("rfin").ToString
                        row1("rname1") = DtImportedExcel.Rows(i)("rname1").ToString
                        row1("LastName") = DtImportedExcel.Rows(i)("LastName").ToString
                        row1("CompanyName") = DtImportedExcel.Rows(i)("CompanyName").ToString
                        row1("raddress1") = DtImportedExcel.Rows(i)("raddress1").ToString
                        row1("raddress2") = DtImportedExcel.Rows(i)("raddress2").ToString
                        row1("rcity") = DtImportedExcel.Rows(i)("rcity").ToString

                        ' For non-US rows the province and postal code take the place of state and
                        ' ZIP, so the error grid shows a single address layout for both cases.
                        If DtImportedExcel.Rows(i)("CountryCode").ToString = "US" Then
                            row1("rstate") = DtImportedExcel.Rows(i)("rstate").ToString
                            row1("rzip") = DtImportedExcel.Rows(i)("rzip").ToString
                        Else
                            row1("rstate") = DtImportedExcel.Rows(i)("Province").ToString
                            row1("rzip") = DtImportedExcel.Rows(i)("PostalCode").ToString
                        End If

                        row1("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                        row1("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                        DtError.Rows.Add(row1)
                    End If
                End If
            Next
            excelErrorTable = DtError
            MyMsg.FlushMemory()

        Catch exp As Exception
            ' An exception is shown but not returned; the method still returns an empty string,
            ' and excelErrorTable stays unassigned if the failure came before it was set.
            MsgBox(exp.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Turns Error from a message into a status code. Every row with a non-empty Error, including
    ''' each validation failure, is removed, and each remaining row is set to "1". Rows whose
    ''' recipient is already stored for the filer then become "2", with the stored id in ExistId, so
    ''' that Modify inserts the 1 rows and updates the 2 rows.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim rname1 As String
        Dim lastName As String
        Dim name2 As String
        ' Removal walks backward so that deleting a row doesn't skip the one after it.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i)("Error") = "1"

        Next
        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim tin = DtImportedExcel.Rows(i)("rfin").ToString().Trim
                rname1 = StringUtil.GetLeft(DtImportedExcel.Rows(i)("rname1").ToString, 40).Trim
                lastName = StringUtil.GetLeft(DtImportedExcel.Rows(i)("LastName").ToString, 40).Trim
                name2 = StringUtil.GetLeft(DtImportedExcel.Rows(i)("CompanyName").ToString, 40).Trim

                ' The lookup key is the encrypted TIN followed by first name, last name and
                ' company name, each cut to 40 characters, joined with single spaces and then
                ' trimmed. With no last name, the key holds two adjacent spaces between first name
                ' and company name. Modify builds its Description for new recipients in this same
                ' form.
                Dim number As String = DataEncryption.Encrypt(tin) & " " & rname1 & " " & lastName & " " & name2
                number = number.Trim()
                'check if already exist
                Dim params1(2) As SQLiteParameter
                params1(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i)("FilerId").ToString)
                params1(1) = New SQLiteParameter("@Number", number)

                Dim ds1 = DbUtils.ExecuteSqLiteDataset(DataConnString,
                                                        QueryBuilder.GetRecipientIdByFilerAndDescription, params1)
                If ds1.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                    ' The second column of the first matching row is taken as the existing
                    ' recipient id; any further matches are ignored.
                    DtImportedExcel.Rows(i)("ExistId") = ds1.Tables(0)(0)(1)
                End If
            Next
            MyMsg.FlushMemory()

        Catch ex As Exception
            ' A failing lookup shows the message and ends the loop, so the rows after it keep "1"
            ' and are treated as new by Modify.
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the rows collected in DtError rather than the table passed in, together with the
    ''' filer id.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return SaveToErrorExcelWithName2(DtError, FilerId)
    End Function

    ''' <summary>
    ''' Saves the recipient for each remaining row. Rows coded "1" create a new business entity and
    ''' link it to the filer, while rows coded "2" update the address and phone of the entity named
    ''' in ExistId and leave its names and TIN unchanged. Rows with any other Error value are
    ''' skipped.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim Saveresults As New Dictionary(Of String, String)
        ' ReSharper disable once LocalizableElement
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo

        Try
            Dim person1 As New PersonVM
            For Each row In DtImportedExcel.Rows
                Dim cleanRFIN As String
                If row("Error") = "1" Then ' these are the ones where we are going to do the update

                    ' clean data to insert
                    cleanRFIN = DataEncryption.Encrypt(StringUtil.GetLeft(row("rfin"), 11).Trim)

                    '' Getting form value on Excel.
                    Dim provincecon As String

                    person1 = New PersonVM
                    With person1
                        ' Only the trimmed length decides the SSN flag: exactly 10 characters
                        ' marks the TIN as not an SSN, and any other length, including 11 or
                        ' empty, marks it as one.
                        If (StringUtil.GetLeft(row("rfin"), 11).Trim.Length = 10) Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If

                        .EntityName2 = StringUtil.GetLeft(row("CompanyName"), 40).Trim
                        .AddressLine1 = StringUtil.GetLeft(row("raddress1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(row("raddress2"), 40).Trim
                        .City = StringUtil.GetLeft(row("rcity"), 40).Trim
                        .CountryCode = UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim
                        ' US addresses keep a 2-character upper-cased state and up to 10
                        ' characters of ZIP.
                        If StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(row("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(row("rzip"), 10).Trim
                        Else
                            ' The province is cut to 25 characters, lower-cased, trimmed and
                            ' title-cased before GetProvince looks it up, e.g. "  NEW south wales"
                            ' becomes "New South Wales"; up to 15 characters of postal code are
                            ' kept.
                            provincecon = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, ti.ToTitleCase(provincecon))
                            .PostalCode = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 20).Trim
                        ' Phone numbers are reformatted only for US and Canada and only when
                        ' present; other numbers are stored as typed, up to 20 characters.
                        If .CountryCode = "US" OrElse .CountryCode = "CA" Then
                            If .Phone.Number.Length > 0 Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If

                        .TaxId = cleanRFIN
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft((row("Suffix")), 3).Trim

                        ' Same key form DeleteExcelErrorData searches by; it becomes the
                        ' Description when the recipient is linked to the filer.
                        Dim recipientKey As String = cleanRFIN & " " &
                            StringUtil.GetLeft(row("rname1"), 40).Trim & " " &
                            StringUtil.GetLeft(row("LastName"), 40).Trim & " " &
                            StringUtil.GetLeft(row("CompanyName"), 40).Trim

                        recipientKey = recipientKey.Trim()

                        .Description = recipientKey
                    End With
                    Dim params(16) As SQLiteParameter
                    params(0) = New SQLiteParameter("@EntityName2", person1.EntityName2)
                    ' Each imported recipient is stored with entity type "P" and an empty control
                    ' id.
                    params(1) = New SQLiteParameter("@EntityType", "P")
                    params(2) = New SQLiteParameter("@TaxId", cleanRFIN)
                    params(3) = New SQLiteParameter("@PersonNameLast", person1.PersonNameLast)
                    params(4) = New SQLiteParameter("@PersonNameFirst", person1.PersonNameFirst)
                    params(5) = New SQLiteParameter("@PersonNameMiddle", person1.PersonNameMiddle)
                    params(6) = New SQLiteParameter("@PersonNameSuffix", person1.PersonNameSuffix)
                    params(7) = New SQLiteParameter("@AddressStreetLine1", person1.AddressLine1)
                    params(8) = New SQLiteParameter("@AddressStreetLine2", person1.AddressLine2)
                    params(9) = New SQLiteParameter("@AddressCity", person1.City)
                    params(10) = New SQLiteParameter("@AddressStateOrProvince", person1.StateOrProvince)
                    params(11) = New SQLiteParameter("@AddressPostalCode", person1.PostalCode)
                    params(12) = New SQLiteParameter("@AddressCountryCode", person1.CountryCode)
                    params(13) = New SQLiteParameter("@Phone", person1.Phone.Number)
                    params(14) = New SQLiteParameter("@IsSSN", person1.IsTaxIdSsn)
                    params(15) = New SQLiteParameter("@ControlId", String.Empty)
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewImportBusinessRecipient, params)

                    ' Runs right after the insert and before the new id is looked up; the query
                    ' takes no parameters.
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)

                    ' Adding a delay before calling GetNewlyCreatedID
                    Threading.Thread.Sleep(50) ' 50 ms delay, adjust as needed. Due to database parallel process there is missing recipients on import.

                    ' The new entity is found again by its names and encrypted TIN rather than by
                    ' an id returned from the insert; if nothing is found, the recipient is not
                    ' linked to the filer and the loop moves on.
                    Dim newRecipId = DataAccess.GetNewlyCreatedID(person1.PersonNameFirst, person1.PersonNameLast, person1.EntityName2, cleanRFIN)
                    If Not String.IsNullOrEmpty(newRecipId) Then
                        Dim params1(3) As SQLiteParameter
                        params1(0) = New SQLiteParameter("@RecipientId", newRecipId)
                        params1(1) = New SQLiteParameter("@FilerId", FilerId)
                        params1(2) = New SQLiteParameter("@Description", person1.Description)
                        ' The link row stores the recipient key as its Description, the value in
                        ' the form DeleteExcelErrorData's duplicate check builds.
                        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewRecipient, params1)
                    End If
                ElseIf row("Error") = "2" Then

                    ' ExistId was filled by DeleteExcelErrorData from the stored recipient
                    ' matching this row's key.
                    Dim recipId = row("ExistId")
                    Dim province As String
                    Dim cleanZIP As String
                    Dim countryCode1 As String
                    Dim phoneNumber As String

                    If StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us" Then
                        province = UCase(StringUtil.GetLeft(row("rstate"), 2))
                        cleanZIP = StringUtil.GetLeft(row("rzip"), 10).Trim
                        countryCode1 = "US"
                    Else
                        Dim provincecon = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim
                        province = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, ti.ToTitleCase(
                        provincecon))
                        cleanZIP = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim
                        ' For non-US rows the country code comes from the cell, cut to 2
                        ' characters and upper-cased; US rows use the literal "US" for the phone
                        ' rule.
                        countryCode1 = StringUtil.GetLeft(row("CountryCode"), 2).Trim.ToUpper

                    End If
                    phoneNumber = StringUtil.GetLeft(row("rphone"), 20).Trim
                    If countryCode1 = "US" OrElse countryCode1 = "CA" Then
                        If phoneNumber.Length > 0 Then
                            phoneNumber = StringUtil.NorthAmericaPhoneNumber(phoneNumber)
                        End If
                    End If

                    Dim params(9) As SQLiteParameter
                    params(0) = New SQLiteParameter("@AddressStreetLine1",
                                    StringUtil.GetLeft(row("raddress1"), 40).Trim)
                    params(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(row("raddress2"), 40).Trim)
                    params(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(row("rcity"), 40).Trim)
                    params(3) = New SQLiteParameter("@AddressStateOrProvince", province)
                    params(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim)
                    params(5) = New SQLiteParameter("@AddressPostalCode", cleanZIP)
                    params(6) = New SQLiteParameter("@Phone", phoneNumber)
                    params(7) = New SQLiteParameter("@Id", recipId)
                    params(8) = New SQLiteParameter("@ControlId", String.Empty)

                    ' Only the address, phone and control id change; the update is bound by the
                    ' stored entity id.
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, params)
                End If
                MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            ' An exception shows a message and ends the loop, so later rows are neither inserted
            ' nor updated, and the method still returns normally.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If Saveresults.Count > 0 Then
            Return Saveresults
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Delegates to PrepareDataWithName2 for the current filer and shows its result only when that
    ''' result is non-empty.
    ''' </summary>
    Public Overrides Sub PrepareData()

        Dim msg = PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)
        If msg <> String.Empty Then
            MsgBox(msg, MsgBoxStyle.OkOnly, "5498 Import")
        End If
    End Sub

    ''' <summary>
    ''' Creates one 5498 form record per row from the integer in Error. A value of 0 rolls back the
    ''' row's business entity instead. Any other value is used both as the recipient id and as the
    ''' key for numbering that recipient's forms.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            ' 2. Save the tax form data
            For Each row In DtImportedExcel.Rows()
                ' CInt accepts text such as "12" but throws on empty or non-numeric text, and the
                ' Catch below then ends the whole save.
                Dim errorFlag As Integer = CInt(Trim(row("Error").ToString()))

                If errorFlag = 0 Then
                    ' no modify
                    RollBackBusinessEntity(row)
                Else
                    'create data
                    Dim existBusinessId = errorFlag
                    ' ClientId continues the recipient's highest stored number: nothing stored
                    ' gives 1, and a stored "7" gives 8.
                    Dim existClientId As String = DataAccess.GetMaxTransaction("IrsFormData5498", existBusinessId)
                    If String.IsNullOrWhiteSpace(existClientId) Then
                        existClientId = 1
                    Else
                        existClientId = Integer.Parse(existClientId) + 1
                    End If
                    Dim createParams(33) As SQLiteParameter
                    createParams(1) = New SQLiteParameter("@IsEFile", 0)
                    createParams(2) = New SQLiteParameter("@RecipientId", CInt(Trim(row("Error").ToString())))
                    ' Amounts are cut to 16 characters, as validated, before CheckImportAmt converts them.
                    createParams(3) = New SQLiteParameter("@AmtIraContributions", CheckImportAmt(StringUtil.GetLeft(row("BOX1"), 16)))
                    createParams(4) = New SQLiteParameter("@AmtRollover", CheckImportAmt(StringUtil.GetLeft(row("BOX2"), 16)))
                    createParams(25) = New SQLiteParameter("@AmtRothIraConversion", CheckImportAmt(StringUtil.GetLeft(row("BOX3"), 16)))
                    createParams(5) = New SQLiteParameter("@AmtRecharacterized", CheckImportAmt(StringUtil.GetLeft(row("BOX4"), 16)))
                    createParams(6) = New SQLiteParameter("@AmtFairMarket", CheckImportAmt(StringUtil.GetLeft(row("BOX5"), 16)))
                    createParams(7) = New SQLiteParameter("@AmtLifeInsurance", CheckImportAmt(StringUtil.GetLeft(row("BOX6"), 16)))

                    Dim isIraRes = String.Empty
                    ' Each checkbox is read from its first 5 upper-cased characters: empty, "0" or
                    ' "FALSE" give "0", "1" or "TRUE" give "1", and anything else, such as "YES",
                    ' leaves an empty string as the parameter value.
                    Dim iraText = StringUtil.GetLeft(UCase(row("BOX7_IRA").ToString()), 5)

                    If (iraText = "" OrElse iraText = "0" OrElse iraText = "FALSE") Then
                        isIraRes = "0"
                    ElseIf (iraText = "1" OrElse iraText = "TRUE") Then
                        isIraRes = "1"
                    End If

                    createParams(8) = New SQLiteParameter("@IsIRA", isIraRes)

                    Dim isSepRes = String.Empty
                    ' Same mapping as the IRA checkbox above, applied to the SEP box.
                    Dim sepText = StringUtil.GetLeft(UCase(row("BOX7_SEP").ToString()), 5)

                    If (sepText = "" OrElse sepText = "0" OrElse sepText = "FALSE") Then
                        isSepRes = "0"
                    ElseIf (sepText = "1" OrElse sepText = "TRUE") Then
                        isSepRes = "1"
                    End If

                    createParams(9) = New SQLiteParameter("@IsSEP", isSepRes)

                    Dim isSimpleRes = String.Empty
                    ' Same mapping again, for the SIMPLE box.
                    Dim simpleText = StringUtil.GetLeft(UCase(row("BOX7_SIMPLE").ToString()), 5)

                    If (simpleText = "" OrElse simpleText = "0" OrElse simpleText = "FALSE") Then
                        isSimpleRes = "0"
                    ElseIf (simpleText = "1" OrElse simpleText = "TRUE") Then
                        isSimpleRes = "1"
                    End If

                    createParams(10) = New SQLiteParameter("@IsSIMPLE", isSimpleRes)


                    Dim isRothIraRes = String.Empty
                    ' Same mapping again, for the Roth IRA box.
                    Dim rothIraText = StringUtil.GetLeft(UCase(row("BOX7_ROTH_IRA").ToString()), 5)

                    If (rothIraText = "" OrElse rothIraText = "0" OrElse rothIraText = "FALSE") Then
                        isRothIraRes = "0"
                    ElseIf (rothIraText = "1" OrElse rothIraText = "TRUE") Then
                        isRothIraRes = "1"
                    End If

                    createParams(11) = New SQLiteParameter("@IsRothIRA", isRothIraRes)
                    createParams(12) = New SQLiteParameter("@AmtSEP", CheckImportAmt(StringUtil.GetLeft(row("BOX8"), 16)))
                    createParams(13) = New SQLiteParameter("@AmtSIMPLE", CheckImportAmt(StringUtil.GetLeft(row("BOX9"), 16)))
                    createParams(14) = New SQLiteParameter("@AmtRothIRA", CheckImportAmt(StringUtil.GetLeft(row("BOX10"), 16)))

                    Dim isRMDRes = String.Empty
                    ' Same mapping again, for box 11.
                    Dim rmdText = StringUtil.GetLeft(UCase(row("BOX11").ToString()), 5)

                    If (rmdText = "" OrElse rmdText = "0" OrElse rmdText = "FALSE") Then
                        isRMDRes = "0"
                    ElseIf (rmdText = "1" OrElse rmdText = "TRUE") Then
                        isRMDRes = "1"
                    End If
                    createParams(15) = New SQLiteParameter("@IsRMD", isRMDRes)

                    ' The RMD date goes through GetDateTimeStr, as in ValidateFields, so the saved
                    ' value matches the converted text that was validated.
                    createParams(16) = New SQLiteParameter("@DateRMD", GetDateTimeStr(row("BOX12A").ToString()))
                    createParams(17) = New SQLiteParameter("@AmtRMD", CheckImportAmt(StringUtil.GetLeft(row("BOX12B"), 16)))
                    createParams(18) = New SQLiteParameter("@AmtPostponed", CheckImportAmt(StringUtil.GetLeft(row("BOX13A"), 16)))
                    ' Year and code fields are only cut and trimmed; the postponed code was
                    ' already rewritten by ArrangeCode13Of5498 during validation.
                    createParams(19) = New SQLiteParameter("@YearPostponed", StringUtil.GetLeft(row("BOX13B"), 4).Trim)
                    createParams(20) = New SQLiteParameter("@CodePostponed", StringUtil.GetLeft(row("BOX13C"), 8).Trim)
                    createParams(21) = New SQLiteParameter("@AmtRepayments", CheckImportAmt(StringUtil.GetLeft(row("BOX14A"), 16)))
                    createParams(22) = New SQLiteParameter("@CodeRepayments",
                                        UCase(StringUtil.GetLeft(row("BOX14B"), 2)).Trim)

                    createParams(23) = New SQLiteParameter("@AmtAssetFairMarket", CheckImportAmt(StringUtil.GetLeft(row("BOX15A"), 16)))
                    createParams(24) = New SQLiteParameter("@CodeAsset", UCase(StringUtil.GetLeft(row("BOX15B"), 2)).Trim)
                    ' Every new form starts for the software's tax year and this filer, finished,
                    ' not void, unprinted, uncorrected and not e-filed.
                    createParams(26) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    createParams(27) = New SQLiteParameter("@IsFinished", 1)
                    createParams(28) = New SQLiteParameter("@ClientId", existClientId)
                    createParams(29) = New SQLiteParameter("@IsVoid", 0)
                    createParams(30) = New SQLiteParameter("@IsPrinted", 0)
                    createParams(31) = New SQLiteParameter("@IsCorrected", 0)
                    createParams(32) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20).Trim.ToUpper)
                    createParams(33) = New SQLiteParameter("@FilerId", FilerId)

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm5498,
                                                    createParams)
                    MyMsg.FlushMemory()
                End If
            Next

            ' Update Null box by default
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean5498)

            ' Rows coded 0 are dropped after the save, leaving only rows that produced a form;
            ' CDbl parses the same text CInt accepted above.
            Dim lastIndex As Integer = DtImportedExcel.Rows.Count - 1
            For i As Integer = lastIndex To 0 Step -1
                If CDbl(DtImportedExcel.Rows(i)("Error").ToString) = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

        Catch ex As Exception
            ' An exception shows a message and stops at the current row; rows already written stay
            ' written, and the default-box update and the final removal pass are skipped.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try

        ' Both paths reach this line, so the method returns Nothing whether or not the save
        ' succeeded.
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the view models the validator checks from one row. The RecipientVm gets the
    ''' recipient's identity and address untruncated, and the IrsForm5498Vm wraps it with the box
    ''' values. Amounts are cut to 16 characters, as in UpdateTaxForm, so validation sees the text
    ''' that will be saved. Returns the validator's dictionary of keyed messages, which
    ''' ValidateExcelData maps onto column names.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipBusinessEntity = New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        ' ReSharper disable once LocalizableElement
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        Dim provincecon As String

        With recipBusinessEntity
            .TaxId = drImportedExcel("rfin").ToString.Trim
            .PersonNameFirst = drImportedExcel("rname1").ToString.Trim
            .PersonNameMiddle = drImportedExcel("MiddleName").ToString.Trim
            .PersonNameLast = drImportedExcel("LastName").ToString.Trim
            .PersonNameSuffix = drImportedExcel("Suffix").ToString.Trim
            .EntityName2 = drImportedExcel("CompanyName").ToString.Trim
            .AddressLine1 = drImportedExcel("raddress1").ToString.Trim
            .AddressLine2 = drImportedExcel("raddress2").ToString.Trim
            .City = drImportedExcel("rcity").ToString.Trim
            .CountryCode = drImportedExcel("CountryCode").ToString.Trim
            .Phone.Number = drImportedExcel("rphone").ToString

            ' A non-US province is only lower-cased, trimmed and title-cased here, while Modify
            ' also passes it through GetProvince.
            If UCase(.CountryCode) = "US" Then
                .StateOrProvince = drImportedExcel("rstate").ToString.ToUpper.Trim
                .PostalCode = drImportedExcel("rzip").ToString.Trim
            Else
                provincecon = drImportedExcel("Province").ToString.ToLower.Trim
                .StateOrProvince = ti.ToTitleCase(provincecon)
                .PostalCode = drImportedExcel("PostalCode").ToString.Trim
            End If

        End With

        Dim irsForm5498 = New IrsForm5498Vm(recipBusinessEntity)
        ' The form is tied to the filer before any box is set.
        irsForm5498.CurrFilerId = FilerId

        With irsForm5498
            .AccountNumber = StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO").ToString, 22).ToUpper.Trim

            .AmtIraContributions = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 16)

            .AmtRollover = StringUtil.GetLeft(drImportedExcel("BOX2").ToString, 16)
            .AmtRothIraConversion = StringUtil.GetLeft(drImportedExcel("BOX3").ToString, 16)

            .AmtRecharacterized = StringUtil.GetLeft(drImportedExcel("BOX4").ToString, 16)

            .AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX5").ToString, 16)

            .AmtLifeInsurance = StringUtil.GetLeft(drImportedExcel("BOX6").ToString, 16)
            ' Checkbox cells are passed on as BooleanCheck rewrote them earlier in
            ' ValidateExcelData.
            .IsIra = drImportedExcel("BOX7_IRA").ToString
            .IsSep = drImportedExcel("BOX7_SEP").ToString
            .IsSimple = drImportedExcel("BOX7_SIMPLE").ToString
            .IsRothIra = drImportedExcel("BOX7_ROTH_IRA").ToString
            .AmtSep = StringUtil.GetLeft(drImportedExcel("BOX8").ToString, 16)

            .AmtSimple = StringUtil.GetLeft(drImportedExcel("BOX9").ToString, 16)

            .AmtRothIra = StringUtil.GetLeft(drImportedExcel("BOX10").ToString, 16)
            .IsRmd = drImportedExcel("BOX11").ToString
            .DateRmd = GetDateTimeStr(drImportedExcel("BOX12A").ToString)
            .AmtRmd = StringUtil.GetLeft(drImportedExcel("BOX12B").ToString, 16)

            .AmtPostponed = StringUtil.GetLeft(drImportedExcel("BOX13A").ToString, 16)

            .YearPostponed = StringUtil.GetLeft(drImportedExcel("BOX13B").ToString, 4).Trim
            .CodePostponed = StringUtil.GetLeft(drImportedExcel("BOX13C").ToString, 8).ToUpper.Trim

            .AmtRepayments = StringUtil.GetLeft(drImportedExcel("BOX14A").ToString, 16)

            .CodeRepayments = StringUtil.GetLeft(drImportedExcel("BOX14B").ToString, 2).ToUpper.Trim
            .AmtAssetFairMarket = StringUtil.GetLeft(drImportedExcel("BOX15A").ToString, 16)

            .CodeAsset = StringUtil.GetLeft(drImportedExcel("BOX15B").ToString, 3).ToUpper.Trim
            MyMsg.FlushMemory()
        End With
        ' Perform the validation
        Dim valid5498 = New Validator5498
        ' A new Validator5498 is made for each row, and its ValidImport result is the keyed
        ' dictionary that ValidateExcelData splits into column names.
        Return valid5498.ValidImport(irsForm5498)

    End Function

    ''' <summary>
    ''' For a row coded 0 in UpdateTaxForm, runs RollBackRecipientBusinessEntity with the encrypted
    ''' trimmed TIN and the trimmed, uncut first, last and company names as identifying values; it
    ''' returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(ByVal drImport As DataRow) As String

        Dim rfin As Object = DataEncryption.Encrypt(drImport("rfin").ToString.Trim)

        Dim rname1 As String = drImport("rname1").ToString.Trim
        Dim lastName As String = drImport("LastName").ToString.Trim
        Dim name2 As String = drImport("CompanyName").ToString.Trim


        Dim params5498(4) As SQLiteParameter
        params5498(0) = New SQLiteParameter("@TaxId", rfin)
        params5498(1) = New SQLiteParameter("@FirstName", rname1)
        params5498(2) = New SQLiteParameter("@LastName", lastName)
        params5498(3) = New SQLiteParameter("@name2", name2)

        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, params5498)

        Return Nothing

    End Function
End Class
