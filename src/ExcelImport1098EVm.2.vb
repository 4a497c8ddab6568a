' Reads a 1098-E Excel template into a table, checks every row, splits out the rows with errors,
' and writes the good rows to the SQLite database as recipients and 1098-E forms. GetExcelData
' loads and shapes DtImportedExcel. ValidateExcelData normalizes and checks each row, recording
' failures in its Error column. GetImportErrorData copies the failed rows into DtError, and
' DeleteExcelErrorData drops them and tags the rest. Modify then inserts or updates recipients,
' and UpdateTaxForm creates the forms. The Error column carries each row's state from one step to
' the next ("Error |…", "Blank", "1", "2", then a number), so the steps depend on running in that
' order.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Interfaces
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging

Public Class ExcelImport1098EVm
    Inherits BaseExcelImport


#Region "Properties"
    ''' <summary>
    ''' Worksheet name handed to ReadExcelFile; it also appears in the template error message and is
    ''' written into each row's FileType.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object 'this is the type we are working with/excel worksheet
    ''' <summary>
    ''' Non-data rows at the top of the template; GetExcelData adds them to the record count to get
    ''' the number of rows to read.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object 'number of instruction rows on import excel
    ''' <summary>
    ''' Number of worksheet columns ReadExcelFile reads, set to 17 in the constructor.
    ''' </summary>
    Protected Property TotalColumns As Integer
    Public Shared Property Message As String
    ''' <summary>
    ''' Passed to the RecipientVm that ValidateFields builds for each row; it is not set anywhere in
    ''' this class.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
#End Region


    ''' <summary>
    ''' Fixes the values this import depends on: the "1098E" sheet, 2 instruction rows and 17
    ''' columns.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        Me.NameOfExcelWorksheet = "1098E"
        Me.CountOfInstructionRows = 2
        Me.TotalColumns = 17
    End Sub

    ''' <summary>
    ''' Returns a user-facing message on failure and an empty string on success, when excelDataTable
    ''' receives the shaped rows. The steps are: copy the file, check the package title, read the
    ''' sheet, then strip instruction rows and add the processing and error columns.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim excelFilePath As String = String.Empty
        Try
            ' Works on a copy at a fixed temp path, so any copy left by an earlier import is
            ' deleted first.
            If File.Exists(TempFolderPath & "excel.xlsx") Then
                File.Delete(TempFolderPath & "excel.xlsx")
            End If
            FileCopy(excelFileLocation, TempFolderPath & "excel.xlsx")
            excelFilePath = TempFolderPath & "excel.xlsx"
            Dim ssDoc As SpreadsheetDocument
            Dim temp1 As String
            Try
                ' Opened read-only only to read package properties; a file that is not a valid
                ' Open XML package fails here.
                ssDoc = SpreadsheetDocument.Open(excelFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            ' Acts as the template check: a missing title, or a title that does not contain
            ' SoftwareTaxYear, is rejected with the "get the template" message.
            temp1 = ssDoc.PackageProperties.Title
            If temp1 Is Nothing Then
                ' The package is disposed on both branches before ReadExcelFile opens the same
                ' copied file.
                ssDoc.Dispose()
                Return "Please get the template and try again."
            Else
                ssDoc.Dispose()
                If temp1.ToString.Contains(SoftwareTaxYear.ToString) Then
                    'there are 2 blank rows
                    TotalRows = countOfRecords + CountOfInstructionRows
                    ' With countOfRecords of 50, TotalRows above is 50 + 2 = 52 rows to read,
                    ' including the instruction rows.
                    Try
                        DtImportedExcel.Clear()
                        ReadExcelFile(excelFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    'check whether correct template
                    If DtImportedExcel.Rows.Count = 0 Then
                        ' An empty read means the sheet did not match the template, even though
                        ' the title check passed.
                        Return "This Excel file is not a correct file."
                    Else
                        'import Instruction l Row
                        RemoveImportInstructionRows()
                        'Add fields needed for import processing.
                        CreateImportDataTableFields()
                        'Add fields needed for import errors.
                        CreateImportDataErrors()
                        ' The caller receives the result of DeleteExtraNum, while DtImportedExcel
                        ' stays the table that all later steps work on.
                        excelDataTable = DeleteExtraNum(DtImportedExcel)
                    End If
                Else
                    Return "Please get the template and try again."
                End If
            End If
        Catch ex As Exception
            ' Tries to remove the temp copy and ignores any failure in doing so. The outer
            ' exception is shown in a message box, and the method still falls through to return an
            ' empty string.
            Try
                Kill(excelFilePath)
            Catch ex1 As Exception
            End Try
            MsgBox(ex.Message, vbOKOnly + vbCritical, "Data Import")
        Finally
            MyMsg.FlushMemory()
        End Try
        ' An empty string here also follows an exception that was already reported in a message
        ' box.
        Return String.Empty
    End Function


    ''' <summary>
    ''' Removes the leading instruction rows from DtImportedExcel. It returns a message if the table
    ''' is missing or too short and swallows any exception while removing.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", NameOf(RemoveImportInstructionRows))
            End If
            ' Runs from CountOfInstructionRows - 2 down to 0; with the value 2 that is the single
            ' index 0. Going backward keeps the lower indexes valid while rows are deleted.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the working columns that validation, duplicate matching and saving fill in later.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataTableFields))
        Else
            'make sure the datarows will accept the value we want to put into it
            If Not DtImportedExcel.Columns.Contains("Error") Then
                ' The check on "Error" lets a second call on the same table skip adding the
                ' columns, since a DataColumnCollection rejects duplicate names.
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ExistId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                ' FilerId is the only Integer column here; the others are strings, even though
                ' ValidateExcelData writes 0 and 1 into them.
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Builds the columns of DtError, the table of rejected rows that GetImportErrorData fills and
    ''' SaveToErrorExcel writes out.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", NameOf(CreateImportDataErrors))
        Else
            'make sure the datarows will accept the value we want to put into it
            If Not DtError.Columns.Contains("Error") Then
                ' These columns are exactly the fields GetImportErrorData copies from each failed
                ' row, and the "Error" check guards against adding them twice.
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
        End If
    End Function
    ''' <summary>
    ''' Deletes this filer's 1098-E records with a single parameterized query, and rethrows any
    ''' failure to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim parameters(2) As SQLiteParameter
            ' Of the three-slot array, only index 1 is filled, with the current FilerId.
            parameters(1) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Delete1098EByFiler, parameters)

        Catch ex As Exception
            Throw
        End Try
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Normalizes each row in place, runs the field validator, and marks rows as errors or blanks.
    ''' It then removes blank rows, fills default values and sorts the view. It returns an empty
    ''' string on success or the exception message.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim rfin As String
        Dim rstate As String
        Dim cleaned1Box2 As String
        Dim i As Integer
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared and rebuilt for each row, always starting with the
                ' "Error |" prefix that GetImportErrorData looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' An empty country defaults to "US", so the US branches for state and ZIP apply.
                ' Any other value goes through ValidCountryCode.
                If DtImportedExcel.Rows(i).Item("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(i).Item("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i).Item("CountryCode").ToString)
                End If
                rstate = DtImportedExcel.Rows(i).Item("rstate").ToString.ToUpper
                DtImportedExcel.Rows(i).Item("rstate") = rstate
                rfin = DtImportedExcel.Rows(i).Item("ACCOUNT_NO").ToString.ToUpper.Trim
                DtImportedExcel.Rows(i).Item("ACCOUNT_NO") = rfin
                ' BOX2 is uppercased and passed through BooleanCheck before validation, so
                ' ValidateFields and UpdateTaxForm see the converted value.
                cleaned1Box2 = DtImportedExcel.Rows(i).Item("BOX2").ToString.ToUpper
                DtImportedExcel.Rows(i).Item("BOX2") = ExcelUtil.BooleanCheck(cleaned1Box2)
                ' Returns messages keyed by a string whose part after the first "|" lists the
                ' column names involved.
                Dim validationResults = ValidateFields(DtImportedExcel.Rows(i))
                For Each validation As Object In validationResults
                    ' A key such as "x|rfin,rname1" gives the names rfin and rname1. Names that
                    ' are not table columns are skipped, and the message is appended once for each
                    ' name that is a column.
                    Dim columnNames = validation.Key.Split("|")(1).Split(",")
                    For Each columnName In columnNames
                        If Not DtImportedExcel.Columns.Contains(columnName) Then
                            Continue For
                        End If
                        StrValidationResult = validation.Value
                        StrErrorResult.Append(StrValidationResult & "|")
                        ' A row gets a non-empty Error only if at least one message named an
                        ' existing column.
                        DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                    Next
                Next

                ' A row with no first name, no last name and no error is treated as an empty
                ' template line. It is tagged "Blank" and removed below, so it never reaches the
                ' error table.
                If DtImportedExcel.Rows(i).Item("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("LastName").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("rfin") = "Blank"
                    DtImportedExcel.Rows(i).Item("rname1") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            'delete blank data row
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Walks backward so that removing row i does not shift the rows still to be
                ' checked.
                If DtImportedExcel.Rows(i).Item("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
            'set default data
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' Every surviving row, including those with errors, gets the same defaults:
                ' unvoided, uncorrected, unprinted, not e-filed, finished, client "1", and the
                ' current filer and tax year.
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
            ' Only the DefaultView is sorted; index-based loops elsewhere still see the underlying
            ' row order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                ' i is shared by all three loops above, so it holds the index of whichever loop
                ' was running when the exception occurred. Rows already tagged keep their message.
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Rebuilds DtError from the rows whose Error starts with "Error" and hands DtError back
    ''' through excelErrorTable. Rows tagged "Blank" were already removed by ValidateExcelData.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            'use to save error
            Dim i As Integer
            Dim strError As String
            Dim dr As DataRow
            For i = 0 To DtImportedExcel.Rows.Count - 1
                strError = DtImportedExcel.Rows(i).Item("Error").ToString
                If strError.Length > 0 Then
                    ' Only validation failures begin with "Error"; other markers such as "1" or
                    ' "2" never reach this check in the normal order.
                    If strError.Substring(0, 5) = "Error" Then
                        dr = DtError.NewRow
                        dr.Item("FilerId") = DtImportedExcel.Rows(i).Item("FilerId")
                        dr.Item("rfin") = DtImportedExcel.Rows(i).Item("rfin").ToString
                        dr.Item("rname1") = DtImportedExcel.Rows(i).Item("rname1").ToString
                        dr.Item("LastName") = DtImportedExcel.Rows(i).Item("LastName").ToString
                        dr.Item("raddress1") = DtImportedExcel.Rows(i).Item("raddress1").ToString
                        dr.Item("raddress2") = DtImportedExcel.Rows(i).Item("raddress2").ToString
                        dr.Item("rcity") = DtImportedExcel.Rows(i).Item("rcity").ToString
                        ' Non-US rows report Province and PostalCode in the rstate and rzip
                        ' columns, so the error sheet keeps one address layout.
                        If DtImportedExcel.Rows(i).Item("CountryCode").ToString = "US" Then
                            dr.Item("rstate") = DtImportedExcel.Rows(i).Item("rstate").ToString
                            dr.Item("rzip") = DtImportedExcel.Rows(i).Item("rzip").ToString
                        Else
                            dr.Item("rstate") = DtImportedExcel.Rows(i).Item("Province").ToString
                            dr.Item("rzip") = DtImportedExcel.Rows(i).Item("PostalCode").ToString
                        End If
                        dr.Item("FileType") = DtImportedExcel.Rows(i).Item("FileType").ToString
                        dr.Item("Error") = DtImportedExcel.Rows(i).Item("Error").ToString
                        DtError.Rows.Add(dr)
                    End If
                End If
            Next
            ' The caller gets the same DtError instance, not a copy, so a later call to this
            ' method clears what the caller holds.
            excelErrorTable = Me.DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Drops every row that still carries any Error text, then tags each remaining row as "1" (new
    ''' recipient) or "2" (recipient already stored for this filer). Modify branches on these tags.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim rfin As String
        Dim rfname As String
        Dim rlname As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If Not DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        ' After this loop, Error holds only "1"; the lookup below turns matches into "2".
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i).Item("Error") = "1"  ' mark this kept row
        Next
        Try
            Dim combineName As String
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' The 11/40/40 cuts and trims match how Modify builds the Description it stores,
                ' so a recipient saved by an earlier import is found here.
                rfin = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("rfin"), 11).Trim()
                rfname = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("rname1"), 40).Trim()
                rlname = StringUtil.GetLeft(DtImportedExcel.Rows(i).Item("LastName"), 40).Trim()
                ' The lookup key is the encrypted tax id, first name and last name joined by
                ' single spaces and trimmed; with an empty first name the key holds two spaces in
                ' a row.
                combineName = DataEncryption.Encrypt(rfin) & " " & rfname & " " & rlname

                combineName = combineName.Trim

                Dim configTmp(2) As SQLiteParameter
                configTmp(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i).Item("FilerId").ToString)
                configTmp(1) = New SQLiteParameter("@Number", combineName)

                Dim dstmp1 As DataSet = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, configTmp)

                ' A match on filer and description marks the row "2" and keeps the stored id for
                ' Modify's update branch.
                If dstmp1.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i).Item("Error") = "2"
                    ' The id is read from the second column of the first matching row; any further
                    ' matches are ignored.
                    DtImportedExcel.Rows(i).Item("ExistId") = dstmp1.Tables(0)(0)(1)
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes DtError for the current filer; the excelDataTable argument is not used.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return SaveToErrorExcelPersonal(DtError, FilerId)
    End Function

    ''' <summary>
    ''' Saves recipients for rows tagged "1" (insert) or "2" (update of the existing entity). Any
    ''' exception stops the loop, is shown in a message box, and leaves the rows already written in
    ''' place.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dictionary As New Dictionary(Of String, String)

        Dim tempStr As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        Try
            Dim objPersonVm As New PersonVM
            Dim taxId As String
            Dim rname As String

            For Each row In DtImportedExcel.Rows
                ' Rows with any other Error value are skipped.
                If row("Error") = "1" Then
                    ' The stored tax id is the first 11 characters, trimmed, then encrypted.
                    ' RollBackBusinessEntity encrypts the trimmed value without that cut.
                    taxId = DataEncryption.Encrypt(StringUtil.GetLeft(row("rfin"), 11).Trim)

                    'save person here
                    objPersonVm = New PersonVM
                    With objPersonVm
                        ' A trimmed tax id of exactly 10 characters is stored as a non-SSN (for
                        ' example "12-3456789"). Any other length, such as the 11 characters of
                        ' "123-45-6789", counts as an SSN.
                        If StringUtil.GetLeft(row("rfin"), 11).Trim.Length = 10 Then   'taxId
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If
                        .EntityName2 = String.Empty
                        .AddressLine1 = StringUtil.GetLeft(row("raddress1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(row("raddress2"), 40).Trim
                        .City = StringUtil.GetLeft(row("rcity"), 40).Trim

                        .CountryCode = UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim
                        ' The branch compares the first two characters case-insensitively, so "us"
                        ' or "Us" follows the US path. US rows take a 2-letter state and a
                        ' 10-character ZIP; other rows take the province and a 15-character postal
                        ' code.
                        If (StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us") Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(row("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(row("rzip"), 10).Trim
                        Else
                            tempStr = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim
                            ' The province is lowered, then title-cased before lookup: "NOVA
                            ' SCOTIA" becomes "Nova Scotia" and is passed to GetProvince with the
                            ' uppercased country code.
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, ti.ToTitleCase(tempStr))
                            .PostalCode = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 20).Trim

                        ' Only US and CA numbers go through NorthAmericaPhoneNumber, and only when
                        ' a number is present.
                        If .CountryCode = "US" OrElse .CountryCode = "CA" Then
                            If .Phone.Number.Length > 0 Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If
                        .TaxId = taxId
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 40).Trim
                        ' The middle name is cut to its first character and uppercased.
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 1).Trim.ToUpper
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 3).Trim
                        ' Built exactly like DeleteExcelErrorData's lookup key, so the next import
                        ' of the same person matches this Description and takes the update branch.
                        rname = taxId & " " & StringUtil.GetLeft(row("rname1"), 40).Trim & " " & StringUtil.GetLeft(row("LastName"), 40).Trim
                        rname = rname.Trim
                        .Description = rname
                    End With

                    'Save Business, in Excel import there is only on country column for the first loop
                    Dim params, params1, params2 As SQLiteParameter()


                    ReDim params(16)
                    params(0) = New SQLiteParameter("@EntityName2", objPersonVm.EntityName2)
                    params(1) = New SQLiteParameter("@EntityType", "P")
                    params(2) = New SQLiteParameter("@TaxId", taxId)
                    params(3) = New SQLiteParameter("@PersonNameLast", objPersonVm.PersonNameLast)
                    params(4) = New SQLiteParameter("@PersonNameFirst", objPersonVm.PersonNameFirst)
                    params(5) = New SQLiteParameter("@PersonNameMiddle", objPersonVm.PersonNameMiddle)
                    params(6) = New SQLiteParameter("@PersonNameSuffix", objPersonVm.PersonNameSuffix)
                    params(7) = New SQLiteParameter("@AddressStreetLine1", objPersonVm.AddressLine1)
                    params(8) = New SQLiteParameter("@AddressStreetLine2", objPersonVm.AddressLine2)
                    params(9) = New SQLiteParameter("@AddressCity", objPersonVm.City)
                    params(10) = New SQLiteParameter("@AddressStateOrProvince", objPersonVm.StateOrProvince)
                    params(11) = New SQLiteParameter("@AddressPostalCode", objPersonVm.PostalCode)
                    params(12) = New SQLiteParameter("@AddressCountryCode", objPersonVm.CountryCode)

                    params(13) = New SQLiteParameter("@Phone", objPersonVm.Phone.Number)
                    params(14) = New SQLiteParameter("@IsSSN", objPersonVm.IsTaxIdSsn)
                    params(15) = New SQLiteParameter("@ControlId", String.Empty)

                    ' Inserts the business entity, then runs UpdateNullValueBusinessEntity with no
                    ' parameters, then pauses 50 ms before the lookup below.
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewImportBusinessRecipient, params)
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)
                    Thread.Sleep(50)

                    'call newRecipient
                    ReDim params1(3)
                    params1(0) = New SQLiteParameter("@FirstName", objPersonVm.PersonNameFirst)
                    params1(1) = New SQLiteParameter("@LastName", objPersonVm.PersonNameLast)
                    params1(2) = New SQLiteParameter("@taxId", taxId)
                    ' Finds the new entity by first name, last name and encrypted tax id. If
                    ' nothing is found, no recipient link is created for this row and no error is
                    ' raised.
                    Dim dsTmp8 As DataSet = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.SelectRecipBusEntityNoName2, params1)
                    If dsTmp8.Tables(0).Rows.Count > 0 Then
                        Dim id = dsTmp8.Tables(0)(0).Item("Id")
                        ReDim params2(3)
                        params2(0) = New SQLiteParameter("@RecipientId", id)
                        params2(1) = New SQLiteParameter("@FilerId", FilerId)
                        params2(2) = New SQLiteParameter("@Description", objPersonVm.Description)
                        ' Links the entity to the current filer, storing the Description that
                        ' later imports match against.
                        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewRecipient, params2)
                    End If
                ElseIf row("Error") = "2" Then
                    'if dup existing, update information to last excel file
                    Dim exitsId = row("ExistId")
                    Dim xrstate As String
                    Dim xrzip As String
                    Dim xrcountryCode As String
                    If (StringUtil.GetLeft(row("CountryCode"), 2).ToLower = "us") Then
                        xrstate = UCase(StringUtil.GetLeft(row("rstate"), 2))
                        xrzip = StringUtil.GetLeft(row("rzip"), 10).Trim
                        xrcountryCode = "US"
                    Else
                        tempStr = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim
                        xrstate = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, ti.ToTitleCase(tempStr))
                        xrzip = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim
                        xrcountryCode = StringUtil.GetLeft(row("CountryCode"), 2).Trim.ToUpper
                    End If
                    Dim xrphone As String = StringUtil.GetLeft(row("rphone"), 20).Trim
                    If xrcountryCode = "US" OrElse xrcountryCode = "CA" Then
                        If xrphone.Length > 0 Then
                            xrphone = StringUtil.NorthAmericaPhoneNumber(xrphone)
                        End If
                    End If

                    ' The update sets address, country, postal code and phone only. Names and tax
                    ' id of the existing entity stay as stored, and the row is matched by ExistId.
                    Dim params3(9) As SQLiteParameter
                    params3(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(row("raddress1"), 40).Trim)
                    params3(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(row("raddress2"), 40).Trim)
                    params3(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(row("rcity"), 40).Trim)
                    params3(3) = New SQLiteParameter("@AddressStateOrProvince", xrstate)
                    params3(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim)
                    params3(5) = New SQLiteParameter("@AddressPostalCode", xrzip)
                    params3(6) = New SQLiteParameter("@Phone", xrphone)
                    params3(7) = New SQLiteParameter("@Id", exitsId)
                    params3(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, params3)
                End If
                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try


        If dictionary.Count > 0 Then
            Return dictionary
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs the shared PrepareDataPersonal on the imported rows for the current filer and shows any
    ''' non-empty message it returns.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim rtnStr = PrepareDataPersonal(DtImportedExcel, CurrFilerVm.Id)
        If rtnStr <> String.Empty Then
            MsgBox(rtnStr, MsgBoxStyle.OkOnly, "1098-E Import")
        End If
    End Sub

    ''' <summary>
    ''' Creates one 1098-E form per row whose Error is a non-zero number, and rolls back the
    ''' business entity for rows whose Error is 0. It then runs UpdateBoolean1098E and removes the
    ''' zero rows from DtImportedExcel.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each row As Object In DtImportedExcel.Rows
                ' By this point Error must convert to an integer. A value such as "1" or "2" is
                ' used directly as the recipient id, and text that does not convert throws and
                ' ends the loop in the Catch.
                Dim i As Integer = Trim(row("Error").ToString)
                If i = 0 Then   'do not create user
                    ' Error 0 means no form is created for the row and the entity inserted for it
                    ' is rolled back.
                    Call RollBackBusinessEntity(row)
                Else
                    'create form 1098
                    Dim transCode = DataAccess.GetMaxTransaction("IrsFormData1098E", i)
                    ' The next transaction number is one above the stored maximum for this
                    ' recipient (a maximum of "4" gives 5), or 1 when none exists yet.
                    If String.IsNullOrWhiteSpace(transCode) Then
                        transCode = 1
                    Else
                        transCode = Integer.Parse(transCode) + 1
                    End If

                    Dim parameters(12) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20).Trim.ToUpper)

                    ' 1098
                    parameters(1) = New SQLiteParameter("@AmtLoanInterest", CheckImportAmt(StringUtil.GetLeft(row("BOX1"), 16)))

                    Dim AMT_INT_CODE As String = String.Empty

                    Dim AMT_INT_CODESubString As String = StringUtil.GetLeft(UCase(row("BOX2").ToString), 5)
                    ' BOX2 is read as its first 5 uppercased characters. "", "0" and "FALSE" map
                    ' to "0"; "1" and "TRUE" map to "1"; anything else leaves the parameter empty.
                    If AMT_INT_CODESubString = "" OrElse AMT_INT_CODESubString = "0" OrElse AMT_INT_CODESubString = "FALSE" Then
                        AMT_INT_CODE = "0"
                    ElseIf AMT_INT_CODESubString = "1" OrElse AMT_INT_CODESubString = "TRUE" Then
                        AMT_INT_CODE = "1"
                    End If
                    parameters(2) = New SQLiteParameter("@IsFeeIncluded", AMT_INT_CODE)

                    parameters(3) = New SQLiteParameter("@IsEFile", 0)
                    parameters(4) = New SQLiteParameter("@IsCorrected", 0)
                    parameters(5) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    parameters(6) = New SQLiteParameter("@IsFinished", 1)
                    ' The transaction number from GetMaxTransaction is stored as ClientId.
                    parameters(7) = New SQLiteParameter("@ClientId", transCode)
                    ' The numeric Error value is reused as the recipient id for the form.
                    parameters(8) = New SQLiteParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                    parameters(9) = New SQLiteParameter("@IsVoid", 0)
                    parameters(10) = New SQLiteParameter("@IsPrinted", 0)
                    parameters(11) = New SQLiteParameter("@FilerId", FilerId)
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1098E, parameters)
                    MyMsg.FlushMemory()
                End If
            Next
            ' Runs once after all forms are inserted, not per row.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateBoolean1098E)
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Goes backward so removals do not shift the rows still to be checked. A
                ' non-numeric Error here would throw from CDbl.
                If CDbl(DtImportedExcel.Rows(i).Item("Error").ToString) = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function
#Disable Warning BC42105 ' Function doesn't return a value on all code paths

    ''' <summary>
    ''' Copies one row into a RecipientVm and an IrsForm1098Evm, then returns the messages from
    ''' Validator1098E.ValidImport. Keys carry column names after the first "|", which
    ''' ValidateExcelData parses.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipient As New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
        Dim rcity1 As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        ' Names, address and tax id are trimmed but not cut to length here; the phone number is
        ' passed untrimmed.
        recipient.TaxId = drImportedExcel("rfin").ToString.Trim()
        recipient.PersonNameFirst = drImportedExcel("rname1").ToString.Trim()
        recipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString.Trim()
        recipient.PersonNameLast = drImportedExcel("LastName").ToString.Trim()
        recipient.PersonNameSuffix = drImportedExcel("Suffix").ToString.Trim()
        recipient.AddressLine1 = drImportedExcel("raddress1").ToString.Trim()
        recipient.AddressLine2 = drImportedExcel("raddress2").ToString.Trim()
        recipient.City = drImportedExcel("rcity").ToString.Trim()
        recipient.CountryCode = drImportedExcel("CountryCode").ToString.Trim()
        recipient.Phone.Number = drImportedExcel("rphone").ToString
        ' The country test is case-insensitive. Only US rows use rstate and rzip; all others use
        ' Province (lowered, then title-cased) and PostalCode.
        If UCase(recipient.CountryCode) = "US" Then
            recipient.StateOrProvince = drImportedExcel("rstate").ToString.ToUpper.Trim
            recipient.PostalCode = drImportedExcel("rzip").ToString.Trim
        Else
            rcity1 = drImportedExcel("Province").ToString.ToLower.Trim
            ' ToTitleCase on the lowered text turns "british columbia" into "British Columbia",
            ' which is the same form Modify passes to GetProvince.
            recipient.StateOrProvince = (ti.ToTitleCase(rcity1))
            recipient.PostalCode = drImportedExcel("PostalCode").ToString.Trim
        End If

        ' Validation cuts the account number wider than saving does: 22 here against 20 in
        ' UpdateTaxForm. BOX1 is cut to 16 in both.
        Dim irsForm1098Evm As New IrsForm1098Evm(recipient) With {
                .CurrFilerId = FilerId,
                .AccountNumber = StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO").ToString, 22).ToUpper.Trim,
                .AmtLoanInterest = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 16),
                .IsFeeIncluded = drImportedExcel("BOX2").ToString.ToUpper
            }
        MyMsg.FlushMemory()
        ' The caller gets the validator's dictionary unchanged; an empty result means no message
        ' for this row.
        Dim validator1098E As New Validator1098E()
        Return validator1098E.ValidImport(irsForm1098Evm)
    End Function

    ''' <summary>
    ''' Undoes the entity insert for a row that gets no form, using the encrypted trimmed tax id and
    ''' the trimmed first and last names. It always returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        Dim taxId As Object = DataEncryption.Encrypt(drImport("rfin").ToString.Trim)
        Dim recipientFristName As String = drImport("rname1").ToString.Trim
        Dim recipientLastName As String = drImport("LastName").ToString.Trim

        Dim name2 As String = String.Empty
        Dim parameters(4) As SQLiteParameter

        parameters(0) = New SQLiteParameter("@TaxId", taxId)
        parameters(1) = New SQLiteParameter("@FirstName", recipientFristName)
        parameters(2) = New SQLiteParameter("@LastName", recipientLastName)
        ' name2 is always an empty string, matching the empty EntityName2 that Modify inserts.
        parameters(3) = New SQLiteParameter("@name2", name2)
        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, parameters)
        Return Nothing
    End Function

End Class
