' Imports a 1099-G Excel worksheet into the local SQLite data for one filer. GetExcelData copies
' the workbook to a temp file, checks its title, and reads the sheet into the shared
' DtImportedExcel table. ValidateExcelData normalizes fields, runs each row through the 1099-G
' validator, writes messages into the "Error" column and drops blank rows. GetImportErrorData
' copies failing rows into DtError. DeleteExcelErrorData then removes those rows and recodes
' "Error" as "1" for a new recipient or "2" for an existing one. Modify inserts or updates
' recipients from those codes, and UpdateTaxForm reads "Error" as a recipient id, writes one
' 1099-G form per row and rolls back rows whose id is 0.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports Microsoft.VisualBasic.FileSystem
Imports System.Threading

''' <summary>
''' Holds its state in the base class's shared tables: DtImportedExcel, DtError and StrErrorResult.
''' Each public step reads what the step before left there, so the steps only work when called in
''' the import order.
''' </summary>
Public Class ExcelImport1099GVm
    Inherits BaseExcelImport


#Region " Private Properties "
    ''' <summary>
    ''' Used in three ways: as the sheet that ReadExcelFile reads, in the wrong-template message,
    ''' and as the FileType stamped on every row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099G"
    ''' <summary>
    ''' Added to the caller's record count so that reading covers the template's instruction rows as
    ''' well as the data rows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 2
    ''' <summary>
    ''' Fixed width passed to ReadExcelFile; each imported row carries this many sheet columns
    ''' before the bookkeeping columns are added.
    ''' </summary>
    Protected Property TotalColumns As Integer = 35

#End Region
    Private Shared _Message As String
    Public Shared Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    ''' <summary>
    ''' Passed through its backing field to each RecipientVm that ValidateFields builds for
    ''' validation.
    ''' </summary>
    Public Property CurrMdiHostVm() As MdiHostVm
    ''' <summary>
    ''' Hands the filer to the base class, which supplies FilerId and CurrFilerVm to the steps
    ''' below.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub
    ''' <summary>
    ''' Returns an empty string when the sheet was loaded, and otherwise a message for the user. On
    ''' success excelDataTable is replaced by the cleaned table.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        '   Implementing both excelFileLocation and excelDataTable since
        '   they seem to accomplish the same purpose, and only 1 is used in
        '   the IMportExport form code.  
        Dim strCopiedExcelPath = String.Empty

        Try
            ' The workbook is always read from one fixed temp path, so a copy left by an earlier
            ' import is deleted first.
            If System.IO.File.Exists(TempFolderPath & "excel.xlsx") = True Then
                System.IO.File.Delete(TempFolderPath & "excel.xlsx")
            End If

            ' Every later step opens this copy, never the file the user chose.
            FileCopy(excelFileLocation, TempFolderPath & "excel.xlsx")
            strCopiedExcelPath = TempFolderPath & "excel.xlsx"

            Dim sheetTitle As String
            Dim document As SpreadsheetDocument
            Try
                ' Opens the package read-only. Anything that is not a valid Open XML spreadsheet
                ' fails here and gets the "not a correct file" message.
                document = SpreadsheetDocument.Open(strCopiedExcelPath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            ' The template's Title package property must exist and must contain the software tax
            ' year. Any other workbook, or a template from another year, is rejected below.
            sheetTitle = document.PackageProperties.Title
            If sheetTitle IsNot Nothing Then
                ' The copy is closed before ReadExcelFile opens the same file again.
                document.Dispose()
                If sheetTitle.ToString().Contains(SoftwareTaxYear.ToString()) Then
                    ' Example: 100 records requested plus 2 instruction rows gives 102 rows to
                    ' read.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        'Setting DataTable
                        DtImportedExcel.Clear()
                        ' Any failure while reading the named sheet is reported as a wrong
                        ' template, not as a general error.
                        ReadExcelFile(strCopiedExcelPath, NameOfExcelWorksheet, TotalRows, TotalColumns)

                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' A sheet that yields no rows at all is rejected before any columns are added.
                    If Me.DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    Else
                        ' Order matters here: instruction rows come out first, then the
                        ' bookkeeping columns are added to DtImportedExcel, and then DtError gets
                        ' its columns.
                        RemoveImportInstructionRows()
                        CreateImportDataTableFields()
                        CreateImportDataErrors()
                    End If

                    ' excelDataTable receives what DeleteExtraNum returns for DtImportedExcel. The
                    ' later steps in this class keep reading and writing DtImportedExcel.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                Else
                    Return "Please get the template and try again."
                End If
            Else
                ' The document is closed on this path too, because no title means the workbook was
                ' not made from the template.
                document.Dispose()
                Return "Please get the template and try again."
            End If

        Catch ex As Exception
            Try
                ' Removes the temp copy after an unexpected error. A failure to delete it is
                ' ignored so that the original message still reaches the user.
                Kill(strCopiedExcelPath)
            Catch ex2 As Exception
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every exit, including each early Return above.
            MyMsg.FlushMemory()
        End Try
        ' An empty string lets the caller go on. Errors caught by the outer Catch are shown in
        ' a message box and return the error message.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Always returns an empty string once the guard passes, even when a removal throws inside the
    ''' Try.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' Needs at least as many rows as there are instruction rows; a shorter table is left
            ' untouched.
            If Me.DtImportedExcel Is Nothing OrElse Me.DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
            End If

            ' With CountOfInstructionRows = 2 the loop runs once, for index 0, so only the first
            ' row of the table is removed. Counting down keeps the indices of the rows still to be
            ' removed from shifting.
            For innerCount As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(innerCount)
            Next
        Catch ex As Exception
            '   Cool beans if there are not instruction rows - what's important is to make sure
            '   that the "important" imported data doesn't get deleted.
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the columns that later steps write: validation text, recipient codes, flags and the
    ''' filer stamp.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If Me.DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If

        ' "Error" works as a marker for the whole group. A second call adds nothing, whereas
        ' adding an existing column name again would throw.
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
            ' FilerId is the only typed column. The flag columns are strings even though
            ' ValidateExcelData stores 0 and 1 in them.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Gives DtError one column for each value that GetImportErrorData copies from a failing row.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If Me.DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If

        ' Same marker rule as for DtImportedExcel: the columns are added once per table, however
        ' many imports run.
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
    ''' Deletes the 1099-G records for the current filer; any exception is passed to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim parameters(2) As SQLiteParameter
            ' Only @FilerId is bound, so the delete is scoped to the current filer.
            parameters(0) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099GByFiler, parameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Rewrites DtImportedExcel in place and returns an empty string, or the message of the first
    ''' exception. An exception stops the loop for all rows that follow.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The builder restarts for each row with the prefix "Error |". GetImportErrorData
                ' recognizes failing rows by the first five characters of that prefix.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' An empty country defaults to "US"; any other value goes through
                ' ValidCountryCode. Later steps take the state and zip columns only when the
                ' country is "US".
                If (DtImportedExcel.Rows(i)("CountryCode").ToString() = String.Empty) Then
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(i)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i)("CountryCode").ToString())
                End If
                Dim strState As String = DtImportedExcel.Rows(i)("rstate").ToString().ToUpper()
                DtImportedExcel.Rows(i)("rstate") = strState
                Dim strACCOUNT_NO As String = DtImportedExcel.Rows(i)("ACCOUNT_NO").ToString().ToUpper().Trim()
                DtImportedExcel.Rows(i)("ACCOUNT_NO") = strACCOUNT_NO

                Dim strBox8 As String = DtImportedExcel.Rows(i)("BOX8").ToString().ToUpper()
                ' BOX8 and both state-filing flags are normalized before ValidateFields. That
                ' method converts these three columns with CType to Boolean, and an unconvertible
                ' value throws there.
                DtImportedExcel.Rows(i)("BOX8") = ExcelUtil.BooleanCheck(strBox8)

                Dim strD2s_1 As String = DtImportedExcel.Rows(i)("BOXD2S_1").ToString().ToUpper()
                DtImportedExcel.Rows(i)("BOXD2S_1") = ExcelUtil.BooleanCheck(strD2s_1)

                Dim strD2s_2 As String = DtImportedExcel.Rows(i)("BOXD2S_2").ToString().ToUpper()
                DtImportedExcel.Rows(i)("BOXD2S_2") = ExcelUtil.BooleanCheck(strD2s_2)

                ' Runs the full recipient and form validation for the row as it stands after the
                ' normalizing above.
                Dim results As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each _kvp As KeyValuePair(Of String, String) In results
                    ' Keys carry their column list after the first "|". For example,
                    ' "x|rfin,rname1" is checked once for rfin and once for rname1. The message is
                    ' appended once for each listed column the table has, so a two-column key can
                    ' add its text twice. A key with no "|" throws, and the Catch below handles
                    ' it.
                    For Each col In _kvp.Key.Split("|")(1).Split(",")
                        If DtImportedExcel.Columns.Contains(col) Then
                            StrValidationResult = _kvp.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' Rewritten after each append, so "Error" ends up holding the whole
                            ' accumulated text, e.g. "Error |first message|second message|".
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row with no first name, last name or company name, and with no validation
                ' message, counts as an empty sheet row. It is tagged "Blank", and its name fields
                ' are filled so that later reads find values.
                If DtImportedExcel.Rows(i)("rname1").ToString() = String.Empty AndAlso
                              DtImportedExcel.Rows(i)("LastName").ToString() = String.Empty AndAlso
                              DtImportedExcel.Rows(i)("CompanyName").ToString() = String.Empty AndAlso
                              DtImportedExcel.Rows(i)("Error") = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("rfin") = "Blank"
                    DtImportedExcel.Rows(i)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"
                End If

                MyMsg.FlushMemory()
            Next

            ' Walks backwards so that removing a row does not shift the indices still to be
            ' visited.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If (DtImportedExcel.Rows(i)("Error").ToString() = "Blank") Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' Stamps the same defaults on every surviving row: not void, not corrected, not
            ' printed, not e-filed, finished, client "1", and the current filer, tax year and form
            ' type.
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
            ' Sorts only the DefaultView. The loops in this class index Rows, which keep their
            ' original order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Collects every row whose "Error" starts with "Error" into DtError and hands that table back.
    ''' It returns an empty string even when an exception was caught and shown.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' DtError is emptied on each call, so it reflects only the current table.
            DtError.Clear()
            Dim str As String
            For i = 0 To DtImportedExcel.Rows.Count - 1
                str = DtImportedExcel.Rows(i)("Error").ToString()
                ' Must run before DeleteExcelErrorData. That step replaces "Error" with the
                ' one-character codes "1" and "2", and Substring(0, 5) on such a value throws into
                ' the Catch.
                If str.Length > 0 AndAlso str.Substring(0, 5) = "Error" Then
                    Dim drError As DataRow = DtError.NewRow
                    drError("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    drError("rfin") = DtImportedExcel.Rows(i)("rfin").ToString()
                    drError("rname1") = DtImportedExcel.Rows(i)("rname1").ToString()
                    drError("LastName") = DtImportedExcel.Rows(i)("LastName").ToString()
                    drError("CompanyName") = DtImportedExcel.Rows(i)("CompanyName").ToString()
                    drError("raddress1") = DtImportedExcel.Rows(i)("raddress1").ToString()
                    drError("raddress2") = DtImportedExcel.Rows(i)("raddress2").ToString()
                    drError("rcity") = DtImportedExcel.Rows(i)("rcity").ToString()
                    ' For non-US rows the Province and PostalCode values fill the state and zip
                    ' columns of the error table.
                    If (DtImportedExcel.Rows(i)("CountryCode").ToString() = "US") Then
                        drError("rstate") = DtImportedExcel.Rows(i)("rstate").ToString()
                        drError("rzip") = DtImportedExcel.Rows(i)("rzip").ToString()
                    Else
                        drError("rstate") = DtImportedExcel.Rows(i)("Province").ToString()
                        drError("rzip") = DtImportedExcel.Rows(i)("PostalCode").ToString()
                    End If
                    drError("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                    drError("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                    DtError.Rows.Add(drError)
                End If
            Next
            ' The caller receives the DtError object itself, so a later Clear also empties what
            ' the caller holds.
            excelErrorTable = DtError
            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reduces DtImportedExcel to the rows that passed validation and tags each one as a new
    ''' recipient ("1") or an existing recipient ("2").
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' Any non-empty "Error" value, meaning validation text, removes the row. A row with no
            ' message reads as "" through ToString and stays.
            If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        ' Every surviving row starts as "1", a recipient to insert. The lookup below upgrades
        ' matches to "2".
        For j = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(j)("Error") = "1"
        Next

        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                Dim rfin As String = DtImportedExcel.Rows(i)("rfin").ToString().Trim()

                Dim rname1 As String = DtImportedExcel.Rows(i)("rname1").ToString().Trim()
                Dim lastName = DtImportedExcel.Rows(i)("LastName").ToString().Trim()
                Dim companyName = DtImportedExcel.Rows(i)("CompanyName").ToString().Trim()

                ' Builds the key that Modify stores as Description: the encrypted TIN, first name,
                ' last name and company name, joined by spaces and trimmed. For example, first
                ' "Ann", last "Lee" and an empty company give "<encrypted TIN> Ann Lee". The key
                ' matches Modify's value as long as no name is longer than the 40 characters
                ' Modify keeps.
                Dim strName As String = (DataEncryption.Encrypt(rfin)) & " " & rname1 & " " & lastName & " " & companyName
                strName = strName.Trim()


                Dim parameters(2) As SQLiteParameter
                parameters(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i)("FilerId").ToString())
                parameters(1) = New SQLiteParameter("@Number", strName)
                Dim ds = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, parameters)

                ' On a match the row becomes "2", and ExistId takes the second column of the first
                ' result row. Modify uses ExistId to update that recipient instead of inserting a
                ' new one.
                If ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                    DtImportedExcel.Rows(i)("ExistId") = ds.Tables(0)(0)(1)
                End If
            Next

            MyMsg.FlushMemory()

        Catch ex As Exception
            ' An error stops the lookups. Rows not yet checked stay "1" and are inserted as new
            ' recipients.
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' Exports DtError as GetImportErrorData filled it, tagged with the current filer.
        Return SaveToErrorExcelWithName2(DtError, FilerId)
    End Function

    ''' <summary>
    ''' Writes recipients for each row: "1" rows insert a business entity and link it to the filer,
    ''' and "2" rows update the address and phone of the entity in ExistId. Rows with any other code
    ''' are skipped.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim newCols As New Dictionary(Of String, String)
        Dim province As String
        ' A fixed en-US TextInfo makes the title-casing of provinces independent of the machine's
        ' culture.
        Dim usTextInfo As TextInfo = New CultureInfo("en-US", False).TextInfo
        Try
            Dim newRecipient As New PersonVM
            For Each row As Object In DtImportedExcel.Rows
                If (row("Error") = "1") Then
                    ' The TIN is cut to 11 characters and trimmed before encryption. That same
                    ' encrypted value goes to @TaxId, into Description, and into the id lookup
                    ' below.
                    Dim _TaxId As String = DataEncryption.Encrypt(StringUtil.GetLeft(row("rfin"), 11).Trim())
                    newRecipient = New PersonVM
                    With newRecipient

                        ' A 10-character TIN sets IsTaxIdSsn to False. Every other length, such as
                        ' 9 plain digits or 11 characters with two dashes, sets it to True.
                        If StringUtil.GetLeft(row("rfin"), 11).Trim().Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If

                        .EntityName2 = StringUtil.GetLeft(row("CompanyName"), 40).Trim
                        .AddressLine1 = StringUtil.GetLeft(row("raddress1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(row("raddress2"), 40).Trim
                        .City = StringUtil.GetLeft(row("rcity"), 40).Trim()
                        .CountryCode = UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim

                        ' US addresses keep the two-letter state and a 10-character zip. Elsewhere
                        ' the province is lower-cased, trimmed and title-cased, e.g. "  british
                        ' columbia" becomes "British Columbia". GetProvince then resolves it for
                        ' the country.
                        If (StringUtil.GetLeft(row("CountryCode"), 2).ToLower() = "us") Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(row("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(row("rzip"), 10).Trim()
                        Else
                            province = StringUtil.GetLeft(row("Province"), 25).ToLower().Trim()
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper(), usTextInfo.ToTitleCase(province))
                            .PostalCode = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim()
                        End If

                        ' The phone is cut to 20 characters. Only non-empty US and CA numbers are
                        ' reformatted as North American numbers.
                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 20).Trim()
                        If (.CountryCode = "US" OrElse .CountryCode = "CA") Then
                            If (.Phone.Number.Length > 0) Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If
                        .TaxId = _TaxId
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 3).Trim


                        ' Same formula as the lookup key in DeleteExcelErrorData. Because of that,
                        ' a later import of the same person finds this recipient and takes the
                        ' update path.
                        Dim strName As String = (_TaxId) & " " & StringUtil.GetLeft(row("rname1"), 40).Trim() & " " & StringUtil.GetLeft(row("LastName"), 40).Trim() & " " & StringUtil.GetLeft(row("CompanyName"), 40).Trim

                        strName = strName.Trim()

                        .Description = (strName)
                    End With

                    Dim parameters(16) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@EntityName2", newRecipient.EntityName2)
                    parameters(1) = New SQLiteParameter("@EntityType", "P")
                    parameters(2) = New SQLiteParameter("@TaxId", _TaxId)
                    parameters(3) = New SQLiteParameter("@PersonNameLast", newRecipient.PersonNameLast)
                    parameters(4) = New SQLiteParameter("@PersonNameFirst", newRecipient.PersonNameFirst)
                    parameters(5) = New SQLiteParameter("@PersonNameMiddle", newRecipient.PersonNameMiddle)
                    parameters(6) = New SQLiteParameter("@PersonNameSuffix", newRecipient.PersonNameSuffix)
                    parameters(7) = New SQLiteParameter("@AddressStreetLine1", newRecipient.AddressLine1)
                    parameters(8) = New SQLiteParameter("@AddressStreetLine2", newRecipient.AddressLine2)
                    parameters(9) = New SQLiteParameter("@AddressCity", newRecipient.City)
                    parameters(10) = New SQLiteParameter("@AddressStateOrProvince", newRecipient.StateOrProvince)
                    parameters(11) = New SQLiteParameter("@AddressPostalCode", newRecipient.PostalCode)
                    parameters(12) = New SQLiteParameter("@AddressCountryCode", newRecipient.CountryCode)
                    parameters(13) = New SQLiteParameter("@Phone", newRecipient.Phone.Number)
                    parameters(14) = New SQLiteParameter("@IsSSN", newRecipient.IsTaxIdSsn)
                    parameters(15) = New SQLiteParameter("@ControlId", String.Empty)

                    ' The entity insert is followed by a query that runs with no parameters and
                    ' handles null values in the entity table.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, parameters)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity, Nothing)

                    Thread.Sleep(50)

                    ' The new entity's id is found again by first name, last name, company and
                    ' encrypted TIN. When nothing is found, no recipient link row is written for
                    ' this filer.
                    Dim recipientId = DataAccess.GetNewlyCreatedID(newRecipient.PersonNameFirst, newRecipient.PersonNameLast, newRecipient.EntityName2, _TaxId)

                    'Insert into recipient table'
                    If Not String.IsNullOrEmpty(recipientId) Then
                        Dim parameters1(3) As SQLiteParameter
                        parameters1(0) = New SQLiteParameter("@RecipientId", recipientId)
                        parameters1(1) = New SQLiteParameter("@FilerId", FilerId)
                        parameters1(2) = New SQLiteParameter("@Description", newRecipient.Description)

                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, parameters1)
                    End If

                ElseIf (row("Error") = "2") Then
                    Dim state As String
                    Dim zip As String
                    Dim country As String
                    Dim phone As String
                    Dim ID = row("ExistId")

                    'Update fields'
                    If (StringUtil.GetLeft(row("CountryCode"), 2).ToLower() = "us") Then
                        state = UCase(StringUtil.GetLeft(row("rstate"), 2))
                        zip = StringUtil.GetLeft(row("rzip"), 10).Trim()
                        country = "US"
                    Else
                        province = StringUtil.GetLeft(row("Province"), 25).ToLower().Trim()
                        state = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper(), usTextInfo.ToTitleCase(province))
                        zip = UCase(StringUtil.GetLeft(row("PostalCode"), 15)).Trim()
                        ' For non-US rows the country is the code in upper case. The local value
                        ' decides only whether the phone is reformatted, while @AddressCountryCode
                        ' below comes from the row directly.
                        country = StringUtil.GetLeft(row("CountryCode"), 2).Trim().ToUpper()
                    End If


                    phone = StringUtil.GetLeft(row("rphone"), 20).Trim()
                    If (country = "US" OrElse country = "CA") Then
                        If (phone.Length > 0) Then
                            phone = StringUtil.NorthAmericaPhoneNumber(phone)
                        End If
                    End If

                    Dim parameters(9) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(row("raddress1"), 40).Trim)
                    parameters(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(row("raddress2"), 40).Trim)
                    parameters(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(row("rcity"), 40).Trim)
                    parameters(3) = New SQLiteParameter("@AddressStateOrProvince", state)
                    parameters(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(row("CountryCode"), 2)).Trim)
                    parameters(5) = New SQLiteParameter("@AddressPostalCode", zip)
                    parameters(6) = New SQLiteParameter("@Phone", phone)
                    ' ExistId was filled by DeleteExcelErrorData from the lookup on the recipient
                    ' key.
                    parameters(7) = New SQLiteParameter("@Id", ID)
                    parameters(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, parameters)
                End If
                MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            ' An error ends the loop. Recipients already inserted or updated stay in the database.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If newCols.Count > 0 Then Return newCols
        Return Nothing
    End Function

    Public Overrides Sub PrepareData()
        ' Runs the base preparation on DtImportedExcel for the current filer. Only a non-empty
        ' result is shown to the user.
        Dim err As String = PrepareDataWithName2(Me.DtImportedExcel, CurrFilerVm.Id)
        If Not err = String.Empty Then MsgBox(err, MsgBoxStyle.OkOnly, "1099-G Import")
    End Sub

    ''' <summary>
    ''' Expects each row's "Error" to hold a recipient id by now, and CInt throws into the Catch if
    ''' it does not. Id 0 marks a row whose business entity is rolled back, and every other id gets
    ''' a new 1099-G form.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each dr In DtImportedExcel.Rows
                Dim transactionId = CInt(Trim(dr("Error").ToString()))

                ' No form is written for id 0. Instead the entity is rolled back, and the row is
                ' removed at the end of this method.
                If (transactionId = 0) Then
                    RollBackBusinessEntity(dr)
                    Continue For
                End If

                ' Each recipient's forms carry a running ClientId: the current maximum plus one,
                ' or 1 when the recipient has none. For example, a stored maximum of "3" gives 4.
                Dim maxTransaction = DataAccess.GetMaxTransaction("IrsFormData1099G", transactionId)
                If (String.IsNullOrWhiteSpace(maxTransaction)) Then
                    maxTransaction = 1
                Else
                    maxTransaction = Integer.Parse(maxTransaction) + 1
                End If
                Dim parameters(30) As SQLiteParameter
                parameters(0) = New SQLiteParameter("@IsEFile", 0)
                parameters(1) = New SQLiteParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                ' Each amount keeps at most 16 characters before CheckImportAmt.
                parameters(2) = New SQLiteParameter("@AmtUnemployment", CheckImportAmt(StringUtil.GetLeft(dr("BOX1"), 16)))
                parameters(3) = New SQLiteParameter("@AmtStateRefunds", CheckImportAmt(StringUtil.GetLeft(dr("BOX2"), 16)))
                parameters(4) = New SQLiteParameter("@Box2TaxYear", StringUtil.GetLeft(dr("BOX3"), 4).Trim())
                parameters(5) = New SQLiteParameter("@AmtFederalTax", CheckImportAmt(StringUtil.GetLeft(dr("BOX4"), 16)))
                parameters(6) = New SQLiteParameter("@AmtRTAA", CheckImportAmt(StringUtil.GetLeft(dr("BOX5"), 16)))
                parameters(7) = New SQLiteParameter("@AmtGrants", CheckImportAmt(StringUtil.GetLeft(dr("BOX6"), 16)))
                parameters(8) = New SQLiteParameter("@AmtAgriculture", CheckImportAmt(StringUtil.GetLeft(dr("BOX7"), 16)))

                Dim boxText As String
                boxText = String.Empty
                ' "", "0" and "FALSE" map to "0", and "1" and "TRUE" map to "1". Any other text
                ' stays as an empty string. The first 5 characters are compared after
                ' upper-casing, so "false" also gives "0".
                Dim box8 = StringUtil.GetLeft(UCase(dr("BOX8").ToString()), 5)
                If box8 = "" OrElse box8 = "0" OrElse box8 = "FALSE" Then
                    boxText = "0"
                ElseIf box8 = "1" OrElse box8 = "TRUE" Then
                    boxText = "1"
                End If
                parameters(9) = New SQLiteParameter("@IsTradeIncome", boxText)

                parameters(10) = New SQLiteParameter("@AmtMarketGain", CheckImportAmt(StringUtil.GetLeft(dr("BOX9"), 16)))
                parameters(11) = New SQLiteParameter("@AmtFamilyLeave", CheckImportAmt(StringUtil.GetLeft(dr("BOX10"), 16)))
                parameters(12) = New SQLiteParameter("@State1", StringUtil.GetLeft(dr("BOX11A_1"), 2).ToUpper().Trim())
                parameters(13) = New SQLiteParameter("@State2", StringUtil.GetLeft(dr("BOX11A_2"), 2).ToUpper().Trim())
                parameters(14) = New SQLiteParameter("@StateIDNo1", StringUtil.GetLeft(dr("BOX11B_1"), 20).ToUpper().Trim())
                parameters(15) = New SQLiteParameter("@StateIDNo2", StringUtil.GetLeft(dr("BOX11B_2"), 20).ToUpper().Trim())
                parameters(16) = New SQLiteParameter("@StateTaxWithheld1", CheckImportAmt(StringUtil.GetLeft(dr("BOX12_1"), 16)))
                parameters(17) = New SQLiteParameter("@StateTaxWithheld2", CheckImportAmt(StringUtil.GetLeft(dr("BOX12_2"), 16)))
                parameters(18) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                parameters(19) = New SQLiteParameter("@IsFinished", 1)
                parameters(20) = New SQLiteParameter("@ClientId", maxTransaction)
                parameters(21) = New SQLiteParameter("@IsVoid", 0)
                parameters(22) = New SQLiteParameter("@IsPrinted", 0)
                parameters(23) = New SQLiteParameter("@IsCorrected", 0)
                parameters(24) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(dr("ACCOUNT_NO"), 20).Trim().ToUpper())
                parameters(25) = New SQLiteParameter("@FilerId", FilerId)

                Dim secondBox = String.Empty
                ' Same mapping as BOX8 with the tests in the other order; the results are
                ' identical.
                Dim temp = StringUtil.GetLeft(UCase(dr("TIN_2").ToString()), 5)
                If temp = "1" OrElse temp = "TRUE" Then
                    secondBox = "1"
                ElseIf temp = "" OrElse temp = "0" OrElse temp = "FALSE" Then
                    secondBox = "0"
                End If
                parameters(26) = New SQLiteParameter("@IsSecondTaxIdNoted", secondBox)

                Dim state1 = String.Empty
                ' The state-filing flags follow the same three-way mapping as BOX8.
                Dim temp1 = StringUtil.GetLeft(UCase(dr("BOXD2S_1").ToString()), 5)
                If temp1 = "" OrElse temp1 = "0" OrElse temp1 = "FALSE" Then
                    state1 = "0"
                ElseIf temp1 = "1" OrElse temp1 = "TRUE" Then
                    state1 = "1"
                End If
                parameters(27) = New SQLiteParameter("@IsStateFiling1", state1)

                Dim state2 = String.Empty
                Dim temp2 = StringUtil.GetLeft(UCase(dr("BOXD2S_2").ToString()), 5)
                If temp2 = "" OrElse temp2 = "0" OrElse temp2 = "FALSE" Then
                    state2 = "0"
                ElseIf temp2 = "1" OrElse temp2 = "TRUE" Then
                    state2 = "1"
                End If
                parameters(28) = New SQLiteParameter("@IsStateFiling2", state2)

                DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099G, parameters)

                MyMsg.FlushMemory()
            Next

            ' These three queries run once after all the inserts, across the stored 1099-G and
            ' state-id data, followed by the state-id cleanup on a new MdiHostVm.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099G, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Save1099GStateId, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

            Dim mdiHost As New MdiHostVm
            mdiHost.CleanupStateIdTable()

            ' Removes the rolled-back rows. The string is compared to the number 0, so "0" matches
            ' and "12" does not.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If Me.DtImportedExcel.Rows(i)("Error").ToString() = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

        Catch ex As Exception
            ' An error ends the loop. Forms already inserted stay, and the follow-up queries above
            ' are skipped.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a recipient and form view model from the raw row and returns Validator1099G's
    ''' results, whose keys list the affected columns after a "|". Amounts are cut to 16
    ''' characters here, as UpdateTaxForm keeps them.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' Id 0 gives a recipient that exists only for validation; nothing here writes it.
        Dim Recipient As New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        Dim province As String
        Dim usTextInfo As TextInfo = New CultureInfo("en-US", False).TextInfo
        ' The TIN is validated in plain text. Only the save steps encrypt it.
        Recipient.TaxId = drImportedExcel("rfin").ToString().Trim()
        Recipient.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        Recipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        Recipient.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        Recipient.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        Recipient.EntityName2 = drImportedExcel("CompanyName").ToString().Trim()
        Recipient.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        Recipient.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        Recipient.City = drImportedExcel("rcity").ToString().Trim()
        Recipient.CountryCode = drImportedExcel("CountryCode").ToString().Trim()


        ' The phone is passed untrimmed, unlike the other recipient fields.
        Recipient.Phone.Number = drImportedExcel("rphone").ToString()

        ' The test upper-cases the code, so "us" also takes the state and zip path.
        If UCase(Recipient.CountryCode) = "US" Then
            Recipient.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            Recipient.PostalCode = drImportedExcel("rzip").ToString().Trim()
        Else
            province = drImportedExcel("Province").ToString().ToLower().Trim()
            ' Non-US provinces are only title-cased here, whereas Modify also resolves them
            ' through GetProvince.
            Recipient.StateOrProvince = usTextInfo.ToTitleCase(province)
            Recipient.PostalCode = drImportedExcel("PostalCode").ToString().Trim()
        End If

        Dim f1099G = New IrsForm1099GVm(Recipient)
        f1099G.CurrFilerId = FilerId
        ' Validated at up to 22 characters; UpdateTaxForm stores the first 20.
        f1099G.AccountNumber = StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO").ToString(), 22).ToUpper().Trim()
        f1099G.AmtUnemployment = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 16)
        f1099G.AmtStateRefunds = StringUtil.GetLeft(drImportedExcel("BOX2"), 16)
        f1099G.Box2TaxYear = drImportedExcel("BOX3").ToString().Trim()
        f1099G.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4").ToString(), 16)
        f1099G.AmtRtaa = StringUtil.GetLeft(drImportedExcel("BOX5").ToString(), 16)
        f1099G.AmtGrants = StringUtil.GetLeft(drImportedExcel("BOX6"), 16)
        f1099G.AmtAgriculture = StringUtil.GetLeft(drImportedExcel("BOX7").ToString(), 16)

        ' CType from String to Boolean accepts "true" or "false" in any case, or numeric text
        ' where non-zero is True. An empty or other value throws, which ends validation of the
        ' whole sheet in ValidateExcelData's Catch.
        f1099G.IsTradeIncome = CType(drImportedExcel("BOX8").ToString.ToUpper, Boolean)

        f1099G.AmtMarketGain = StringUtil.GetLeft(drImportedExcel("BOX9").ToString(), 16)
        f1099G.AmtFamilyLeave = StringUtil.GetLeft(drImportedExcel("BOX10").ToString(), 16)
        ' State codes are validated at full length; UpdateTaxForm stores their first 2 characters.
        f1099G.State1 = drImportedExcel("BOX11A_1").ToString.ToUpper.Trim
        f1099G.StateIdNo1 = StringUtil.GetLeft(drImportedExcel("BOX11B_1").ToString(), 20).ToUpper.Trim
        f1099G.IsStateFiling1 = CType(drImportedExcel("BOXD2S_1").ToString().Trim(), Boolean)
        f1099G.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("BOX12_1").ToString(), 16)
        f1099G.State2 = drImportedExcel("BOX11A_2").ToString.ToUpper.Trim
        f1099G.StateIdNo2 = StringUtil.GetLeft(drImportedExcel("BOX11B_2").ToString(), 20).ToUpper.Trim
        f1099G.IsStateFiling2 = CType(drImportedExcel("BOXD2S_2").ToString().Trim(), Boolean)
        f1099G.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("BOX12_2").ToString(), 16)
        MyMsg.FlushMemory()
        Dim validator = New Validator1099G
        Return validator.ValidImport(f1099G)
    End Function

    ''' <summary>
    ''' Rolls back the business entity of a row that got recipient id 0. The entity is matched on
    ''' its encrypted TIN, first name, last name and company name. Here the TIN is trimmed but not
    ''' cut to 11 characters as in Modify.
    ''' </summary>
    Private Function RollBackBusinessEntity(ByVal drImport As DataRow) As String

        Dim rfin = DataEncryption.Encrypt(drImport("rfin").ToString().Trim()) 'Payee's SSN
        Dim firstName = drImport("rname1").ToString().Trim()
        Dim lastName = drImport("LastName").ToString().Trim()
        Dim name2 = drImport("CompanyName").ToString().Trim()

        Dim parameters(4) As SQLiteParameter
        parameters(0) = New SQLiteParameter("@TaxId", rfin)
        parameters(1) = New SQLiteParameter("@FirstName", firstName)
        parameters(2) = New SQLiteParameter("@LastName", lastName)
        parameters(3) = New SQLiteParameter("@name2", name2)

        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, parameters)

        ' Always returns Nothing; the query result is not checked.
        Return Nothing
    End Function
End Class
