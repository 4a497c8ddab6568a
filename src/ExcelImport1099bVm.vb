' Imports Form 1099-B rows from the "1099B" worksheet of an Excel template and turns them into
' recipient records and saved tax forms for the current filer. GetExcelData reads a bounded range
' through OLE DB into the inherited DtImportedExcel table, strips the instruction rows and adds
' bookkeeping columns. ValidateExcelData then normalizes and validates each row.
' GetImportErrorData and SaveToErrorExcel copy failed rows into DtError and the ErrorExcels set.
' DeleteExcelErrorData, Modify or Update, PrepareData and UpdateTaxForm then create recipients and
' save forms. The "Error" column carries each row's state between these calls: validation text,
' then "1" or "2", then a recipient id or "0", so the calls must run in this order.
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.EfileService
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

''' <summary>
''' Import view model for 1099-B spreadsheets; the shared tables, data context, connection string
''' and current filer come from _BaseExcelImport.
''' </summary>
Public Class ExcelImport1099bVm
    Inherits _BaseExcelImport
    ''' <summary>
    ''' Filer view model set through SetVmFiler; no method below reads it, since they all use the
    ''' inherited CurrFilerVm.
    ''' </summary>
    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model passed to every RecipientVM built in ValidateFields, Modify and Update.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' One declaration with three types: _currRecipientVm is a RecipientVM, the worksheet name and
    ''' instruction-row count are Object, and the three cell fields are String. Because the count is
    ''' an Object, arithmetic on it is late bound.
    ''' </summary>
    Private _currRecipientVm As RecipientVM, _NameOfExcelWorksheet, _CountOfInstructionRows As Object, _FirstRow, _StartCell, _EndCell As String
    ''' <summary>
    ''' Shared backing field, so every instance of this class sees the same Message value.
    ''' </summary>
    Private Shared _Message As String
    ''' <summary>
    ''' Write-only setters let the hosting view inject its view models after construction.
    ''' </summary>
    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(filerVm As FilerVm)
            _vm = filerVm
        End Set
    End Property
    ''' <summary>
    ''' Takes an Object but stores it in an MdiHostVM field, so a value of any other type fails with
    ''' a cast error at assignment time.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(mdiHost As Object)
            _currMdiHostVm = mdiHost
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(recipientvm As RecipientVM)
            _currRecipientVm = recipientvm
        End Set
    End Property

    ''' <summary>
    ''' Looks up the code in lkupCountries and returns the code it was given when the lookup
    ''' succeeds. For an unknown code such as "ZZ", FirstOrDefault yields Nothing, the following
    ''' ToString throws, and the catch returns an empty string, which ValidateExcelData then writes
    ''' back into CountryCode.
    ''' </summary>
    Function GetCountry(ByVal CountryCode As String) As String
        Try
            Dim countryName As String = (From form In _Context.lkupCountries _
                    Where form.Code = CountryCode _
                    Select form.Name).FirstOrDefault.ToString()
            ' The looked-up name in countryName is not returned; callers receive the input code
            ' unchanged.
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Worksheet name used both in the OLE DB sheet reference and as the FileType stamped on every
    ''' imported row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet() As Object
        Set(value As Object)
            _NameOfExcelWorksheet = value
        End Set
        Get
            Return _NameOfExcelWorksheet
        End Get
    End Property


    ''' <summary>
    ''' Number of rows at the top of the range that hold the header and instructions.
    ''' RemoveImportInstructionRows drops one fewer than this from the table, because OLE DB already
    ''' consumes the header row.
    ''' </summary>
    Protected Property CountOfInstructionRows() As Object
        Set(value As Object)
            _CountOfInstructionRows = value
        End Set
        Get
            Return _CountOfInstructionRows
        End Get
    End Property
    Protected Property FirstRow() As String
        Set(value As String)
            _FirstRow = value
        End Set
        Get
            Return _FirstRow
        End Get
    End Property
    Protected Property StartCell() As String
        Set(value As String)
            _StartCell = value
        End Set
        Get
            Return _StartCell
        End Get
    End Property
    Protected Property EndCell() As String
        Set(value As String)
            _EndCell = value
        End Set
        Get
            Return _EndCell
        End Get
    End Property
    ''' <summary>
    ''' Shared across all instances, so a value set through one importer is visible through any
    ''' other.
    ''' </summary>
    Public Shared Property Message() As String
        Set(value As String)
            _Message = value
        End Set
        Get
            Return _Message
        End Get
    End Property
    ''' <summary>
    ''' Fixes the layout of the template: sheet "1099B", nine header and instruction rows, and
    ''' reading from A1. EndCell is computed later in GetExcelData from the requested record count.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099B"
        CountOfInstructionRows = 9
        _FirstRow = "A1:AN1"
        _StartCell = "A1"
    End Sub


    ''' <summary>
    ''' No settings are applied here; the constructor sets the layout values.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Returns an empty string on success and a user-facing message on any rejection, so callers
    ''' treat any non-empty result as failure. On success, excelDataTable receives the cleaned
    ''' table.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim TempFolderName As String = "Temp"
            ' The workbook is copied into a Temp folder under the application directory and read
            ' from there. That folder must already exist; if it is missing, FileCopy throws an
            ' error that the OleDbException handler below does not catch.
            Dim TempFolder As String = My.Application.Info.DirectoryPath & "\" & TempFolderName & "\"
            FileCopy(excelFileLocation, TempFolder & "excel.xlsx")
            TempFolder = TempFolder & "excel.xlsx"

            Dim doc As SpreadsheetDocument

            Try
                ' Opened read-only only to read the package Title; any failure to open it as an
                ' Open XML spreadsheet is reported as a wrong file.
                doc = SpreadsheetDocument.Open(TempFolder, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            Dim title As String
            title = doc.PackageProperties.Title
            ' The Open XML handle is closed before OLE DB opens the same copy.
            doc.Close()

            If title IsNot Nothing Then
                ' Only a workbook whose document title contains the software tax year is accepted.
                ' Any other title, or no title at all, is rejected as not being the template.
                If title.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then

                    ' Builds the bottom-right corner of the read range. For example, 10 requested
                    ' records plus 9 instruction rows gives "AV19", because + binds tighter than
                    ' &.
                    EndCell = "AV"
                    EndCell = EndCell & CountOfRecordsRequested + CountOfInstructionRows

                    ' HDR=YES makes the first row of the range supply the column names ("rfin",
                    ' "rname1", "CountryCode" and so on) that every method below indexes by.
                    Dim connectionString As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", TempFolder)
                    Dim myExcelConnection As OleDbConnection = New OleDbConnection(connectionString)
                    ' A request for zero records is rejected here, before any query runs.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' With the defaults this reads "SELECT * FROM [1099B$A1:AV19]" for 10 records.
                    ' Row 1 becomes the header, and sheet rows 2 to 19 give 18 data rows.
                    Dim query As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, _StartCell, _EndCell)

                    Try
                        Dim myOleDbDataAdapter As New OleDbDataAdapter(query, myExcelConnection)
                        ' Clear removes earlier rows but keeps the columns, so a repeated import
                        ' fills the same schema, including the columns added by
                        ' CreateImportDataTableFields.
                        DtImportedExcel.Clear()
                        ' Any failure to read the named sheet or range, such as a workbook without
                        ' a "1099B" sheet, is reported as the wrong template.
                        myOleDbDataAdapter.Fill(DtImportedExcel)
                    Catch ex As system.Exception
                        Return "Please choose a " & NameOfExcelWorksheet & " template."
                    End Try

                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                Else
                    Return "Please get the template and try again."
                End If
            Else
                Return "Please get the template and try again."
            End If
            ' The order matters: instruction rows go first, so that the added columns and the
            ' later validation see only data rows. In the 10-record example, 8 of the 18 rows are
            ' removed, leaving 10.
            RemoveImportInstructionRows()
            CreateImportDataTableFields()
            CreateImportDataErrors()

            ' DeleteExtraNum comes from the base class, and its result is what the caller
            ' receives.
            excelDataTable = DeleteExtraNum(DtImportedExcel)
            ' The temp copy is deleted only on this success path; the earlier returns leave it in
            ' the Temp folder.
            Kill(Tempfolder)
        Catch odbEx As OleDbException
            ' This one OLE DB error code is reported as the file still being open in Excel; any
            ' other OLE DB error returns its own message, tagged with the method name.
            If odbEx.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return (String.Format("Error in {0} : {1})", "GetExcelData", odbEx.Message))
            End If
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes the instruction rows that sit between the header and the data. If the table is
    ''' missing or has fewer rows than CountOfInstructionRows, nothing is removed and an error
    ''' message is returned instead.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return (String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows"))
        End If

        ' With a count of 9 this removes indices 7 down to 0, which are eight rows. Going from the
        ' highest index down keeps each remaining index valid while rows shift up.
        For rowIndex As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(rowIndex)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the status and bookkeeping columns that ValidateExcelData fills and that Modify, Update
    ''' and UpdateTaxForm read.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return (String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields"))
        End If

        ' Guarded on the "Error" column, so a repeated call does not add the same columns twice,
        ' which a DataTable would reject as duplicate names.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            })
            ' ClientId, the flag columns and TaxYear are strings; later code compares them with
            ' text such as "1" and "False".
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "ClientId",
                .DataType = GetType(String)
            })

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "isVoid",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsCorrected",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "TaxYear",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsPrinted",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsEfile",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsFinished",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(Integer)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            })
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the schema of DtError, which holds one row for each failed spreadsheet row and is
    ''' what GetImportErrorData fills and SaveToErrorExcel persists.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return (String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors"))
        End If


        ' "Error" is added last and serves as the marker that the schema already exists, so later
        ' calls skip this block.
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)
            })

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rfin",
                .DataType = GetType(String)
            })

            DtError.Columns.Add(New DataColumn() With {
               .ColumnName = "rname1",
               .DataType = GetType(String)
           })

            DtError.Columns.Add(New DataColumn() With {
               .ColumnName = "LastName",
               .DataType = GetType(String)
           })

            DtError.Columns.Add(New DataColumn() With {
               .ColumnName = "CompanyName",
               .DataType = GetType(String)
           })

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "raddress1",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "raddress2",
                .DataType = GetType(String)
            })

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rcity",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rstate",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rzip",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            })
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Deletes every 1099-B form stored for the current filer through the DeleteFormsByFiler
    ''' procedure, with the target table passed by name.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            ' The array has three slots and only the first two are filled.
            Dim SqlParamArray(2) As System.Data.SqlClient.SqlParameter
            SqlParamArray(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099B")
            SqlParamArray(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", SqlParamArray)
        Catch ex As Exception
            ' Rethrows unchanged, so the caller sees the original exception.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Normalizes each row, runs form validation, drops blank rows and stamps the default
    ''' bookkeeping values. It returns the exception message if anything throws, and Nothing
    ''' otherwise.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        'By the time DtImportedExcel is populated:
        'instruction rows are removed
        'new fields have been created for the corresponding DataTable.
        'The datatable is limited to the top 'n' records selected in the view.
        Try
            Dim i As Integer
            Dim intCount As Integer = DtImportedExcel.Rows.Count - 1
            For i = 0 To intCount
                ' The builder is reset for each row and starts with the "Error |" prefix, which
                ' GetImportErrorData later looks for to pick out failed rows.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' An empty country defaults to "US", which decides whether the state/zip or the
                ' province/postal-code columns are used later.
                If DtImportedExcel.Rows(i)("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    ' A code unknown to lkupCountries becomes an empty string here, so that row
                    ' then takes the non-US branch in ValidateFields.
                    DtImportedExcel.Rows(i)("CountryCode") = GetCountry(DtImportedExcel.Rows(i)("CountryCode").ToString)
                End If
                Dim booleancheckvalue As String = String.Empty
                ' Each flag is uppercased and replaced by the result of BooleanCheck.
                ' ValidateFields and UpdateTaxForm then read the normalized text instead of what
                ' the user typed.
                booleancheckvalue = DtImportedExcel.Rows(i)("r2notice").ToString.ToUpper()
                DtImportedExcel.Rows(i)("r2notice") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("rfatca").ToString.ToUpper()
                DtImportedExcel.Rows(i)("rfatca") = ExcelUtil.BooleanCheck(booleancheckvalue)


                booleancheckvalue = DtImportedExcel.Rows(i)("f2a_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f2a_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f2b_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f2b_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f2c_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f2c_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)


                booleancheckvalue = DtImportedExcel.Rows(i)("f3_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f3_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f5_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f5_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f6a_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f6a_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f6b_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f6b_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f7_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f7_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                booleancheckvalue = DtImportedExcel.Rows(i)("f12_bit").ToString.ToUpper()
                DtImportedExcel.Rows(i)("f12_bit") = ExcelUtil.BooleanCheck(booleancheckvalue)

                ' Each validator key has the form "something|col1,col2" and its value is the
                ' message. Part 1 of the key names the columns the message belongs to.
                Dim dtErrorResultsFrom1099B As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each keyValuePair As KeyValuePair(Of String, String) In dtErrorResultsFrom1099B
                    ' A key without a "|" would make results(1) throw, which ends the whole
                    ' validation run in the catch below.
                    Dim results As String() = keyValuePair.Key.Split("|")
                    Dim columnNamesSplitted As String() = results(1).Split(",")
                    For Each columnName As String In columnNamesSplitted
                        ' The message is appended once for each listed column that exists in the
                        ' table. A key naming two existing columns therefore adds its message
                        ' twice, and the Error cell is rewritten with the accumulated text each
                        ' time.
                        If DtImportedExcel.Columns.Contains(columnName) Then
                            StrValidationResult = keyValuePair.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row is treated as blank only when all three name columns are empty and
                ' validation recorded no message for it. It is tagged "Blank" so that the next
                ' loop can remove it.
                If DtImportedExcel.Rows(i)("rname1").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(i)("LastName").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(i)("CompanyName").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("rfin") = "Blank"
                    DtImportedExcel.Rows(i)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"
                End If

            Next i

            Threading.Thread.Sleep(100)
            ' Removal runs from the last index down so that removing a row does not skip the one
            ' after it.
            i = DtImportedExcel.Rows.Count - 1
            Do While i >= 0
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
                i -= 1
            Loop
            ' Every surviving row is stamped with the same defaults. ClientId "1" is the value
            ' Modify and Update check for, and FileType takes the worksheet name.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' Column lookup by name is case-insensitive here, so "IsVoid" finds the "isVoid"
                ' column.
                DtImportedExcel.Rows(i)("IsVoid") = "False"
                DtImportedExcel.Rows(i)("IsCorrected") = "False"
                ' A fixed literal; UpdateTaxForm sends BaseVm.SoftwareTaxYear to the database
                ' instead of this column.
                DtImportedExcel.Rows(i)("TaxYear") = "2017"
                DtImportedExcel.Rows(i)("IsPrinted") = "False"
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = "False"
                DtImportedExcel.Rows(i)("IsFinished") = "True"
                DtImportedExcel.Rows(i)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next
            ' This sorts only the DefaultView; the Rows collection that every later loop indexes
            ' keeps its original order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Threading.Thread.Sleep(100)

            Threading.Thread.Sleep(100)
        Catch ex As Exception

            ' Any exception aborts the remaining rows. It is shown in a message box and also
            ' returned as the result.
            Dim Msg As String = ex.Message
            Dim Caption As String = "Excel Data Validation"
            Dim Style As MyMsg.FlagType = MyMsg.FlagType.Ok + MyMsg.FlagType.MsgBox
            Dim defaultBtn As MyMsg.DefaultButton = MyMsg.DefaultButton.Button_1
            StringUtil.RetVar = MyMsg.xMsgBox(Msg, Caption, Style, defaultBtn, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return Msg
        End Try
    End Function
    ''' <summary>
    ''' Copies every row whose Error text starts with "Error" into a freshly cleared DtError and
    ''' hands that same table back through excelErrorTable.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clearing first keeps repeated calls from adding the same failures again.
            DtError.Clear()
            Dim drInvalidData As DataRow = DtError.NewRow
            Dim strError As String
            For CntImported As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strError = String.Empty
                strError = (DtImportedExcel.Rows(CntImported)("Error")).ToString
                If strError.Length > 0 Then
                    ' After ValidateExcelData, Error is either empty or starts with "Error |", so
                    ' the length check before it also keeps Substring from reading past a short
                    ' value.
                    If strError.Substring(0, 5) = "Error" Then
                        drInvalidData = DtError.NewRow
                        drInvalidData("FilerId") = DtImportedExcel.Rows(CntImported)("FilerId")
                        drInvalidData("rfin") = (DtImportedExcel.Rows(CntImported)("rfin")).ToString
                        drInvalidData("rname1") = (DtImportedExcel.Rows(CntImported)("rname1")).ToString
                        drInvalidData("LastName") = (DtImportedExcel.Rows(CntImported)("LastName")).ToString
                        drInvalidData("CompanyName") = (DtImportedExcel.Rows(CntImported)("CompanyName")).ToString
                        drInvalidData("raddress1") = (DtImportedExcel.Rows(CntImported)("raddress1")).ToString
                        drInvalidData("raddress2") = (DtImportedExcel.Rows(CntImported)("raddress2")).ToString
                        drInvalidData("rcity") = (DtImportedExcel.Rows(CntImported)("rcity")).ToString
                        drInvalidData("rstate") = (DtImportedExcel.Rows(CntImported)("rstate")).ToString
                        drInvalidData("rzip") = (DtImportedExcel.Rows(CntImported)("rzip")).ToString
                        drInvalidData("FileType") = (DtImportedExcel.Rows(CntImported)("FileType")).ToString
                        drInvalidData("Error") = (DtImportedExcel.Rows(CntImported)("Error")).ToString
                        DtError.Rows.Add(drInvalidData)
                    End If
                End If

            Next
            ' The caller receives a reference to DtError itself, not a copy.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Dim Caption As String = "Excel Data Error"
            Dim Style As MyMsg.FlagType = MyMsg.FlagType.Ok + MyMsg.FlagType.MsgBox
            Dim defaultBtn As MyMsg.DefaultButton = MyMsg.DefaultButton.Button_1

            StringUtil.RetVar = MyMsg.xMsgBox(Msg, Caption, Style, defaultBtn, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row with any Error text, marks the rest "1" (ready to import), and then re-marks
    ''' as "2" each row whose recipient already exists for this filer. It always returns Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        ' Rows are removed from the highest index down so that the indices of rows not yet visited
        ' stay valid.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1

            If Not DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If


        Next


        ' The Error column now holds a status code instead of validation text; Modify and Update
        ' act only on rows still marked "1".
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i)("Error") = "1"
        Next
        Dim rfin As String = String.Empty, rname1 As String = String.Empty, LastName As String = String.Empty, CompanyName As String = String.Empty

        Try
            For Counter As Integer = 0 To DtImportedExcel.Rows.Count - 1
                rfin = DtImportedExcel.Rows(Counter)("rfin").ToString
                rname1 = DtImportedExcel.Rows(Counter)("rname1").ToString
                LastName = DtImportedExcel.Rows(Counter)("LastName").ToString
                CompanyName = DtImportedExcel.Rows(Counter)("CompanyName").ToString
                ' The lookup key is the plain tax id, first name, last name and company joined by
                ' spaces and trimmed. With an empty first name and last name, "123 Acme" would be
                ' sent as "123   Acme", since only the ends are trimmed.
                Dim Name As String = rfin + " " + rname1 + " " + LastName + " " + CompanyName
                Name = Name.Trim
                Dim [paramArray](2) As SqlClient.SqlParameter
                [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                [paramArray](1) = New SqlClient.SqlParameter("@Number", Name)
                ' GetRecipientIdByFilerAndNo returns rows only when a recipient with this key
                ' exists under the current filer; any returned row is enough to mark the row "2".
                Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", [paramArray])
                If ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(Counter)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces this filer's ErrorExcels records with the current contents of DtError. The delete
    ''' runs outside the Try, so a failure there reaches the caller.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)
        _Context.SaveChanges()
        Try
            Dim i As Integer, j As Integer = 0
            Dim InsertRow As ErrorExcel
            ' DtError is walked from its last row to its first, and j numbers the records in that
            ' walk. With three rows, index 2 is saved with RecordCountPerFiler 1 and index 0 with
            ' 3.
            i = DtError.Rows.Count - 1
            Do While i >= 0
                j = j + 1
                InsertRow = New ErrorExcel()
                InsertRow.FilerId = CurrFilerVm.Id
                InsertRow.RecordCountPerFiler = j
                InsertRow.TaxId = DtError.Rows(i)("rfin").ToString
                InsertRow.FirstName = DtError.Rows(i)("rname1").ToString
                InsertRow.LastName = DtError.Rows(i)("LastName").ToString
                InsertRow.CompanyName = DtError.Rows(i)("CompanyName").ToString
                InsertRow.Address1 = DtError.Rows(i)("raddress1").ToString
                InsertRow.Address2 = DtError.Rows(i)("raddress2").ToString
                InsertRow.City = DtError.Rows(i)("rcity").ToString
                InsertRow.State = DtError.Rows(i)("rstate").ToString
                InsertRow.Zip = DtError.Rows(i)("rzip").ToString
                InsertRow.FileType = DtError.Rows(i)("FileType").ToString
                InsertRow.ValidationError = DtError.Rows(i)("Error").ToString

                _Context.ErrorExcels.Add(InsertRow)

                ' Each record is saved as soon as it is added, so an exception partway leaves the
                ' earlier records saved.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
                i -= 1
            Loop
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates or updates one recipient for each row marked "1" with ClientId "1" and writes the
    ''' resolved recipient id into that row's Error cell. It returns the caught error as a
    ''' dictionary, or Nothing when no exception occurs.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As New Dictionary(Of String, String)
        Dim formErrors As New Dictionary(Of String, String)
        Dim currRecipientVm As RecipientVM

        Try
            Dim taxid As String = String.Empty
            Dim Name As String = String.Empty
            Dim i As Integer = 0
            ' dr is untyped, so the indexing and comparisons on it are late bound. i is advanced
            ' for every row so that DtImportedExcel.Rows(i) always refers to dr.
            For Each dr In DtImportedExcel.Rows
                Dim errs As String() = dr.ToString.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    ' The 11-character tax id is used for the lookup key and for the encrypted
                    ' TaxId parameter; the view model's own TaxId uses a limit of 12.
                    taxid = GetLeft(dr("rfin"), 11)
                    currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

                    With currRecipientVm
                        .EntityName2 = GetLeft(dr("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = GetLeft(dr("raddress1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("raddress2"), 41)
                        .EntityAddress.City = GetLeft(dr("rcity"), 41)
                        .EntityAddress.CountryCode = GetLeft(dr("CountryCode"), 3)
                        ' The country decides the address source: "US" (in any case) takes rstate
                        ' and rzip, and any other value takes Province and PostalCode.
                        If GetLeft(dr("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("rstate"), 4)
                            .EntityAddress.PostalCode = GetLeft(dr("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("Province"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("PostalCode"), 16)
                        End If
                        .Phone.Number = GetLeft(dr("rphone"), 16)

                        .TaxId = GetLeft(dr("rfin"), 12)
                        .PersonNameLast = GetLeft(dr("LastName"), 41)
                        .PersonNameFirst = GetLeft(dr("rname1"), 41)
                        .PersonNameMiddle = GetLeft(dr("MiddleName"), 2)
                        .PersonNameSuffix = GetLeft(dr("Suffix"), 4)

                        ' The same key text is stored as the recipient's Description and, once
                        ' trimmed, used for the lookup below.
                        Name = taxid & " " & GetLeft(dr("rname1"), 41) & " " & GetLeft(dr("LastName"), 41) & " " & GetLeft(dr("CompanyName"), 41)
                        .Description = Name

                    End With

                    Name = taxid & " " & GetLeft(dr("rname1"), 41) & " " & GetLeft(dr("LastName"), 41) & " " & GetLeft(dr("CompanyName"), 41)
                    Name = Name.Trim
                    Dim hasRecipient As DataTable
                    Dim [paramArray](2) As SqlClient.SqlParameter

                    [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    [paramArray](1) = New SqlClient.SqlParameter("@Number", Name)
                    ' An existing recipient under this filer with the same key is updated in
                    ' place, using the id and business-entity id from the first two columns of the
                    ' result.
                    hasRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", [paramArray]).Tables(0)

                    If hasRecipient.Rows.Count > 0 Then

                        ' The row's Error cell now holds the recipient id, which PrepareData and
                        ' UpdateTaxForm later read.
                        DtImportedExcel.Rows(i)("Error") = hasRecipient.Rows(0)(0)


                        currRecipientVm.Id = CInt(hasRecipient.Rows(0)(0))
                        currRecipientVm.BusinessEntityId = CInt(hasRecipient.Rows(0)(1))
                        currRecipientVm.Update()
                    Else
                        ' Without a key match, GetRecipientEntityIdByTaxId is queried with the
                        ' encrypted tax id, the names and the filer.
                        Dim paramArray1(5) As SqlClient.SqlParameter


                        paramArray1(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxid))
                        paramArray1(1) = New SqlClient.SqlParameter("@FirstName", GetLeft(dr("rname1"), 41))
                        paramArray1(2) = New SqlClient.SqlParameter("@LastName", GetLeft(dr("LastName"), 41))
                        paramArray1(3) = New SqlClient.SqlParameter("@CompanyName", GetLeft(dr("CompanyName"), 41))
                        paramArray1(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim hasRecipientEntityId As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", paramArray1)
                        If hasRecipientEntityId.Tables(0).Rows.Count > 0 Then

                            Dim paramArray2(2) As SqlClient.SqlParameter

                            paramArray2(0) = New SqlClient.SqlParameter("@RecipientEntityId", hasRecipientEntityId.Tables(0).Rows(0)(0))
                            paramArray2(1) = New SqlClient.SqlParameter("@FullName", Name)
                            ' UpdateRecipient takes the matched entity id and the full key text
                            ' and returns the recipient id that is stored back on the row and the
                            ' view model.
                            Dim newRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramArray2)

                            DtImportedExcel.Rows(i)("Error") = newRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = CInt(newRecipient.Tables(0).Rows(0)(0))
                            currRecipientVm.BusinessEntityId = CInt(hasRecipientEntityId.Tables(0).Rows(0)(0))

                        End If
                        ' Update runs whether or not an entity was found; with no match the view
                        ' model keeps the id 0 it was constructed with.
                        currRecipientVm.Update()

                    End If
                End If
                ' The counter advances for skipped rows too, keeping i aligned with dr.
                i += 1
            Next dr
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Dim Caption As String = "Save Recipient Records"
            Dim Style As MyMsg.FlagType = MyMsg.FlagType.Ok + MyMsg.FlagType.MsgBox
            Dim defaultBtn As MyMsg.DefaultButton = MyMsg.DefaultButton.Button_1

            StringUtil.RetVar = MyMsg.xMsgBox(Msg, Caption, Style, defaultBtn, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            formErrors(Caption) = Msg
        End Try
        ' With no exception, execution reaches the end of the function and the result is Nothing.
        If formErrors.Count > 0 Then Return formErrors

    End Function

    ''' <summary>
    ''' Follows the same steps as Modify for rows marked "1" with ClientId "1", creating or updating
    ''' recipients and writing their ids into Error.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Dim formErrors As New Dictionary(Of String, String)
        Dim currRecipientVm As RecipientVM

        Try
            Dim taxid As String = String.Empty
            Dim Name As String = String.Empty
            Dim i As Integer = 0
            For Each dr In DtImportedExcel.Rows
                Dim errs As String() = dr.ToString.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    taxid = GetLeft(dr("rfin"), 11)
                    currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

                    With currRecipientVm
                        .EntityName2 = GetLeft(dr("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = GetLeft(dr("raddress1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("raddress2"), 41)
                        .EntityAddress.City = GetLeft(dr("rcity"), 41)
                        .EntityAddress.CountryCode = GetLeft(dr("CountryCode"), 3)
                        If GetLeft(dr("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("rstate"), 4)
                            .EntityAddress.PostalCode = GetLeft(dr("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("Province"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("PostalCode"), 16)
                        End If
                        .Phone.Number = GetLeft(dr("rphone"), 16)

                        .TaxId = GetLeft(dr("rfin"), 12)
                        .PersonNameLast = GetLeft(dr("LastName"), 41)
                        .PersonNameFirst = GetLeft(dr("rname1"), 41)
                        .PersonNameMiddle = GetLeft(dr("MiddleName"), 2)
                        .PersonNameSuffix = GetLeft(dr("Suffix"), 4)

                        ' The lookup key here is the same text assigned to Description, sent
                        ' without trimming.
                        Name = taxid & " " & GetLeft(dr("rname1"), 41) & " " & GetLeft(dr("LastName"), 41) & " " & GetLeft(dr("CompanyName"), 41)
                        .Description = Name

                    End With

                    Dim hasRecipient As DataTable
                    Dim [paramArray](2) As SqlClient.SqlParameter

                    [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    [paramArray](1) = New SqlClient.SqlParameter("@Number", Name)
                    ' A match under this filer updates that recipient; otherwise the
                    ' encrypted-tax-id lookup and UpdateRecipient below take over.
                    hasRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", [paramArray]).Tables(0)

                    If hasRecipient.Rows.Count > 0 Then

                        DtImportedExcel.Rows(i)("Error") = hasRecipient.Rows(0)(0)


                        currRecipientVm.Id = CInt(hasRecipient.Rows(0)(0))
                        currRecipientVm.BusinessEntityId = CInt(hasRecipient.Rows(0)(1))
                        currRecipientVm.Update()
                    Else
                        Dim paramArray1(5) As SqlClient.SqlParameter


                        paramArray1(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxid))
                        paramArray1(1) = New SqlClient.SqlParameter("@FirstName", GetLeft(dr("rname1"), 41))
                        paramArray1(2) = New SqlClient.SqlParameter("@LastName", GetLeft(dr("LastName"), 41))
                        paramArray1(3) = New SqlClient.SqlParameter("@CompanyName", GetLeft(dr("CompanyName"), 41))
                        paramArray1(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim hasRecipientEntityId As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", paramArray1)
                        If hasRecipientEntityId.Tables(0).Rows.Count > 0 Then

                            Dim paramArray2(2) As SqlClient.SqlParameter

                            paramArray2(0) = New SqlClient.SqlParameter("@RecipientEntityId", hasRecipientEntityId.Tables(0).Rows(0)(0))
                            paramArray2(1) = New SqlClient.SqlParameter("@FullName", Name)
                            Dim newRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramArray2)

                            DtImportedExcel.Rows(i)("Error") = newRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = CInt(newRecipient.Tables(0).Rows(0)(0))
                            currRecipientVm.BusinessEntityId = CInt(hasRecipientEntityId.Tables(0).Rows(0)(0))

                        End If
                        currRecipientVm.Update()

                    End If
                End If
                i += 1
            Next dr
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim Msg As String = ex.Message
            Dim Caption As String = "Save Recipient Records"
            Dim Style As MyMsg.FlagType = MyMsg.FlagType.Ok + MyMsg.FlagType.MsgBox
            Dim defaultBtn As MyMsg.DefaultButton = MyMsg.DefaultButton.Button_1

            StringUtil.RetVar = MyMsg.xMsgBox(Msg, Caption, Style, defaultBtn, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            formErrors(Caption) = Msg
        End Try
        ' With no exception, the function returns Nothing.
        If formErrors.Count > 0 Then Return formErrors

    End Function

    ''' <summary>
    ''' Always reports success without doing any work.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return string.Empty
    End Function


    ''' <summary>
    ''' For each row whose key matches an existing recipient, Error is replaced with that
    ''' recipient's id. Other rows get 0, which UpdateTaxForm skips.
    ''' </summary>
    Public Overrides Sub PrepareData()
        ' Recomputes the recipient id for every remaining row, whatever its current status, so
        ' UpdateTaxForm gets either an id or "0" in each Error cell.
        Try
            Dim taxid As String = String.Empty
            Dim rname1 As String = String.Empty
            Dim LastName As String = String.Empty
            Dim CompanyName As String = String.Empty
            Dim Name As String = String.Empty

            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1

                ' The key here starts with the encrypted tax id, followed by the first name, last
                ' name and company, joined by spaces and trimmed.
                taxid = DataEncryption.Encrypt(DtImportedExcel.Rows(i)("rfin").ToString)
                rname1 = DtImportedExcel.Rows(i)("rname1").ToString
                LastName = DtImportedExcel.Rows(i)("LastName").ToString
                CompanyName = DtImportedExcel.Rows(i)("CompanyName").ToString

                Name = taxid + " " + rname1 + " " + LastName + " " + CompanyName
                Name = Name.Trim
                Dim hasRecipient As DataTable
                Dim [paramArray](2) As SqlClient.SqlParameter
                [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                [paramArray](1) = New SqlClient.SqlParameter("@Number", Name)
                hasRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", [paramArray]).Tables(0)
                If hasRecipient.Rows.Count > 0 Then

                    DtImportedExcel.Rows(i)("Error") = hasRecipient.Rows(0)(0)
                Else
                    ' "0" is written as text; UpdateTaxForm converts it with CInt and skips the
                    ' row.
                    DtImportedExcel.Rows(i)("Error") = "0"
                End If
            Next



        Catch ex As Exception
            ' An exception stops the loop, so rows after the failing one keep their earlier Error
            ' value.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Saves one 1099-B form per row whose Error holds a nonzero recipient id, using the
    ''' SaveForm1099B procedure. It returns Nothing in every case.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim RecipientId As Integer = 0

        Try
            Dim ClientId As String
            Dim sql As String

            For Each dr In DtImportedExcel.Rows
                ' Error must contain an integer by this point, as PrepareData leaves it. Text that
                ' CInt cannot convert throws and ends the loop in the catch.
                RecipientId = CInt(Trim((dr("Error")).ToString()))
                If RecipientId = 0 Then Continue For

                ' Finds the recipient's highest existing ClientId numerically by sorting on length
                ' first. For "9" and "10", length puts "10" first, so the next form gets 11; a
                ' plain string sort would have picked "9".
                ClientId = (From form In _Context.IrsFormData1099b
                          Where form.RecipientId = RecipientId
                          Order By form.ClientId.Length Descending, form.ClientId Descending
                          Take 1
                          Select formClientId = form.ClientId).FirstOrDefault()

                ' A recipient with no forms yet starts at ClientId 1. The integer result is stored
                ' back into the string variable.
                If String.IsNullOrWhiteSpace(ClientId) Then
                    ClientId = 1
                Else
                    ClientId = CInt(ClientId) + 1
                End If

                Dim errs As String() = dr.ToString.Split("|")
                ' The array has 44 slots and filling starts at 1, so slot 0 is left empty.
                Dim SqlParamArray(43) As SqlClient.SqlParameter
                SqlParamArray(1) = New SqlClient.SqlParameter("@AccountNumber", GetLeft(dr("raccountno"), 20))
                SqlParamArray(2) = New SqlClient.SqlParameter("@CUSIP", GetLeft(dr("cusip"), 20))
                ' An empty flag is sent as "False"; any other value is sent uppercased, as
                ' ValidateExcelData left it.
                SqlParamArray(3) = New SqlClient.SqlParameter("@IsFATCA", GetLeft(If(UCase(dr("rfatca").ToString()) = "", "False", UCase(dr("rfatca").ToString())), 5))
                SqlParamArray(4) = New SqlClient.SqlParameter("@IsSecondTaxIdNoted", GetLeft(If(UCase(dr("r2notice").ToString()) = "", "False", UCase(dr("r2notice").ToString())), 5))
                SqlParamArray(5) = New SqlClient.SqlParameter("@PropertyDescription", GetLeft(dr("f1a"), 40))
                SqlParamArray(6) = New SqlClient.SqlParameter("@DateAcquired", GetDateTimeStr(dr("f1b_date").ToString))
                SqlParamArray(7) = New SqlClient.SqlParameter("@DateSold", GetDateTimeStr(dr("f1c_date").ToString))
                SqlParamArray(8) = New SqlClient.SqlParameter("@AmtProceeds", GetLeft(dr("f1d"), 14))
                SqlParamArray(9) = New SqlClient.SqlParameter("@AmtCost", GetLeft(dr("f1e"), 14))
                SqlParamArray(10) = New SqlClient.SqlParameter("@AmtMarketDiscount", GetLeft(dr("f1f"), 14))
                SqlParamArray(11) = New SqlClient.SqlParameter("@AmtWashSales", GetLeft(dr("f1g"), 14))
                SqlParamArray(12) = New SqlClient.SqlParameter("@IsShortTerm", GetLeft(If(UCase(dr("f2a_bit").ToString()) = "", "False", UCase(dr("f2a_bit").ToString())), 5))
                SqlParamArray(13) = New SqlClient.SqlParameter("@IsLongTerm", GetLeft(If(UCase(dr("f2b_bit").ToString()) = "", "False", UCase(dr("f2b_bit").ToString())), 5))
                SqlParamArray(14) = New SqlClient.SqlParameter("@IsOrdinary", GetLeft(If(UCase(dr("f2c_bit").ToString()) = "", "False", UCase(dr("f2c_bit").ToString())), 5))
                SqlParamArray(15) = New SqlClient.SqlParameter("@IsIrsReported", GetLeft(If(UCase(dr("f3_bit").ToString()) = "", "False", UCase(dr("f3_bit").ToString())), 5))
                SqlParamArray(16) = New SqlClient.SqlParameter("@AmtFederalTax", GetLeft(dr("f4"), 14))
                SqlParamArray(17) = New SqlClient.SqlParameter("@IsNoncovered", GetLeft(If(UCase(dr("f5_bit").ToString()) = "", "False", UCase(dr("f5_bit").ToString())), 5))
                SqlParamArray(18) = New SqlClient.SqlParameter("@IsGrossProceeds", GetLeft(If(UCase(dr("f6a_bit").ToString()) = "", "False", UCase(dr("f6a_bit").ToString())), 5))
                SqlParamArray(19) = New SqlClient.SqlParameter("@IsNetProceeds", GetLeft(If(UCase(dr("f6b_bit").ToString()) = "", "False", UCase(dr("f6b_bit").ToString())), 5))
                SqlParamArray(20) = New SqlClient.SqlParameter("@IsLossNotAllowed", GetLeft(If(UCase(dr("f7_bit").ToString()) = "", "False", UCase(dr("f7_bit").ToString())), 5))
                SqlParamArray(21) = New SqlClient.SqlParameter("@AmtCurrentClosedContract", GetLeft(dr("f8"), 14))
                SqlParamArray(22) = New SqlClient.SqlParameter("@AmtPriorOpenContract", GetLeft(dr("f9"), 14))
                SqlParamArray(23) = New SqlClient.SqlParameter("@AmtCurrentOpenContract", GetLeft(dr("f10"), 14))
                SqlParamArray(24) = New SqlClient.SqlParameter("@AmtAggregateProfit", GetLeft(dr("f11"), 14))
                SqlParamArray(25) = New SqlClient.SqlParameter("@IsCollectibles", GetLeft(If(UCase(dr("f12_bit").ToString()) = "", "False", UCase(dr("f12_bit").ToString())), 5))
                SqlParamArray(26) = New SqlClient.SqlParameter("@AmtBartering", GetLeft(dr("f13"), 14))
                SqlParamArray(27) = New SqlClient.SqlParameter("@State1", GetLeft(dr("f14a").ToString(), 2))
                SqlParamArray(28) = New SqlClient.SqlParameter("@State2", GetLeft(dr("f14b").ToString(), 2))
                SqlParamArray(29) = New SqlClient.SqlParameter("@StateIdNo1", GetLeft(dr("f15a"), 15))
                SqlParamArray(30) = New SqlClient.SqlParameter("@StateIdNo2", GetLeft(dr("f15b"), 15))
                SqlParamArray(31) = New SqlClient.SqlParameter("@StateTaxWithheld1", GetLeft(dr("f16a"), 14))
                SqlParamArray(32) = New SqlClient.SqlParameter("@StateTaxWithheld2", GetLeft(dr("f16b"), 14))
                SqlParamArray(33) = New SqlClient.SqlParameter("@IsEFIle", "False")
                SqlParamArray(34) = New SqlClient.SqlParameter("@IsCorrected", "False")
                ' The tax year comes from the software year, not from the TaxYear column stamped
                ' during validation.
                SqlParamArray(35) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                SqlParamArray(36) = New SqlClient.SqlParameter("@IsFinished", "True")
                SqlParamArray(37) = New SqlClient.SqlParameter("@ClientId", ClientId)
                SqlParamArray(38) = New SqlClient.SqlParameter("@RecipientId", CType(Trim((dr("Error")).ToString()), Integer))
                SqlParamArray(39) = New SqlClient.SqlParameter("@IsVoid", "False")
                SqlParamArray(40) = New SqlClient.SqlParameter("@IsPrinted", "False")
                ' The code is the first character of f8949, uppercased.
                SqlParamArray(41) = New SqlClient.SqlParameter("@FORM8949Code", GetLeft(dr("f8949"), 1).ToUpper)

                ' The description is picked from the trimmed, uppercased first character: A, B, D,
                ' E and X each have fixed text and an empty code gets an empty description.
                Select Case GetLeft(dr("f8949"), 1).Trim.ToUpper
                    Case "A"
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "A short-term transaction for which the cost or other basis is being reported to the IRS. Use this code to report a transaction that the recipient will report on Schedule D, line 1a or on Form 8949 with Box A checked with totals being carried to Schedule D, line 1b.")

                    Case "B"
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "A short-term transaction for which the cost or other basis is not being reported to the IRS. Use this code to report a transaction that the recipient will report on Form 8949 with Box B checked with totals being carried to Schedule D, line 2.")

                    Case "D"
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "A long-term transaction for which the cost or other basis is being reported to the IRS. Use this code to report a transaction that the recipient will report on Schedule D, line 8a or on Form 8949 with Box D checked with totals being carried to Schedule D, line 8b.")

                    Case "E"
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "A long-term transaction for which the cost or other basis is not being reported to the IRS. Use this code to report a transaction that the recipient will report on Form 8949 with Box E checked with totals being carried to Schedule D, line 9.")

                    Case "X"
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "Use this code to report a transaction if you cannot determine whether the recipient should check Box B or Box E on Form 8949 because the holding period is unknown.")

                    Case ""
                        SqlParamArray(42) = New SqlClient.SqlParameter("@FORM8949CodeDescription", "")
                    ' Any other letter falls through, leaving slot 42 empty.
                    Case Else

                End Select

                SqlParamArray(43) = New SqlClient.SqlParameter("@IsEdit", "False")


                sql = "SaveForm1099B"
                ' Each form is saved on its own call, so an exception partway leaves the forms
                ' before it saved and skips the rest.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, sql, SqlParamArray)

            Next
        Catch ex As Exception

            Dim Msg As String = ex.Message
            Dim Caption As String = "Save Tax Data"
            Dim Style As MyMsg.FlagType = MyMsg.FlagType.Ok + MyMsg.FlagType.MsgBox
            Dim defaultBtn As MyMsg.DefaultButton = MyMsg.DefaultButton.Button_1

            StringUtil.RetVar = MyMsg.xMsgBox(Msg, Caption, Style, defaultBtn, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try
    End Function

    ''' <summary>
    ''' Copies the raw row text into a new recipient view model and an IrsForm1099BVM, then returns
    ''' the validator's messages, keyed "…|column,column".
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim currRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        currRecipientVm.TaxId = drImportedExcel("rfin").ToString
        currRecipientVm.PersonNameFirst = drImportedExcel("rname1").ToString
        currRecipientVm.PersonNameMiddle = drImportedExcel("MiddleName").ToString
        currRecipientVm.PersonNameLast = drImportedExcel("LastName").ToString
        currRecipientVm.PersonNameSuffix = drImportedExcel("Suffix").ToString
        currRecipientVm.Phone.Number = drImportedExcel("rphone").ToString
        ' A fresh AddressInfo replaces whatever address the new view model started with before the
        ' fields are filled.
        currRecipientVm.EntityAddress = New AddressInfo()
        currRecipientVm.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString
        currRecipientVm.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString
        currRecipientVm.EntityAddress.City = drImportedExcel("rcity").ToString

        currRecipientVm.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString
        currRecipientVm.EntityName2 = drImportedExcel("CompanyName").ToString
        If UCase(currRecipientVm.EntityAddress.CountryCode) = "US" Then
            currRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString
            currRecipientVm.EntityAddress.PostalCode = drImportedExcel("rzip").ToString
        Else
            currRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString
            currRecipientVm.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString
        End If


        ' The form view model is built around the recipient, so the validator sees recipient and
        ' form fields together.
        Dim irsFORM1099BVm As New IrsForm1099BVM(currRecipientVm)
        irsFORM1099BVm.FORM8949Code = drImportedExcel("f8949").ToString
        irsFORM1099BVm.AccountNumber = drImportedExcel("raccountno").ToString
        irsFORM1099BVm.PropertyDescription = GetLeft(drImportedExcel("f1a").ToString(), 41)
        irsFORM1099BVm.CUSIP = drImportedExcel("cusip").ToString
        irsFORM1099BVm.DateAcquired = GetDateTimeStr(drImportedExcel("f1b_date").ToString)
        irsFORM1099BVm.DateSold = GetDateTimeStr(drImportedExcel("f1c_date").ToString)
        irsFORM1099BVm.AmtProceeds = GetLeft(drImportedExcel("f1d").ToString(), 14)
        irsFORM1099BVm.AmtCost = GetLeft(drImportedExcel("f1e").ToString(), 14)
        irsFORM1099BVm.AmtMarketDiscount = GetLeft(drImportedExcel("f1f").ToString(), 14)
        irsFORM1099BVm.AmtWashSales = GetLeft(drImportedExcel("f1g").ToString(), 14)

        irsFORM1099BVm.AmtFederalTax = GetLeft(drImportedExcel("f4").ToString(), 14)

        irsFORM1099BVm.AmtCurrentClosedContract = GetLeft(drImportedExcel("f8").ToString(), 14)
        irsFORM1099BVm.AmtPriorOpenContract = GetLeft(drImportedExcel("f9").ToString(), 14)
        irsFORM1099BVm.AmtCurrentOpenContract = GetLeft(drImportedExcel("f10").ToString(), 14)
        irsFORM1099BVm.AmtAggregateProfit = GetLeft(drImportedExcel("f11").ToString(), 14)
        irsFORM1099BVm.AmtBartering = GetLeft(drImportedExcel("f13").ToString(), 14)

        irsFORM1099BVm.State1 = drImportedExcel("f14a").ToString
        irsFORM1099BVm.State2 = drImportedExcel("f14b").ToString
        irsFORM1099BVm.StateIdNo1 = GetLeft(drImportedExcel("f15a").ToString(), 16)
        irsFORM1099BVm.StateIdNo2 = GetLeft(drImportedExcel("f15b").ToString(), 16)
        irsFORM1099BVm.StateTaxWithheld1 = GetLeft(drImportedExcel("f16a").ToString(), 14)
        irsFORM1099BVm.StateTaxWithheld2 = GetLeft(drImportedExcel("f16b").ToString(), 14)

        ' Boolean.Parse throws unless BooleanCheck yields text such as "True" or "False". That
        ' exception ends ValidateExcelData for all remaining rows.
        irsFORM1099BVm.IsSecondTaxIdNoted = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("r2notice").ToString.ToUpper()))
        ' "F3_bit" finds the "f3_bit" column, since DataRow lookup by name ignores case.
        irsFORM1099BVm.IsIrsReported = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("F3_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsLongTerm = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f2b_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsOrdinary = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f2c_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsShortTerm = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f2a_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsNoncovered = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f5_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsLossNotAllowed = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f7_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsGrossProceeds = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f6a_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsNetProceeds = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f6b_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsCollectibles = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f12_bit").ToString.ToUpper()))
        irsFORM1099BVm.IsFATCA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("rfatca").ToString.ToUpper()))
        ' The validator's dictionary is returned as-is; ValidateExcelData maps it onto the row's
        ' Error text.
        Dim formValidator As New _1099BValidator
        Return formValidator.ValidImport(irsFORM1099BVm)
    End Function

    ''' <summary>
    ''' Turns a cell's date text into a short date string. Empty input gives an empty string, and
    ''' unparseable text comes back unchanged.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        Dim ldtDate As Date
        Dim lintdtDate As Integer
        If Not String.IsNullOrEmpty(dtStr) Then
            ' A numeric cell is treated as an OLE Automation serial date. For example, "43101.75"
            ' is truncated to 43101, so the time of day is dropped.
            If IsNumeric(dtStr) Then
                ' The integer goes through a string on its way into FromOADate, and the resulting
                ' Date is converted to a string on return.
                lintdtDate = Convert.ToInt32(Fix(CDbl(dtStr)))
                Return (Date.FromOADate(lintdtDate.ToString("d")))
            End If
            ' Non-numeric text is parsed with the current culture and then reformatted as a
            ' culture short date ("d").
            If Date.TryParse(dtStr, ldtDate) Then
                Return ldtDate.ToString("d")
            End If
            Return dtStr
        Else
            Return String.Empty

        End If
    End Function
End Class
