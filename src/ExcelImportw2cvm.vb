' Imports corrected W-2 (W-2c) rows from a spreadsheet template into the current filer's
' recipients and forms. GetExcelData copies the workbook into a Temp folder beside the application
' and accepts it only if its Title property holds the software tax year. It then reads the W2C
' sheet range through the ACE OLE DB provider into DtImportedExcel and adds bookkeeping columns.
' ValidateExcelData normalizes country and yes/no columns and writes validator findings into the
' Error column, which GetImportErrorData and SaveToErrorExcel copy into DtError and the
' ErrorExcels table. Error then carries state between the later steps, and UpdateTaxForm reads it:
' DeleteExcelErrorData marks rows "1" or "2", Modify or Update store recipient ids, and
' PrepareData stores an id or "0".
Imports System.Data.OleDb
Imports System.IO
Imports LanraNix.TaxSoftware.ViewModel.FormsVm
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports System.Data.Entity
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Enums

Public Class ExcelImportw2cvm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Passed as the host to every RecipientVM built in Modify, Update and ValidateFields, so it
    ''' should be set before those run.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes Object and converts it with CType, so a value that is not a MdiHostVM
    ''' throws InvalidCastException at assignment, while Nothing stores Nothing.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Used three ways: as the sheet name in the OLE DB range query, in the "choose a template"
    ''' message, and as the FileType written onto every imported row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Added to the requested record count to find the last sheet row to read, and also bounds the
    ''' loop in RemoveImportInstructionRows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    Protected Property StartCell As String
    Protected Property EndCell As String

    Public Shared Property Message As String
    ''' <summary>
    ''' ValidateFields copies the filer's IsTaxIdSsn here as text and reads it back with
    ''' Boolean.Parse, so it only works while that value converts to "True" or "False".
    ''' </summary>
    Public Property IsTaxId As String

    ''' <summary>
    ''' EndCell is not set here; GetExcelData builds it for each import from the record count the
    ''' user asks for.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        ' Must match the worksheet tab name in the template, since it becomes the "W2C$" part of
        ' the OLE DB table reference.
        NameOfExcelWorksheet = "W2C"
        CountOfInstructionRows = 1
        FirstRow = "A1:CK1"
        StartCell = "A1"

    End Sub

    ''' <summary>
    ''' Left empty; the sheet settings this class relies on are assigned in the constructor instead.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub



    ''' <summary>
    ''' Returns an empty string on success or a message for the user, and hands the loaded rows back
    ''' through excelDataTable. Only an OleDbException is caught at this level, so other failures,
    ''' such as the file copy below, reach the caller as exceptions.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim tempPath = "Temp"
            ' Builds "<application folder>\Temp\". The Temp folder must already exist for the copy
            ' to succeed.
            Dim strFilePATH2 As String = My.Application.Info.DirectoryPath & "\" & tempPath & "\"
            ' The rest of the method reads this copy rather than the user's file. The copy is
            ' deleted only on the success path near the end.
            FileCopy(excelFileLocation, strFilePATH2 & "excel.xlsx")

            strFilePATH2 = String.Concat(strFilePATH2, "excel.xlsx")
            Dim title As String
            Dim ss As SpreadsheetDocument
            Try
                ' The second argument False opens the package read-only. A file that is not a
                ' valid Open XML package throws, and that exception is turned into the "not a
                ' correct file" message.
                ss = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(strFilePATH2, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' The template is recognized by its Title document property, which must exist and
            ' contain the software tax year. Any other workbook is rejected before the OLE DB
            ' query runs.
            title = ss.PackageProperties.Title
            If title Is Nothing Then
                ss.Close()
                Return "Please get the template and try again."
            Else
                ' The package is closed on both branches before the OLE DB provider opens the same
                ' copy.
                ss.Close()
                ' The check is a plain substring test: any title that contains the tax year digits
                ' anywhere passes.
                If Not title.ToString().Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    Return "Please get the template and try again."
                End If
            End If
            EndCell = "CK"
            ' The end row covers the header row plus the requested data rows. For example, 50
            ' requested records plus 1 instruction row gives "CK51", so the range A1:CK51 holds
            ' one header row and 50 data rows.
            EndCell &= CStr(CountOfRecordsRequested + CountOfInstructionRows)
            ' HDR=YES makes the first row of the range the column names, which is why every later
            ' step reads cells by names such as "CORR_SSN". The connection is never opened here;
            ' the adapter's Fill opens and closes it.
            Dim objConn As OleDbConnection = New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & strFilePATH2 & ";Extended Properties=""Excel 12.0;HDR=YES;""")
            ' No connection has been opened yet when this check runs, so returning here leaves
            ' nothing open.
            If CountOfRecordsRequested = 0 Then
                Return "Please enter the total number of records that you want to import."
            End If
            ' With the constructor's settings and 50 records, this produces SELECT * FROM
            ' [W2C$A1:CK51].
            Dim sql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell.ToString(), EndCell.ToString())
            Try
                Dim da As OleDbDataAdapter
                da = New OleDbDataAdapter(sql, objConn)
                ' Clear removes rows but keeps columns, so columns added during an earlier import
                ' on this instance are still present when Fill adds the new rows.
                DtImportedExcel.Clear()
                ' This catch handles every exception, OleDbException included, so a failure while
                ' reading the sheet always gives the template message and never reaches the outer
                ' OleDbException handler.
                da.Fill(DtImportedExcel)

            Catch ex As Exception
                Return "Please choose a " & NameOfExcelWorksheet & " template."
            End Try
            ' A range with a header row but no data below it fills zero rows.
            If DtImportedExcel.Rows.Count = 0 Then
                Return "This Excel file is not a corrrect file."
            End If
            ' The messages these three calls can return only cover a missing table, which cannot
            ' happen after a successful Fill, so their results are not read.
            RemoveImportInstructionRows()
            CreateImportDataTableFields()
            CreateImportDataErrors()
            excelDataTable = DeleteExtraNum(DtImportedExcel)
            ' Deletes the Temp copy. The early returns above leave it in place, and the next
            ' import copies over the same path.
            FileSystem.Kill(strFilePATH2)

        Catch objException As OleDbException
            If objException.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", objException.Message)
            End If

        End Try
        ' An empty string tells the caller that the data loaded.
        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns the country Code for a code from lkupCountries. With no match, FirstOrDefault
    ''' returns Nothing and ToString on it throws. An unknown code and a database error
    ''' therefore both give an empty string.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            ' The query selects the matched Code itself, so a found code comes back as stored in
            ' lkupCountries, and the sheet's text is only used for the lookup.
            Return (From form In _Context.lkupCountries
                    Where form.Code = CountryCode
                    Select form.Code).FirstOrDefault().ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String
        ' Guards against a table with fewer rows than the instruction rows it is asked to drop.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else
            ' The loop runs from CountOfInstructionRows - 2 down to 0. With the constructor's
            ' value of 1 that is -1 down to 0, so no row is removed; the template's first row has
            ' already become the column names through HDR=YES.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Adds the bookkeeping columns the later steps write. FilerId is typed Integer and the others
    ''' are strings, so flags such as IsPrinted hold the text "True" or "False".
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            ' The presence of "Error" stands in for all nine columns. A second import on the same
            ' instance keeps the columns from the first, so the whole block is skipped rather than
            ' throwing on duplicate names.
            If Not DtImportedExcel.Columns.Contains("Error") Then
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "COUNTRYCODE", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Shapes DtError with the columns GetImportErrorData copies and SaveToErrorExcel reads back.
    ''' The null check looks at DtImportedExcel, not DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            ' As in CreateImportDataTableFields, the "Error" column marks that the whole set was
            ' already added. FilerId is a string here, though it is an Integer in the import
            ' table.
            If Not DtError.Columns.Contains("Error") Then
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "CORR_SSN", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "CITY", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "STATE", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "ZIP", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
                DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            End If
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Deletes every IrsFormDataw2c form of the current filer through a stored procedure. A
    ''' failure reaches the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            ' VB array bounds give the upper index, so this declares three slots, of which only
            ' indexes 0 and 1 are set. The same pattern appears in every parameter array below.
            Dim sqlParams = New SqlParameter(2) {}
            sqlParams(0) = New SqlParameter("@FormTable", "IrsFormDataw2c")
            sqlParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Validates every loaded row in place and leaves its findings in the Error column. A failure
    ''' anywhere is shown in a message box and returned as text. The success path ends without a
    ''' Return and so returns Nothing.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            ' This local shadows the shared Message property and only holds each flag value as
            ' upper-case text before it is normalized.
            Dim Message As String = String.Empty

            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The builder is reset and seeded with "Error |" for each row. GetImportErrorData
                ' later selects rows whose Error text starts with "Error".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")


                ' A blank country code defaults to "US", which makes ValidateFields and Modify
                ' read STATE and ZIP rather than PROVINCE and POSTALCODE. A non-blank code is
                ' kept when GetCountry finds it, or replaced with an empty string when the
                ' code is not found.
                If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString() = "" Then
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i)("COUNTRYCODE").ToString)
                End If

                ' Upper-casing first lets BooleanCheck see one spelling of each yes/no value.
                ' ValidateFields normalizes the same six columns again, plus CORR_NAME.
                Message = DtImportedExcel.Rows(i)("PRE_STAT_EMP").ToString().ToUpper()
                DtImportedExcel.Rows(i)("PRE_STAT_EMP") = BooleanCheck(Message)


                Message = DtImportedExcel.Rows(i)("PRE_RET_PLAN").ToString().ToUpper()
                DtImportedExcel.Rows(i)("PRE_RET_PLAN") = BooleanCheck(Message)

                Message = DtImportedExcel.Rows(i)("PRE_SICKPAY").ToString().ToUpper()
                DtImportedExcel.Rows(i)("PRE_SICKPAY") = BooleanCheck(Message)

                Message = DtImportedExcel.Rows(i)("CORR_STAT_EMP").ToString().ToUpper()
                DtImportedExcel.Rows(i)("CORR_STAT_EMP") = BooleanCheck(Message)

                Message = DtImportedExcel.Rows(i)("CORR_RET_PLAN").ToString().ToUpper()
                DtImportedExcel.Rows(i)("CORR_RET_PLAN") = BooleanCheck(Message)

                Message = DtImportedExcel.Rows(i)("CORR_SICKPAY").ToString().ToUpper()
                DtImportedExcel.Rows(i)("CORR_SICKPAY") = BooleanCheck(Message)


                ' ValidateFields also writes parsed Boolean values back into the flag columns of
                ' this row, so those cells change before the findings are applied.
                Dim Result = ValidateFields(DtImportedExcel.Rows(i))
                For Each item In Result

                    ' The text after the first "|" of each key lists column names separated by
                    ' commas. For example, a key "X|FIRSTNAME,LASTNAME" gives the list FIRSTNAME
                    ' and LASTNAME. A key without "|" throws IndexOutOfRangeException, which ends
                    ' validation in the handler below.
                    Dim lista As String() = item.Key.Split(New Char() {"|"c})(1).Split(","c)
                    For Each it In lista
                        ' A finding is recorded only for names that are real columns, and it is
                        ' appended once per matching name. A finding that lists two existing
                        ' columns therefore appears twice, for example "Error |msg|msg|".
                        If DtImportedExcel.Columns.Contains(it) Then
                            StrValidationResult = item.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is written only when at least one finding matches a column, so
                            ' a row with no findings keeps an empty Error cell.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' Empty first and last names with no findings mark a blank sheet row. The
                ' placeholder values are never used, because every "Blank" row is removed right
                ' after the loop.
                If DtImportedExcel.Rows(i)("FIRSTNAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(i)("LASTNAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(i)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("CORR_SSN") = "Blank"
                    DtImportedExcel.Rows(i)("FIRSTNAME") = "Name_Missing"

                End If

            Next
            Thread.Sleep(100)

            ' Walking backward keeps the indexes of rows not yet visited stable while RemoveAt
            ' shifts the later ones up.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' Fills the bookkeeping columns on every remaining row, including rows with findings.
            ' Modify and Update act only on rows whose ClientId is "1", which every row gets here.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i)("IsCorrected") = "False"
                DtImportedExcel.Rows(i)("IsPrinted") = "False"
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = "False"
                DtImportedExcel.Rows(i)("IsFinished") = "True"
                DtImportedExcel.Rows(i)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next


            ' The sort applies only to DefaultView. DtImportedExcel.Rows keeps its order, and
            ' every later loop in this class indexes Rows directly.
            DtImportedExcel.DefaultView.Sort = "CORR_SSN, ClientId ASC"

            Thread.Sleep(100)
            Thread.Sleep(100)
        Catch ex As Exception
            Dim FlagType = MyMsg.FlagType.eOkOnly + MyMsg.FlagType.eExclamation
            Dim DefaultButton = MyMsg.DefaultButton.Button1
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", FlagType, DefaultButton, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' The failure text is returned after the user has seen it in the message box.
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Collects the rows that have findings into DtError and hands that same table object back
    ''' through excelErrorTable. It relies on ValidateExcelData having run first.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clear drops only the rows of the previous run; the columns made by
            ' CreateImportDataErrors stay.
            DtError.Clear()
            Dim ErrorImportWarning As String
            Dim drError As DataRow = DtError.NewRow()

            For i = 0 To DtImportedExcel.Rows.Count - 1
                ErrorImportWarning = String.Empty
                ErrorImportWarning = DtImportedExcel.Rows(i)("Error").ToString()
                ' At this stage Error is either empty or starts with "Error |". A non-empty value
                ' shorter than five characters would make Substring throw, ending the loop in the
                ' handler with DtError only partly filled.
                If ErrorImportWarning.Length > 0 AndAlso ErrorImportWarning.Substring(0, 5) = "Error" Then

                    drError = DtError.NewRow()
                    drError("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    drError("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                    drError("CORR_SSN") = DtImportedExcel.Rows(i)("CORR_SSN").ToString()
                    drError("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                    drError("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString()
                    drError("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString()
                    drError("CITY") = DtImportedExcel.Rows(i)("CITY").ToString()
                    drError("STATE") = DtImportedExcel.Rows(i)("STATE").ToString()
                    drError("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString()
                    drError("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                    drError("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                    ' Each error row keeps the sheet's identifying and address fields, so the user
                    ' can find the row in the sheet.
                    DtError.Rows.Add(drError)
                End If

            Next
            ' The caller gets a reference to DtError, so a later DtError.Clear also empties the
            ' table the caller holds.
            excelErrorTable = DtError
            Thread.Sleep(100)
        Catch ex As Exception
            Dim FlagType = MyMsg.FlagType.eOkOnly + MyMsg.FlagType.eExclamation
            Dim DefaultButton = MyMsg.DefaultButton.Button1
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", FlagType, DefaultButton, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        ' Returns an empty string even when the loop failed; the failure is reported only through
        ' the message box.
        Return String.Empty
    End Function
    ''' <summary>
    ''' Keeps only the rows without findings and marks each one "1". Rows whose lookup key already
    ''' matches a recipient of this filer are then re-marked "2", and Modify and Update skip those
    ''' rows.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        ' Backward removal keeps unvisited indexes valid. After this loop every remaining row has
        ' an empty Error.
        For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For i = 0 To DtImportedExcel.Rows.Count - 1

            ' "1" is the marker Modify and Update require, together with ClientId "1".
            DtImportedExcel.Rows(i)("Error") = "1"

        Next

        Dim tax_id As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim Combo As String = String.Empty
        Dim MI As String = String.Empty

        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1

                tax_id = DtImportedExcel.Rows(i)("CORR_SSN").ToString()
                firstName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                lastName = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                ' MI is never assigned, so the key is "taxid first last" plus a trailing space,
                ' which Trim removes. For example, tax id "111-11-1111" with names Ann and Lee
                ' gives "111-11-1111 Ann Lee".
                Dim Number As String = tax_id + " " + firstName + " " + lastName + " " + MI
                Number = Number.Trim()
                Dim sqlParams0 = New SqlParameter(2) {}
                sqlParams0(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams0(1) = New SqlParameter("@Number", Number)
                Dim dsData = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams0)
                If dsData.Tables(0).Rows.Count > 0 Then
                    ' A match sets "2", so Modify and Update leave this row alone. Rows without a
                    ' match stay at "1".
                    DtImportedExcel.Rows(i)("Error") = "2"
                End If

            Next
        Catch ex As Exception
            ' A database failure stops the loop, so later rows keep "1" and are not checked.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the filer's stored error list with the rows now in DtError. The removal and its
    ''' SaveChanges run before the Try, so a failure there reaches the caller.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)

        _Context.SaveChanges()
        Try

            Dim iRowTotalCount As Integer = DtError.Rows.Count - 1
            Dim iRowCount As Integer = 0
            Dim errorExcel As ErrorExcel
            ' Rows are read from last to first, and RecordCountPerFiler counts 1, 2, 3 along that
            ' walk. With three error rows, index 2 gets 1 and index 0 gets 3.
            For i = iRowTotalCount To 0 Step -1
                iRowCount = iRowCount + 1
                errorExcel = New ErrorExcel()

                ' The filer id is stored as text in ErrorExcel.
                errorExcel.FilerId = CurrFilerVm.Id.ToString()
                errorExcel.RecordCountPerFiler = iRowCount
                errorExcel.TaxId = DtError.Rows(i)("CORR_SSN").ToString()
                errorExcel.FirstName = DtError.Rows(i)("FIRSTNAME").ToString()
                errorExcel.LastName = DtError.Rows(i)("LASTNAME").ToString()
                errorExcel.Address1 = DtError.Rows(i)("ADDRESS1").ToString()
                errorExcel.Address2 = DtError.Rows(i)("ADDRESS2").ToString()
                errorExcel.City = DtError.Rows(i)("CITY").ToString()
                errorExcel.State = DtError.Rows(i)("STATE").ToString()
                errorExcel.Zip = DtError.Rows(i)("ZIP").ToString()
                errorExcel.FileType = DtError.Rows(i)("FileType").ToString()
                errorExcel.ValidationError = DtError.Rows(i)("Error").ToString()
                _Context.ErrorExcels.Add(errorExcel)

                ' Saving inside the loop writes each error row as soon as it is added. A failure
                ' partway leaves the earlier rows saved and shows the message.
                If _Context.ChangeTracker.HasChanges() Then
                    _Context.SaveChanges()
                End If

            Next
            Thread.Sleep(100)
        Catch objException As Exception
            MsgBox(objException.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Creates or updates a recipient for each row marked "1" by DeleteExcelErrorData. Where an id
    ''' is found, the row's Error column holds that id afterwards. Update repeats the same steps, so
    ''' a change to the field mapping here needs the same change there.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim ErrorImportWarning As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim ErrorImportError As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            Dim tax_id As String = String.Empty
            Dim Combo As String = String.Empty
            Dim iRow As Integer = 0
            For Each drImportedExcel As Object In DtImportedExcel.Rows
                Dim vars() As String = drImportedExcel.ToString().Split(New Char() {"|"c})
                ' The row is typed Object, so these reads and comparisons are late-bound; a cell
                ' holding "1" compares equal to the string "1". Rows marked "2" or with any other
                ' value are skipped.
                If drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1" Then
                    iRow = 0
                    ' The tax id part of the recipient's lookup key is taken with length 11, while
                    ' the TaxId property below uses 12.
                    tax_id = GetLeft(drImportedExcel("CORR_SSN"), 11)
                    Dim objVmRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With objVmRecipient
                        .EntityAddress.AddressLine1 = GetLeft(drImportedExcel("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(drImportedExcel("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(drImportedExcel("CITY"), 41)
                        .EntityAddress.CountryCode = GetLeft(drImportedExcel("COUNTRYCODE"), 2)
                        ' The country column picks the source of state and postal code, as in
                        ' ValidateFields. "us" is matched in any case, and ValidateExcelData has
                        ' already turned a blank country into "US".
                        If GetLeft(drImportedExcel("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(drImportedExcel("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(drImportedExcel("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(drImportedExcel("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(drImportedExcel("POSTALCODE"), 16)
                        End If
                        .TaxId = GetLeft(drImportedExcel("CORR_SSN"), 12)
                        .PersonNameLast = GetLeft(drImportedExcel("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(drImportedExcel("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(drImportedExcel("MI"), 2)
                        ' Description gets the key without trimming. The copy built next is
                        ' trimmed and then used for the lookup, so both hold the same words.
                        Combo = tax_id + " " + GetLeft(drImportedExcel("FIRSTNAME"), 41) + " " + GetLeft(drImportedExcel("LASTNAME"), 41)
                        .Description = Combo
                    End With

                    Combo = tax_id + " " + GetLeft(drImportedExcel("FIRSTNAME"), 41) + " " + GetLeft(drImportedExcel("LASTNAME"), 41)
                    Combo = Combo.Trim()
                    Dim sqlParams0 = New SqlParameter(2) {}
                    sqlParams0(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams0(1) = New SqlParameter("@Number", Combo)
                    ' The stored procedure's first column is read as the recipient id and the
                    ' second as its business entity id.
                    Dim dtRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams0).Tables(0)
                    If dtRecipient.Rows.Count > 0 Then
                        ' Error now holds the recipient id. PrepareData later looks the id up
                        ' again and overwrites this value.
                        drImportedExcel("Error") = dtRecipient.Rows(0)(0)
                        objVmRecipient.Id = dtRecipient.Rows(0)(0)
                        objVmRecipient.BusinessEntityId = dtRecipient.Rows(0)(1)
                        objVmRecipient.Update()

                    Else
                        Dim sqlParams = New SqlParameter(5) {}
                        ' When the key finds no recipient, the entity is searched by the encrypted
                        ' tax id with the names. If no entity matches either, Error stays "1" and
                        ' Update still runs on the new view model.
                        sqlParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(tax_id))
                        sqlParams(1) = New SqlParameter("@FirstName", GetLeft(drImportedExcel("FIRSTNAME"), 41))
                        ' DataTable column lookups are case-insensitive when no exact match
                        ' exists, so "LastName" reaches the LASTNAME column.
                        sqlParams(2) = New SqlParameter("@LastName", GetLeft(drImportedExcel("LastName"), 41))
                        sqlParams(3) = New SqlParameter("@CompanyName", "")
                        sqlParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams)

                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams2 = New SqlParameter(2) {}
                            sqlParams2(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams2(1) = New SqlParameter("@FullName", Combo)
                            ' UpdateRecipient gives back the recipient id in its first cell. That
                            ' id goes to Error and to the view model, while the entity id comes
                            ' from the earlier lookup.
                            Dim dsUpdated As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams2)
                            drImportedExcel("Error") = dsUpdated.Tables(0).Rows(0)(0)
                            objVmRecipient.Id = dsUpdated.Tables(0).Rows(0)(0)
                            objVmRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)
                        End If
                        objVmRecipient.Update()
                    End If
                    iRow = iRow + 1
                End If
            Next

            ' Saves any pending _Context changes once, after all rows are processed.
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch objException As Exception
            Dim FlagType = MyMsg.FlagType.eOkOnly + MyMsg.FlagType.eExclamation
            Dim DefaultButton = MyMsg.DefaultButton.Button1
            ' A failure stops processing. Rows handled before it keep their recipient ids in
            ' Error, and later rows keep "1".
            StringUtil.RetVar = MyMsg.xMsgBox(objException.Message, "Save Recipient Records", FlagType, DefaultButton, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        ' Nothing ever adds entries to this dictionary, so the method ends without a Return and
        ' gives back Nothing.
        If ErrorImportWarning.Count > 0 Then
            Return ErrorImportWarning
        End If
    End Function

    ''' <summary>
    ''' Runs the same per-row recipient step as Modify over the same rows marked "1". The one
    ''' difference is that the lookup key is trimmed once after the With block instead of being
    ''' rebuilt, which gives the same text.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim ErrorImportWarning As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim ErrorImportError As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try
            Dim tax_id As String = String.Empty
            Dim Combo As String = String.Empty
            Dim iRow As Integer = 0
            For Each drImportedExcel As Object In DtImportedExcel.Rows
                Dim vars() As String = drImportedExcel.ToString().Split(New Char() {"|"c})
                If drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1" Then
                    iRow = 0
                    ' As in Modify, the key uses 11 characters of CORR_SSN and the TaxId property
                    ' gets 12.
                    tax_id = GetLeft(drImportedExcel("CORR_SSN"), 11)
                    Dim objVmRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With objVmRecipient
                        .EntityAddress.AddressLine1 = GetLeft(drImportedExcel("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(drImportedExcel("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(drImportedExcel("CITY"), 41)
                        .EntityAddress.CountryCode = GetLeft(drImportedExcel("COUNTRYCODE"), 2)
                        ' The country picks STATE and ZIP for "us" in any case, and PROVINCE and
                        ' POSTALCODE otherwise.
                        If GetLeft(drImportedExcel("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(drImportedExcel("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(drImportedExcel("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = GetLeft(drImportedExcel("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(drImportedExcel("POSTALCODE"), 16)
                        End If
                        .TaxId = GetLeft(drImportedExcel("CORR_SSN"), 12)
                        .PersonNameLast = GetLeft(drImportedExcel("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(drImportedExcel("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(drImportedExcel("MI"), 2)
                        Combo = tax_id + " " + GetLeft(drImportedExcel("FIRSTNAME"), 41) + " " + GetLeft(drImportedExcel("LASTNAME"), 41)
                        .Description = Combo
                    End With
                    ' The trimmed key is what GetRecipientIdByFilerAndNo matches. Description
                    ' already holds the untrimmed version.
                    Combo = Combo.Trim()
                    Dim sqlParams0 = New SqlParameter(2) {}
                    sqlParams0(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams0(1) = New SqlParameter("@Number", Combo)
                    Dim dsData = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams0)
                    Dim dtRecipient = dsData.Tables(0)
                    If dtRecipient.Rows.Count > 0 Then
                        ' A match stores the recipient id in Error and updates the existing
                        ' recipient.
                        drImportedExcel("Error") = dtRecipient.Rows(0)(0)
                        objVmRecipient.Id = dtRecipient.Rows(0)(0)
                        objVmRecipient.BusinessEntityId = dtRecipient.Rows(0)(1)
                        objVmRecipient.Update()

                    Else
                        Dim sqlParams = New SqlParameter(5) {}
                        ' The tax id is encrypted before this lookup, but the key used above holds
                        ' it in plain text.
                        sqlParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(tax_id))
                        sqlParams(1) = New SqlParameter("@FirstName", GetLeft(drImportedExcel("FIRSTNAME"), 41))
                        sqlParams(2) = New SqlParameter("@LastName", GetLeft(drImportedExcel("LastName"), 41))
                        sqlParams(3) = New SqlParameter("@CompanyName", "")
                        sqlParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams)

                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams2 = New SqlParameter(2) {}
                            sqlParams2(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams2(1) = New SqlParameter("@FullName", Combo)
                            Dim dsUpdated As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams2)
                            ' The recipient id returned by UpdateRecipient replaces the "1" marker
                            ' in Error.
                            drImportedExcel("Error") = dsUpdated.Tables(0).Rows(0)(0)
                            objVmRecipient.Id = dsUpdated.Tables(0).Rows(0)(0)
                            objVmRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)
                        End If
                        objVmRecipient.Update()
                    End If
                    iRow = iRow + 1
                End If
            Next

            ' One save after the loop covers any pending _Context changes.
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch objException As Exception
            Dim FlagType = MyMsg.FlagType.eOkOnly + MyMsg.FlagType.eExclamation
            Dim DefaultButton = MyMsg.DefaultButton.Button1
            StringUtil.RetVar = MyMsg.xMsgBox(objException.Message, "Save Recipient Records", FlagType, DefaultButton, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If ErrorImportWarning.Count > 0 Then
            Return ErrorImportWarning
        End If
    End Function

    ''' <summary>
    ''' Writes nothing. Forms are created by UpdateTaxForm through its stored procedure.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrWhiteSpace(dtStr) Then
            If IsNumeric(dtStr) Then
                Return Date.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim temp As DateTime
                If DateTime.TryParse(dtStr, temp) Then
                    Return temp.ToString("d")
                Else
                    Return DateTime.Parse("2020-1-1")
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function


    ''' <summary>
    ''' For each row whose "encrypted taxid first last" matches an existing recipient of this filer,
    ''' stores the recipient id in Error. Rows without a match get 0, which UpdateTaxForm skips.
    ''' </summary>
    Public Overrides Sub PrepareData()
        ' Runs after the recipients exist. Every row is looked up again, whatever its Error held
        ' before.
        Try
            Dim tax_id As String
            Dim firstName As String
            Dim lastName As String

            For i = 0 To DtImportedExcel.Rows.Count - 1

                ' Unlike DeleteExcelErrorData and Modify, this key carries the encrypted tax id.
                tax_id = DataEncryption.Encrypt(DtImportedExcel(i)("CORR_SSN").ToString())
                firstName = DtImportedExcel(i)("FIRSTNAME").ToString()
                lastName = DtImportedExcel(i)("LASTNAME").ToString()
                Dim Number As String = tax_id + " " + firstName + " " + lastName
                Number = Number.Trim()
                Dim sqlParams0 = New SqlParameter(2) {}
                sqlParams0(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams0(1) = New SqlParameter("@Number", Number)

                Dim dtFilers = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams0).Tables(0)
                If dtFilers.Rows.Count > 0 Then
                    DtImportedExcel(i)("Error") = dtFilers.Rows(0)(0)

                Else
                    ' Stored as text, so UpdateTaxForm can parse it to 0.
                    DtImportedExcel(i)("Error") = "0"
                End If
            Next

        Catch objException As Exception
            ' A failure ends the loop, so rows not yet reached keep whatever Error value earlier
            ' steps left, and UpdateTaxForm will parse that value.
            MsgBox(objException.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Creates one form per row through the CreateFormW2C stored procedure, using the recipient id
    ''' that PrepareData left in Error. Any failure, including a non-numeric Error value, ends the
    ''' whole loop in the handler, so rows after it get no form.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim ResultDateTime As String = String.Empty
        Dim strReceivedagreeValue As String = String.Empty

        Try


            For Each drExcelTable As Object In DtImportedExcel.Rows
                ResultDateTime = String.Empty

                Dim recipientIdText = Trim(drExcelTable("Error").ToString())
                ' Integer.Parse throws FormatException for text such as "Error |...", so this step
                ' depends on PrepareData having replaced every Error value with an id or "0".
                Dim recId As Integer = Integer.Parse(recipientIdText)
                If recId = 0 Then Continue For

                ' Forms are numbered per recipient. With no form yet the new ClientId is 1;
                ' otherwise it is the ClientId of the recipient's newest form plus 1.
                Dim strNewClientId As String = (From form In _Context.IrsFormDataW2c
                                                Where form.RecipientId = recId
                                                Order By form.Id Descending
                                                Take 1
                                                Select lastClientId = form.ClientId).FirstOrDefault

                ' strNewClientId is a String, so 1 and the incremented Integer are stored as their
                ' text. For example, a newest ClientId of "3" becomes "4", and a non-numeric
                ' stored ClientId throws here.
                If String.IsNullOrWhiteSpace(strNewClientId) Then
                    strNewClientId = 1
                Else
                    strNewClientId = Integer.Parse(strNewClientId) + 1
                End If

                Dim vars() As String = drExcelTable.ToString().Split(New Char() {"|"c})

                ' 108 slots, indexed 0 to 107, filled out of order. Slots 40 to 46, 89 and 91 to
                ' 94 are never assigned and stay Nothing.
                Dim sqlParams = New SqlParameter(107) {}
                sqlParams(0) = New SqlParameter("@IsEFIle", "False")

                ' The recipient id is parsed from Error a second time for its parameter.
                sqlParams(86) = New SqlParameter("@RecipientId", CInt(Trim(drExcelTable("Error").ToString())))
                ' Every yes/no parameter sends "False" for an empty cell and the upper-cased text
                ' otherwise, limited to 5 by GetLeft. A cell that ValidateFields set to True is
                ' sent as "TRUE".
                sqlParams(1) = New SqlParameter("@IsCorrectedNameOrSSN", GetLeft(If(UCase(drExcelTable("CORR_NAME").ToString()) = String.Empty, "False", UCase(drExcelTable("CORR_NAME").ToString())), 5))
                sqlParams(2) = New SqlParameter("@ReportedSSN", GetLeft(drExcelTable("INCORR_SSN"), 11))
                sqlParams(3) = New SqlParameter("@ReportedName", GetLeft(drExcelTable("INCORR_NAME"), 39))

                sqlParams(4) = New SqlParameter("@WagesReported", GetLeft(drExcelTable("PRE_BOX1"), 14))
                sqlParams(5) = New SqlParameter("@WagesCorrect", GetLeft(drExcelTable("CORR_BOX1"), 14))
                sqlParams(6) = New SqlParameter("@FederalTaxReported", GetLeft(drExcelTable("PRE_BOX2"), 14))
                sqlParams(7) = New SqlParameter("@FederalTaxCorrect", GetLeft(drExcelTable("CORR_BOX2"), 14))
                ' CorrectedYear is taken from outside the row and is not read from the sheet.
                sqlParams(8) = New SqlParameter("@YearCorrected", CorrectedYear)
                sqlParams(9) = New SqlParameter("@SSwagesReported", GetLeft(drExcelTable("PRE_BOX3"), 14))
                sqlParams(10) = New SqlParameter("@SSwagesCorrect", GetLeft(drExcelTable("CORR_BOX3"), 14))
                sqlParams(11) = New SqlParameter("@SStaxReported", GetLeft(drExcelTable("PRE_BOX4"), 14))
                sqlParams(12) = New SqlParameter("@SStaxCorrect", GetLeft(drExcelTable("CORR_BOX4"), 14))
                sqlParams(13) = New SqlParameter("@MedicareWagesReported", GetLeft(drExcelTable("PRE_BOX5"), 14))
                sqlParams(14) = New SqlParameter("@MedicareWagesCorrect", GetLeft(drExcelTable("CORR_BOX5"), 14))
                sqlParams(15) = New SqlParameter("@MedicareTaxReported", GetLeft(drExcelTable("PRE_BOX6"), 14))
                sqlParams(16) = New SqlParameter("@MedicareTaxCorrect", GetLeft(drExcelTable("CORR_BOX6"), 14))
                sqlParams(17) = New SqlParameter("@SStipsReported", GetLeft(drExcelTable("PRE_BOX7"), 14))
                sqlParams(18) = New SqlParameter("@SStipsCorrect", GetLeft(drExcelTable("CORR_BOX7"), 14))
                sqlParams(19) = New SqlParameter("@AllocatedTipsReported", GetLeft(drExcelTable("PRE_BOX8"), 14))
                sqlParams(20) = New SqlParameter("@AllocatedTipsCorrect", GetLeft(drExcelTable("CORR_BOX8"), 14))

                sqlParams(21) = New SqlParameter("@DependentCareReported", GetLeft(drExcelTable("PRE_BOX10"), 14))
                sqlParams(22) = New SqlParameter("@DependentCareCorrect", GetLeft(drExcelTable("CORR_BOX10"), 14))
                sqlParams(23) = New SqlParameter("@NonqualifiedPlansReported", GetLeft(drExcelTable("PRE_BOX11"), 14))
                sqlParams(24) = New SqlParameter("@NonqualifiedPlansCorrect", GetLeft(drExcelTable("CORR_BOX11"), 14))

                ' The box 12 code A pair sits in slots 95 and 96, while codes B to D use 25 to 30.
                ' Codes are upper-cased before being sent.
                sqlParams(95) = New SqlParameter("@ReportedCodeA", GetLeft(drExcelTable("PRE_CODE12A"), 2).ToUpper())
                sqlParams(96) = New SqlParameter("@CorrectCodeA", GetLeft(drExcelTable("CORR_CODE12A"), 2).ToUpper())
                sqlParams(25) = New SqlParameter("@ReportedCodeB", GetLeft(drExcelTable("PRE_CODE12B"), 2).ToUpper())
                sqlParams(26) = New SqlParameter("@CorrectCodeB", GetLeft(drExcelTable("CORR_CODE12B"), 2).ToUpper())
                sqlParams(27) = New SqlParameter("@ReportedCodeC", GetLeft(drExcelTable("PRE_CODE12C"), 2).ToUpper())
                sqlParams(28) = New SqlParameter("@CorrectCodeC", GetLeft(drExcelTable("CORR_CODE12C"), 2).ToUpper())
                sqlParams(29) = New SqlParameter("@ReportedCodeD", GetLeft(drExcelTable("PRE_CODE12D"), 2).ToUpper())
                sqlParams(30) = New SqlParameter("@CorrectCodeD", GetLeft(drExcelTable("CORR_CODE12D"), 2).ToUpper())

                sqlParams(31) = New SqlParameter("@ReportedAmtA", GetLeft(drExcelTable("PRE_AMT12A"), 14))
                sqlParams(32) = New SqlParameter("@CorrectAmtA", GetLeft(drExcelTable("CORR_AMT12A"), 14))
                sqlParams(33) = New SqlParameter("@ReportedAmtB", GetLeft(drExcelTable("PRE_AMT12B"), 14))
                sqlParams(34) = New SqlParameter("@CorrectAmtB", GetLeft(drExcelTable("CORR_AMT12B"), 14))
                sqlParams(35) = New SqlParameter("@ReportedAmtC", GetLeft(drExcelTable("PRE_AMT12C"), 14))
                sqlParams(36) = New SqlParameter("@CorrectAmtC", GetLeft(drExcelTable("CORR_AMT12C"), 14))
                sqlParams(37) = New SqlParameter("@ReportedAmtD", GetLeft(drExcelTable("PRE_AMT12D"), 14))
                sqlParams(38) = New SqlParameter("@CorrectAmtD", GetLeft(drExcelTable("CORR_AMT12D"), 14))

                ' These six flag columns were rewritten by ValidateFields with parsed Boolean
                ' values, which is why they hold True or False text at this point.
                sqlParams(47) = New SqlParameter("@IsStatutoryEmployeeReported", GetLeft(If(UCase(drExcelTable("PRE_STAT_EMP").ToString()) = String.Empty, "False", UCase(drExcelTable("PRE_STAT_EMP").ToString())), 5))
                sqlParams(48) = New SqlParameter("@IsStatutoryEmployeeCorrect", GetLeft(If(UCase(drExcelTable("CORR_STAT_EMP").ToString()) = String.Empty, "False", UCase(drExcelTable("CORR_STAT_EMP").ToString())), 5))
                sqlParams(49) = New SqlParameter("@IsRetirementPlanReported", GetLeft(If(UCase(drExcelTable("PRE_RET_PLAN").ToString()) = String.Empty, "False", UCase(drExcelTable("PRE_RET_PLAN").ToString())), 5))
                sqlParams(50) = New SqlParameter("@IsRetirementPlanCorrect", GetLeft(If(UCase(drExcelTable("CORR_RET_PLAN").ToString()) = String.Empty, "False", UCase(drExcelTable("CORR_RET_PLAN").ToString())), 5))
                sqlParams(51) = New SqlParameter("@IsThirdPartySickPayReported", GetLeft(If(UCase(drExcelTable("PRE_SICKPAY").ToString()) = String.Empty, "False", UCase(drExcelTable("PRE_SICKPAY").ToString())), 5))
                sqlParams(52) = New SqlParameter("@IsThirdPartySickPayCorrect", GetLeft(If(UCase(drExcelTable("CORR_SICKPAY").ToString()) = String.Empty, "False", UCase(drExcelTable("CORR_SICKPAY").ToString())), 5))
                sqlParams(53) = New SqlParameter("@OtherLine1Reported", GetLeft(drExcelTable("PRE_BOX14_1"), 14))
                sqlParams(54) = New SqlParameter("@OtherLine1Correct", GetLeft(drExcelTable("CORR_BOX14_1"), 14))
                sqlParams(55) = New SqlParameter("@OtherLine2Reported", GetLeft(drExcelTable("PRE_BOX14_2"), 14))
                sqlParams(56) = New SqlParameter("@OtherLine2Correct", GetLeft(drExcelTable("CORR_BOX14_2"), 14))
                sqlParams(57) = New SqlParameter("@OtherLine3Reported", GetLeft(drExcelTable("PRE_BOX14_3"), 14))
                sqlParams(58) = New SqlParameter("@OtherLine3Correct", GetLeft(drExcelTable("CORR_BOX14_3"), 14))

                ' State and locality values use lengths 2, 20 and 7, the same set ValidateFields
                ' passes as 3, 21 and 8.
                sqlParams(59) = New SqlParameter("@StateCode1Reported", GetLeft(drExcelTable("PRE_STATE1"), 2))
                sqlParams(60) = New SqlParameter("@StateCode1Correct", GetLeft(drExcelTable("CORR_STATE1"), 2))
                sqlParams(61) = New SqlParameter("@StateId1Reported", GetLeft(drExcelTable("PRE_ST_ID1"), 20))
                sqlParams(62) = New SqlParameter("@StateId1Correct", GetLeft(drExcelTable("CORR_ST_ID1"), 20))
                sqlParams(63) = New SqlParameter("@AmtStateWages1Reported", GetLeft(drExcelTable("PRE_ST_WAGE1"), 14))
                sqlParams(64) = New SqlParameter("@AmtStateWages1Correct", GetLeft(drExcelTable("CORR_ST_WAGE1"), 14))
                sqlParams(65) = New SqlParameter("@AmtStateTax1Reported", GetLeft(drExcelTable("PRE_ST_TAX1"), 14))
                sqlParams(66) = New SqlParameter("@AmtStateTax1Correct", GetLeft(drExcelTable("CORR_ST_TAX1"), 14))
                sqlParams(67) = New SqlParameter("@AmtLocalWages1Reported", GetLeft(drExcelTable("PRE_LC_WAGE1"), 14))
                sqlParams(68) = New SqlParameter("@AmtLocalWages1Correct", GetLeft(drExcelTable("CORR_LC_WAGE1"), 14))
                sqlParams(69) = New SqlParameter("@AmtLocalTax1Reported", GetLeft(drExcelTable("PRE_LC_TAX1"), 14))
                sqlParams(70) = New SqlParameter("@AmtLocalTax1Correct", GetLeft(drExcelTable("CORR_LC_TAX1"), 14))
                sqlParams(71) = New SqlParameter("@LocalityName1Reported", GetLeft(drExcelTable("PRE_LC_NAME1"), 7))
                sqlParams(72) = New SqlParameter("@LocalityName1Correct", GetLeft(drExcelTable("CORR_LC_NAME1"), 7))

                sqlParams(73) = New SqlParameter("@StateCode2Reported", GetLeft(drExcelTable("PRE_STATE2"), 2))
                sqlParams(74) = New SqlParameter("@StateCode2Correct", GetLeft(drExcelTable("CORR_STATE2"), 2))
                sqlParams(75) = New SqlParameter("@StateId2Reported", GetLeft(drExcelTable("PRE_ST_ID2"), 20))
                sqlParams(76) = New SqlParameter("@StateId2Correct", GetLeft(drExcelTable("CORR_ST_ID2"), 20))
                sqlParams(77) = New SqlParameter("@AmtStateWages2Reported", GetLeft(drExcelTable("PRE_ST_WAGE2"), 14))
                sqlParams(78) = New SqlParameter("@AmtStateWages2Correct", GetLeft(drExcelTable("CORR_ST_WAGE2"), 14))
                sqlParams(79) = New SqlParameter("@AmtStateTax2Reported", GetLeft(drExcelTable("PRE_ST_TAX2"), 14))
                sqlParams(80) = New SqlParameter("@AmtStateTax2Correct", GetLeft(drExcelTable("CORR_ST_TAX2"), 14))
                sqlParams(81) = New SqlParameter("@AmtLocalWages2Reported", GetLeft(drExcelTable("PRE_LC_WAGE2"), 14))
                sqlParams(82) = New SqlParameter("@AmtLocalWages2Correct", GetLeft(drExcelTable("CORR_LC_WAGE2"), 14))
                sqlParams(83) = New SqlParameter("@AmtLocalTax2Reported", GetLeft(drExcelTable("PRE_LC_TAX2"), 14))
                ' This is the only parameter of the second local block placed outside slots 73 to
                ' 85; it fills slot 39.
                sqlParams(39) = New SqlParameter("@AmtLocalTax2Correct", GetLeft(drExcelTable("CORR_LC_TAX2"), 14))
                sqlParams(84) = New SqlParameter("@LocalityName2Reported", GetLeft(drExcelTable("PRE_LC_NAME2"), 7))
                sqlParams(85) = New SqlParameter("@LocalityName2Correct", GetLeft(drExcelTable("CORR_LC_NAME2"), 7))

                ' The corrected-name and address parameters are all sent empty. The recipient's
                ' name and address are kept on the recipient by Modify or Update.
                sqlParams(97) = New SqlParameter("@Corr_SSN", String.Empty)
                sqlParams(98) = New SqlParameter("@Corr_FirstName", String.Empty)
                sqlParams(99) = New SqlParameter("@Corr_MI", String.Empty)
                sqlParams(100) = New SqlParameter("@Corr_LastName", String.Empty)
                sqlParams(101) = New SqlParameter("@Corr_Suffix", String.Empty)
                sqlParams(102) = New SqlParameter("@Address1", String.Empty)
                sqlParams(103) = New SqlParameter("@Address2", String.Empty)
                sqlParams(104) = New SqlParameter("@AddressCity", String.Empty)
                sqlParams(105) = New SqlParameter("@AddressStateOrProvince", String.Empty)
                sqlParams(106) = New SqlParameter("@AddressCountryCode", String.Empty)
                sqlParams(107) = New SqlParameter("@AddressPostalCode", String.Empty)

                ' The stored form gets fixed status values: finished, not printed, and not e-filed
                ' (slot 0).
                sqlParams(87) = New SqlParameter("@IsFinished", "True")
                sqlParams(88) = New SqlParameter("@ClientId", strNewClientId)
                sqlParams(90) = New SqlParameter("@IsPrinted", "False")

                ' One call per row, so forms for rows before a failing row have already been sent
                ' when the handler runs.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "CreateFormW2C", sqlParams)
            Next
        Catch objException As Exception
            MsgBox(objException.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds a recipient view model and a W2C form view model from one row and returns the
    ''' validator's findings, keyed as ValidateExcelData parses them. It also writes parsed Boolean
    ''' values back into the seven flag columns of the row.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim objFeinAddressVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        IsTaxId = CurrFilerVm.IsTaxIdSsn
        ' ParentFilerVm is created when missing so that the filer's tax id kind can be set on it
        ' before validation.
        If objFeinAddressVm.ParentFilerVm Is Nothing Then
            objFeinAddressVm.ParentFilerVm = New FilerVm()
        End If
        ' Boolean.Parse accepts only "True" or "False" in any case; any other filer value throws,
        ' and the exception lands in ValidateExcelData's handler.
        objFeinAddressVm.ParentFilerVm.IsTaxIdSsn = Boolean.Parse(IsTaxId)
        objFeinAddressVm.TaxId = drImportedExcel("CORR_SSN").ToString()
        objFeinAddressVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
        objFeinAddressVm.PersonNameMiddle = drImportedExcel("MI").ToString()
        objFeinAddressVm.PersonNameLast = drImportedExcel("LASTNAME").ToString()
        ' A new AddressInfo is filled from the row, so only values from this row reach the
        ' validator.
        objFeinAddressVm.EntityAddress = New AddressInfo()
        objFeinAddressVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
        objFeinAddressVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
        objFeinAddressVm.EntityAddress.City = drImportedExcel("CITY").ToString()
        objFeinAddressVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
        ' The same choice as in Modify: "US" reads STATE and ZIP, and any other code reads
        ' PROVINCE and POSTALCODE.
        If UCase(objFeinAddressVm.EntityAddress.CountryCode) = "US" Then
            objFeinAddressVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            objFeinAddressVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
        Else
            objFeinAddressVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            objFeinAddressVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        End If

        Dim objVmW2C As New IrsFormW2CVM(objFeinAddressVm)


        ' Boolean.Parse throws FormatException unless ExcelUtil.BooleanCheck returns "True" or
        ' "False" text. CORR_NAME is normalized only here, while the other six flags were also run
        ' through BooleanCheck in ValidateExcelData.
        drImportedExcel("CORR_NAME") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("CORR_NAME").ToString().ToUpper()))
        objVmW2C.IsCorrectedNameOrSSN = drImportedExcel("CORR_NAME")

        drImportedExcel("PRE_STAT_EMP") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PRE_STAT_EMP").ToString().ToUpper()))
        objVmW2C.IsStatutoryEmployeeReported = drImportedExcel("PRE_STAT_EMP")

        drImportedExcel("PRE_RET_PLAN") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PRE_RET_PLAN").ToString().ToUpper()))
        objVmW2C.IsRetirementPlanReported = drImportedExcel("PRE_RET_PLAN")

        drImportedExcel("PRE_SICKPAY") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PRE_SICKPAY").ToString().ToUpper()))
        objVmW2C.IsThirdPartySickPayReported = drImportedExcel("PRE_SICKPAY")

        drImportedExcel("CORR_STAT_EMP") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("CORR_STAT_EMP").ToString().ToUpper()))
        objVmW2C.IsStatutoryEmployeeCorrect = drImportedExcel("CORR_STAT_EMP")

        drImportedExcel("CORR_RET_PLAN") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("CORR_RET_PLAN").ToString().ToUpper()))
        objVmW2C.IsRetirementPlanCorrect = drImportedExcel("CORR_RET_PLAN")

        drImportedExcel("CORR_SICKPAY") = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("CORR_SICKPAY").ToString().ToUpper()))
        objVmW2C.IsThirdPartySickPayCorrect = drImportedExcel("CORR_SICKPAY")

        ' Validation uses the same CorrectedYear that UpdateTaxForm sends.
        objVmW2C.YearCorrected = CorrectedYear
        ' For most columns the length given here is one more than UpdateTaxForm uses when
        ' saving. Examples are 12 against 11 for INCORR_SSN and 3 against 2 for box 12 codes.
        ' Amounts are saved at the 14 characters given here.
        objVmW2C.ReportedSSN = GetLeft(drImportedExcel("INCORR_SSN"), 12)
        objVmW2C.ReportedName = GetLeft(drImportedExcel("INCORR_NAME"), 40)

        objVmW2C.WagesReported = GetLeft(drImportedExcel("PRE_BOX1"), 14)
        objVmW2C.WagesCorrect = GetLeft(drImportedExcel("CORR_BOX1"), 14)
        objVmW2C.FederalTaxReported = GetLeft(drImportedExcel("PRE_BOX2"), 14)
        objVmW2C.FederalTaxCorrect = GetLeft(drImportedExcel("CORR_BOX2"), 14)

        objVmW2C.SSwagesReported = GetLeft(drImportedExcel("PRE_BOX3"), 14)
        objVmW2C.SSwagesCorrect = GetLeft(drImportedExcel("CORR_BOX3"), 14)
        objVmW2C.SStaxReported = GetLeft(drImportedExcel("PRE_BOX4"), 14)
        objVmW2C.SStaxCorrect = GetLeft(drImportedExcel("CORR_BOX4"), 14)
        objVmW2C.MedicareWagesReported = GetLeft(drImportedExcel("PRE_BOX5"), 14)
        objVmW2C.MedicareWagesCorrect = GetLeft(drImportedExcel("CORR_BOX5"), 14)
        objVmW2C.MedicareTaxReported = GetLeft(drImportedExcel("PRE_BOX6"), 14)
        objVmW2C.MedicareTaxCorrect = GetLeft(drImportedExcel("CORR_BOX6"), 14)
        objVmW2C.SStipsReported = GetLeft(drImportedExcel("PRE_BOX7"), 14)
        objVmW2C.SStipsCorrect = GetLeft(drImportedExcel("CORR_BOX7"), 14)
        objVmW2C.AllocatedTipsReported = GetLeft(drImportedExcel("PRE_BOX8"), 14)
        objVmW2C.AllocatedTipsCorrect = GetLeft(drImportedExcel("CORR_BOX8"), 14)



        objVmW2C.DependentCareReported = GetLeft(drImportedExcel("PRE_BOX10"), 14)
        objVmW2C.DependentCareCorrect = GetLeft(drImportedExcel("CORR_BOX10"), 14)
        objVmW2C.NonqualifiedPlansReported = GetLeft(drImportedExcel("PRE_BOX11"), 14)
        objVmW2C.NonqualifiedPlansCorrect = GetLeft(drImportedExcel("CORR_BOX11"), 14)
        objVmW2C.ReportedCodeA = GetLeft(drImportedExcel("PRE_CODE12A"), 3)
        objVmW2C.CorrectCodeA = GetLeft(drImportedExcel("CORR_CODE12A"), 3)
        objVmW2C.ReportedCodeB = GetLeft(drImportedExcel("PRE_CODE12B"), 3)
        objVmW2C.CorrectCodeB = GetLeft(drImportedExcel("CORR_CODE12B"), 3)
        objVmW2C.ReportedCodeC = GetLeft(drImportedExcel("PRE_CODE12C"), 3)
        objVmW2C.CorrectCodeC = GetLeft(drImportedExcel("CORR_CODE12C"), 3)
        objVmW2C.ReportedCodeD = GetLeft(drImportedExcel("PRE_CODE12D"), 3)
        objVmW2C.CorrectCodeD = GetLeft(drImportedExcel("CORR_CODE12D"), 3)
        objVmW2C.ReportedAmtA = GetLeft(drImportedExcel("PRE_AMT12A"), 14)
        objVmW2C.CorrectAmtA = GetLeft(drImportedExcel("CORR_AMT12A"), 14)
        objVmW2C.ReportedAmtB = GetLeft(drImportedExcel("PRE_AMT12B"), 14)
        objVmW2C.CorrectAmtB = GetLeft(drImportedExcel("CORR_AMT12B"), 14)
        objVmW2C.ReportedAmtC = GetLeft(drImportedExcel("PRE_AMT12C"), 14)
        objVmW2C.CorrectAmtC = GetLeft(drImportedExcel("CORR_AMT12C"), 14)
        objVmW2C.ReportedAmtD = GetLeft(drImportedExcel("PRE_AMT12D"), 14)
        objVmW2C.CorrectAmtD = GetLeft(drImportedExcel("CORR_AMT12D"), 14)
        objVmW2C.OtherLine1Reported = GetLeft(drImportedExcel("PRE_BOX14_1"), 15)
        objVmW2C.OtherLine1Correct = GetLeft(drImportedExcel("CORR_BOX14_1"), 15)
        objVmW2C.OtherLine2Reported = GetLeft(drImportedExcel("PRE_BOX14_2"), 15)
        objVmW2C.OtherLine2Correct = GetLeft(drImportedExcel("CORR_BOX14_2"), 15)
        objVmW2C.OtherLine3Reported = GetLeft(drImportedExcel("PRE_BOX14_3"), 15)
        objVmW2C.OtherLine3Correct = GetLeft(drImportedExcel("CORR_BOX14_3"), 15)

        objVmW2C.StateCode1Reported = GetLeft(drImportedExcel("PRE_STATE1"), 3)
        objVmW2C.StateCode1Correct = GetLeft(drImportedExcel("CORR_STATE1"), 3)
        objVmW2C.StateId1Reported = GetLeft(drImportedExcel("PRE_ST_ID1"), 21)
        objVmW2C.StateId1Correct = GetLeft(drImportedExcel("CORR_ST_ID1"), 21)
        objVmW2C.AmtStateWages1Reported = GetLeft(drImportedExcel("PRE_ST_WAGE1"), 14)
        objVmW2C.AmtStateWages1Correct = GetLeft(drImportedExcel("CORR_ST_WAGE1"), 14)
        objVmW2C.AmtStateTax1Reported = GetLeft(drImportedExcel("PRE_ST_TAX1"), 14)
        objVmW2C.AmtStateTax1Correct = GetLeft(drImportedExcel("CORR_ST_TAX1"), 14)
        objVmW2C.AmtLocalWages1Reported = GetLeft(drImportedExcel("PRE_LC_WAGE1"), 14)
        objVmW2C.AmtLocalWages1Correct = GetLeft(drImportedExcel("CORR_LC_WAGE1"), 14)
        objVmW2C.AmtLocalTax1Reported = GetLeft(drImportedExcel("PRE_LC_TAX1"), 14)
        objVmW2C.AmtLocalTax1Correct = GetLeft(drImportedExcel("CORR_LC_TAX1"), 14)
        objVmW2C.LocalityName1Reported = GetLeft(drImportedExcel("PRE_LC_NAME1"), 8)
        objVmW2C.LocalityName1Correct = GetLeft(drImportedExcel("CORR_LC_NAME1"), 8)

        ' The second state block passes 14 for the code, id and locality name fields, where the
        ' first block passes 3, 21 and 8.
        objVmW2C.StateCode2Reported = GetLeft(drImportedExcel("PRE_STATE2"), 14)
        objVmW2C.StateCode2Correct = GetLeft(drImportedExcel("CORR_STATE2"), 14)
        objVmW2C.StateId2Reported = GetLeft(drImportedExcel("PRE_ST_ID2"), 14)
        objVmW2C.StateId2Correct = GetLeft(drImportedExcel("CORR_ST_ID2"), 14)
        objVmW2C.AmtStateWages2Reported = GetLeft(drImportedExcel("PRE_ST_WAGE2"), 14)
        objVmW2C.AmtStateWages2Correct = GetLeft(drImportedExcel("CORR_ST_WAGE2"), 14)
        objVmW2C.AmtStateTax2Reported = GetLeft(drImportedExcel("PRE_ST_TAX2"), 14)
        objVmW2C.AmtStateTax2Correct = GetLeft(drImportedExcel("CORR_ST_TAX2"), 14)
        objVmW2C.AmtLocalWages2Reported = GetLeft(drImportedExcel("PRE_LC_WAGE2"), 14)
        objVmW2C.AmtLocalWages2Correct = GetLeft(drImportedExcel("CORR_LC_WAGE2"), 14)
        objVmW2C.AmtLocalTax2Reported = GetLeft(drImportedExcel("PRE_LC_TAX2"), 14)
        objVmW2C.AmtLocalTax2Correct = GetLeft(drImportedExcel("CORR_LC_TAX2"), 14)
        objVmW2C.LocalityName2Reported = GetLeft(drImportedExcel("PRE_LC_NAME2"), 14)
        objVmW2C.LocalityName2Correct = GetLeft(drImportedExcel("CORR_LC_NAME2"), 14)


        ' The returned dictionary's keys name the affected columns after a "|", separated by
        ' commas, and its values are the messages appended to Error.
        Dim myValidator As New FormValidation.W2CValidator()
        Return myValidator.ValidImport(objVmW2C)

    End Function

End Class
