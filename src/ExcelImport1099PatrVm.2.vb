' Imports recipients and their 1099-PATR amounts from an Excel template into the SQLite store for
' one filer. The workbook is copied to a temp file and accepted only when its package title holds
' the software tax year. It is then read into the base class's DtImportedExcel table, where
' ValidateExcelData normalises each row and records failures. The row's Error column carries state
' between steps: empty or "Error |..." after validation, "Blank" for nameless rows, then "1" for a
' new recipient and "2" for one already on file after DeleteExcelErrorData, and UpdateTaxForm
' finally reads it as a recipient id with 0 meaning none. Because of this, GetImportErrorData must
' run before DeleteExcelErrorData and Modify after it, and recipients are matched by a description
' of encrypted TIN plus names that Modify stores. Most failures are shown in a message box and
' returned as text or a dictionary rather than thrown.
Imports System.Data.SQLite
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports FireFormCode

''' <summary>
''' Holds no row data of its own: every step reads and rewrites the base class's DtImportedExcel and
''' DtError tables in place, so each call sees what the previous one left.
''' </summary>
Public Class ExcelImport1099PatrVm
    Inherits BaseExcelImport

#Region "Properties"
    ''' <summary>
    ''' Set to "1099PATR". It names the worksheet ReadExcelFile reads, appears in the wrong-template
    ''' message and is written to every kept row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Set to 2 and added to the record count to size the read; it also bounds
    ''' RemoveImportInstructionRows. Being Object, arithmetic and comparisons on it are late bound.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    ''' <summary>
    ''' Number of columns ReadExcelFile takes from each worksheet row.
    ''' </summary>
    Protected Property TotalColumns As Integer
    Public Shared Property Message As String
    ''' <summary>
    ''' ValidateFields passes its backing field to every RecipientVm it builds.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
#End Region
#Region "Constructor"

    ''' <summary>
    ''' Fixes the sheet layout for this form before any import step runs. The base constructor
    ''' receives the filer view model, whose Id PrepareData later reads through CurrFilerVm.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099PATR"
        CountOfInstructionRows = 2
        TotalColumns = 31
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Function will open the excel file and get all the data
    ''' </summary>
    ''' <param name="excelFileLocation"></param>
    ''' <param name="excelDataTable"></param>
    ''' <returns></returns>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        ' An empty return means success. Every failure path sets a user-facing message instead and
        ' leaves excelDataTable unassigned.
        GetExcelData = String.Empty
        Dim tempfilename = String.Empty
        Try
            'Make a copy of the original file to temp folder and import data from there
            If File.Exists(TempFolderPath & "excel.xlsx") Then
                File.Delete(TempFolderPath & "excel.xlsx")
            End If
            ' The workbook is always copied to the same temp name, so a copy left by an earlier
            ' run is deleted first. All reading then happens on the copy, not on the user's file.
            FileCopy(excelFileLocation, TempFolderPath & "excel.xlsx")
            tempfilename = TempFolderPath & "excel.xlsx"
            'End of making a copy of original file in temp folder
            Dim templateVersion As String
            Dim xlfile As SpreadsheetDocument
            Try
                ' Opens the copy read-only. A file that is not a valid OpenXml package fails here
                ' and returns the generic message without reaching the outer Catch.
                xlfile = SpreadsheetDocument.Open(tempfilename, False)
            Catch ex As Exception
                GetExcelData = "This Excel file is not a correct file."
                Exit Function
            End Try

            ' The package Title acts as a template stamp: it must be present and contain the
            ' software tax year as text, otherwise the user is told to fetch the template.
            templateVersion = xlfile.PackageProperties.Title
            If templateVersion IsNot Nothing Then
                ' Disposed before ReadExcelFile, which receives only the path, so the package is
                ' not held open while it is read again.
                xlfile.Dispose()
                If templateVersion.ToString().Contains(BaseVm.SoftwareTaxYear.ToString()) Then
                    ' Rows to read cover the records plus the instruction rows; for example 50
                    ' records with CountOfInstructionRows 2 gives TotalRows 52.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Cleared first so rows from an earlier import in the same instance are
                        ' not mixed in.
                        DtImportedExcel.Clear()
                        ReadExcelFile(tempfilename, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        GetExcelData = "Please choose a correct " + NameOfExcelWorksheet + " template."
                        Exit Function
                    End Try
                    ' A readable sheet that yields no rows is treated as a wrong file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        GetExcelData = "This Excel file is not a correct file."
                        Exit Function
                    End If
                    ' Order matters: instruction rows are removed while the table still has only
                    ' the sheet's columns, then the bookkeeping columns are added and DtError is
                    ' shaped. Their returned error strings are not checked here.
                    Call RemoveImportInstructionRows()
                    Call CreateImportDataTableFields()

                    Call CreateImportDataErrors()

                    ' The caller gets the table DeleteExtraNum returns, while the later steps of
                    ' this class keep working on DtImportedExcel itself.
                    excelDataTable = BaseExcelImport.DeleteExtraNum(DtImportedExcel)
                Else

                    GetExcelData = "Please get the template and try again."
                    Exit Function

                End If
            Else
                xlfile.Dispose()
                GetExcelData = "Please get the template and try again."
                Exit Function
            End If
        Catch ex As Exception
            Try
                ' Only an unexpected failure deletes the temp copy; other exits leave it for the
                ' next run's File.Delete. A failed delete, such as when no copy was made yet, is
                ' ignored.
                Kill(tempfilename)

            Catch ex1 As Exception
            End Try
            ' The same text is both shown and returned to the caller.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            GetExcelData = ex.Message
            Exit Function
        Finally
            ' Runs on every exit, including each Exit Function above.
            LanraNix.Utilities.MyMsg.FlushMemory()
        End Try

        ' Reached only when the import succeeded; an unexpected exception returns its message
        ' from the Catch.
        GetExcelData = String.Empty
    End Function
    ''' <summary>
    ''' Returns an error text when the table is missing or shorter than CountOfInstructionRows. Any
    ''' exception while removing is swallowed and reported as success.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse Me.DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If
            ' Removes from the highest index down so lower indexes stay valid. With
            ' CountOfInstructionRows = 2 the loop runs from 0 to 0, so only the table's first row
            ' is removed.
            For nOuter As Integer = (CountOfInstructionRows - 2) To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(nOuter)
            Next
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the eleven columns the later steps write: Error carries each row's status, ExistId the
    ''' matched recipient, and the rest the defaults ValidateExcelData stamps.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        ' The Error column marks that the set was already added; without this check a second call
        ' would throw on the duplicate column names.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "ExistId", .DataType = GetType(String)})
            ' ValidateExcelData writes this column as "IsVoid". DataTable name lookup ignores case
            ' when no other column differs only by case, so both reach the same column.
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only non-string column here; ValidateExcelData fills it from
            ' Me.FilerId.
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New System.Data.DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Shapes DtError, the report table that GetImportErrorData fills and SaveToErrorExcel writes
    ''' out.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        ' Checking for Error keeps repeated imports from adding the twelve columns twice.
        If Not DtError.Columns.Contains("Error") Then
            ' These columns match the fields GetImportErrorData copies one for one. FilerId is a
            ' string here although it is an integer in DtImportedExcel.
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "rfin", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "LastName", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "CompanyName", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "raddress1", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "raddress2", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "rcity", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "rstate", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "rzip", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New System.Data.DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Runs Delete1099PatrByFiler for this filer. Any exception is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim objErrMasterParam(2) As SQLiteParameter
            objErrMasterParam(0) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099PatrByFiler, objErrMasterParam)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the Catch knows which row was reached. It is shared by all
        ' three loops, so a failure in a later loop marks rows from that loop's index on.
        Dim row As Integer = 0
        Try
            Dim flagText As String
            Dim stateCode As String
            Dim accountNo As String
            For row = 0 To DtImportedExcel.Rows.Count - 1
                'Set the empty error to 
                Me.StrErrorResult.Clear()
                ' Each row starts from the prefix "Error |"; GetImportErrorData later recognises
                ' failed rows by the leading "Error".
                Me.StrErrorResult.Append("Error |")
                'This will check for the blank country in field CountryCode column which is blank
                If (DtImportedExcel.Rows(row)("CountryCode").ToString() = String.Empty) Then DtImportedExcel.Rows(row)("CountryCode") = "US" Else DtImportedExcel.Rows(row)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(row)("CountryCode").ToString())
                ' State and account number are stored back upper-cased (the account also trimmed),
                ' so validation and the later saves see the same text.
                stateCode = DtImportedExcel.Rows(row)("rstate").ToString().ToUpper
                DtImportedExcel.Rows(row)("rstate") = stateCode
                accountNo = DtImportedExcel.Rows(row)("ACCOUNT_NO").ToString().ToUpper.Trim()
                DtImportedExcel.Rows(row)("ACCOUNT_NO") = accountNo

                ' The second-TIN notice and BOX13 flags pass through BooleanCheck before
                ' validation. UpdateTaxForm later maps empty, 0 or FALSE to "0" and 1 or TRUE to
                ' "1".
                flagText = DtImportedExcel.Rows(row)("TIN_2").ToString().ToUpper()
                DtImportedExcel.Rows(row)("TIN_2") = ExcelUtil.BooleanCheck(flagText)
                flagText = DtImportedExcel.Rows(row)("BOX13").ToString().ToUpper()
                DtImportedExcel.Rows(row)("BOX13") = ExcelUtil.BooleanCheck(flagText)
                ' Returns messages keyed by text whose part after the first "|" lists the affected
                ' columns.
                Dim validationMessages = ValidateFields(DtImportedExcel.Rows(row))
                For Each parentKey As KeyValuePair(Of String, String) In validationMessages
                    Dim strKey As String = parentKey.Key
                    ' For a key like "X|BOX1,BOX2" the columns are BOX1 and BOX2. A key without
                    ' "|" makes arrFields(1) throw, which ends validation through the Catch.
                    Dim arrFields() As String = strKey.Split("|")
                    Dim arrColumns() As String = arrFields(1).Split(",")
                    For Each errdt As String In arrColumns
                        ' The message is appended once for each listed column present in the
                        ' table, so a key naming two existing columns adds its text twice, as in
                        ' "Error |Bad|Bad|".
                        If DtImportedExcel.Columns.Contains(errdt) = True Then
                            Me.StrValidationResult = parentKey.Value
                            Me.StrErrorResult.Append(Me.StrValidationResult + "|")
                            ' The cell is rewritten with the whole text built so far, so after the
                            ' loops it holds every message for the row. A row with no messages
                            ' keeps an empty Error.
                            DtImportedExcel.Rows(row)("Error") = Me.StrErrorResult
                        End If
                    Next
                Next

                'If all the data in a line is empty then the record will be deleted
                If DtImportedExcel.Rows(row)("rname1").ToString() = String.Empty And DtImportedExcel.Rows(row)("LastName").ToString() = String.Empty And DtImportedExcel.Rows(row)("CompanyName").ToString() = String.Empty Then
                    ' Only nameless rows with no validation error become "Blank", and a nameless
                    ' row that failed validation stays and is reported. The placeholder names fill
                    ' the marked rows, which the next loop removes.
                    If DtImportedExcel.Rows(row)("Error").ToString() = String.Empty Then
                        DtImportedExcel.Rows(row)("Error") = "Blank"
                        DtImportedExcel.Rows(row)("rfin") = "Blank"
                        DtImportedExcel.Rows(row)("rname1") = "Name_Missing"
                        DtImportedExcel.Rows(row)("CompanyName") = "Name_Missing"
                    End If
                End If


                Utilities.MyMsg.FlushMemory()
            Next
            'Delete the empty lines
            For row = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Walks backward so removing a row does not shift the rows still to be checked.
                If DtImportedExcel.Rows(row)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(row)
                End If
            Next

            ' Every row left, including rows that failed validation, gets these defaults.
            ' UpdateTaxForm takes the saved form's ClientId from the transaction count, not from
            ' this column.
            For row = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(row)("IsVoid") = 0
                DtImportedExcel.Rows(row)("IsCorrected") = 0
                DtImportedExcel.Rows(row)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(row)("IsPrinted") = 0
                DtImportedExcel.Rows(row)("ClientId") = "1"
                DtImportedExcel.Rows(row)("IsEfile") = 0
                DtImportedExcel.Rows(row)("IsFinished") = 1
                DtImportedExcel.Rows(row)("FilerId") = Me.FilerId
                DtImportedExcel.Rows(row)("FileType") = Me.NameOfExcelWorksheet
            Next
            ' Only the DefaultView is sorted, and the later steps iterate Rows, whose order this
            ' does not change. ClientId is "1" on every row, so rfin alone orders the view.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = row To DtImportedExcel.Rows.Count - 1
                ' A row that already has text keeps it, including "Blank" rows left when the
                ' failure came before the removal loop. GetImportErrorData skips those because
                ' they lack the "Error" prefix.
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        ' Returns an empty string on success. A failure returns its message text.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Must run before DeleteExcelErrorData, which removes the failed rows read here and rewrites
    ''' Error to "1" or "2", text too short for Substring(0, 5).
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Cleared first, so a repeat call rebuilds the report rather than appending to it.
            DtError.Clear()
            Dim error1 As String
            Dim dr As DataRow
            For row As Integer = 0 To DtImportedExcel.Rows.Count - 1
                error1 = DtImportedExcel.Rows(row)("Error").ToString()
                ' Rows with empty Error passed validation and are skipped. Any text shorter than
                ' five characters makes Substring throw, which ends the loop through the Catch.
                If error1.Length > 0 Then
                    If error1.Substring(0, 5) = "Error" Then
                        dr = DtError.NewRow()
                        dr("FilerId") = DtImportedExcel.Rows(row)("FilerId")
                        dr("rfin") = DtImportedExcel.Rows(row)("rfin").ToString()
                        dr("rname1") = DtImportedExcel.Rows(row)("rname1").ToString()
                        dr("LastName") = DtImportedExcel.Rows(row)("LastName").ToString()
                        dr("CompanyName") = DtImportedExcel.Rows(row)("CompanyName").ToString()
                        dr("raddress1") = DtImportedExcel.Rows(row)("raddress1").ToString()
                        dr("raddress2") = DtImportedExcel.Rows(row)("raddress2").ToString()
                        dr("rcity") = DtImportedExcel.Rows(row)("rcity").ToString()
                        ' US rows report state and zip; for other countries the Province and
                        ' PostalCode values go into the same two report columns.
                        If (DtImportedExcel.Rows(row)("CountryCode").ToString() = "US") Then
                            dr("rstate") = DtImportedExcel.Rows(row)("rstate").ToString()
                            dr("rzip") = DtImportedExcel.Rows(row)("rzip").ToString()
                        Else
                            dr("rstate") = DtImportedExcel.Rows(row)("Province").ToString()
                            dr("rzip") = DtImportedExcel.Rows(row)("PostalCode").ToString()
                        End If
                        dr("FileType") = DtImportedExcel.Rows(row)("FileType").ToString()
                        dr("Error") = DtImportedExcel.Rows(row)("Error").ToString()
                        DtError.Rows.Add(dr)
                    End If
                End If
            Next
            'Assign DtError datatable to excelErrorTable which has all the error data
            excelErrorTable = DtError
            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Turns Error into a plan for Modify. Failed and blank rows are removed; the rest become "1"
    ''' for a new recipient or "2" for one already on file for this filer, with its id in ExistId.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' These first two loops sit outside the Try, so an exception here reaches the caller.
        For row As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(row)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(row)
            End If
        Next
        ' Every remaining row starts as new; the lookup below switches matches to "2".
        For row As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(row)("Error") = "1"
        Next

        Try
            Dim rfin As String
            Dim ApplId As String
            Dim rname11 As String
            Dim LastName1 As String
            Dim CoName1 As String


            ' A failure inside this loop stops it, and rows after that point stay "1" and are
            ' inserted as new by Modify.
            For row As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' Uses the same cuts Modify applies to the stored Description, so the key finds
                ' recipients that Modify saved.
                rfin = StringUtil.GetLeft(DtImportedExcel.Rows(row)("rfin"), 11).Trim()
                rname11 = StringUtil.GetLeft(DtImportedExcel.Rows(row)("rname1"), 40).Trim()
                LastName1 = StringUtil.GetLeft(DtImportedExcel.Rows(row)("LastName"), 40).Trim()
                CoName1 = StringUtil.GetLeft(DtImportedExcel.Rows(row)("CompanyName"), 40).Trim()

                ' This key is built as the Description written in Modify: rfin cut to 11
                ' characters and the names to 40. Empty parts leave inner double
                ' spaces, because Trim only touches the ends: TIN "E", first "Ann", last "",
                ' company "Co" gives "E Ann  Co".
                ApplId = DataEncryption.Encrypt(rfin) & " " & rname11 & " " & LastName1 & " " & CoName1
                ApplId = ApplId.Trim()
                Dim parm As SQLiteParameter() = New SQLiteParameter(2) {}
                parm(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(row)("FilerId").ToString())
                parm(1) = New SQLiteParameter("@Number", ApplId)

                Dim dsRcpt As DataSet

                ' Looks up a recipient by filer id and description. A hit makes Modify update that
                ' recipient instead of inserting another.
                dsRcpt = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, parm)
                If dsRcpt.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(row)("Error") = "2"
                    ' ExistId takes the second column of the first matching row.
                    DtImportedExcel.Rows(row)("ExistId") = dsRcpt.Tables(0)(0)(1)
                End If
            Next
            Utilities.MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.ApplicationModal)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Writes DtError with the filer id, so the output reflects what the last GetImportErrorData
    ''' call collected.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return BaseExcelImport.SaveToErrorExcelWithName2(Me.DtError, FilerId)
    End Function
    ''' <summary>
    ''' Writes recipients for the rows DeleteExcelErrorData marked. "1" inserts a business entity
    ''' and links it to the filer; "2" updates ExistId's address and phone; any other Error value is
    ''' skipped. Returns Nothing on success, or a one-entry dictionary when an exception stops the
    ''' loop.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errorMessages As New Dictionary(Of String, String)
        Dim Province As String
        ' en-US title casing turns a lowered province such as "ontario" into "Ontario" before
        ' GetProvince maps it.
        Dim tInfo As TextInfo = New CultureInfo("en-US", False).TextInfo
        Dim pvm As PersonVM
        Try
            pvm = New PersonVM()
            For Each drImportedExcel In DtImportedExcel.Rows
                Dim strTaxid As String
                Dim name As String
                If drImportedExcel("Error") = "1" Then
                    ' The TIN is cut to 11 characters, trimmed and encrypted. The encrypted value
                    ' is both the stored TaxId and the first part of the description key.
                    strTaxid = DataEncryption.Encrypt(StringUtil.GetLeft(drImportedExcel("rfin"), 11).Trim())
                    pvm = New PersonVM
                    With pvm
                        ' A 10-character TIN such as "12-3456789" sets IsTaxIdSsn False. Any other
                        ' length, such as "123-45-6789" or nine bare digits, sets it True.
                        If StringUtil.GetLeft(drImportedExcel("rfin"), 11).Trim().Length = 10 Then .IsTaxIdSsn = False Else .IsTaxIdSsn = True
                        .EntityName2 = StringUtil.GetLeft(drImportedExcel("CompanyName"), 40).Trim()
                        .AddressLine1 = StringUtil.GetLeft(drImportedExcel("raddress1"), 40).Trim()
                        .AddressLine2 = StringUtil.GetLeft(drImportedExcel("raddress2"), 40).Trim()
                        .City = StringUtil.GetLeft(drImportedExcel("rcity"), 40).Trim()
                        .CountryCode = UCase(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2)).Trim()
                        ' The US branch takes a 2-letter state and 10-character zip. Other
                        ' countries use the 25-character Province mapped by GetProvince and a
                        ' 15-character upper-cased postal code.
                        If StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToLower() = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("rzip"), 10).Trim()
                        Else
                            Province = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower().Trim()
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper(), tInfo.ToTitleCase(Province))
                            .PostalCode = UCase(StringUtil.GetLeft(drImportedExcel("PostalCode"), 15)).Trim()
                        End If
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("rphone"), 20).Trim()
                        ' Only non-empty US and Canadian numbers are reformatted by
                        ' NorthAmericaPhoneNumber; others are stored as cut.
                        If .CountryCode = "US" Or .CountryCode = "CA" Then
                            If (.Phone.Number.Length > 0) Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If
                    End With

                    pvm.TaxId = strTaxid
                    pvm.PersonNameLast = StringUtil.GetLeft(drImportedExcel("LastName"), 40).Trim()
                    pvm.PersonNameFirst = StringUtil.GetLeft(drImportedExcel("rname1"), 40).Trim()
                    pvm.PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MiddleName"), 1).Trim()
                    pvm.PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("Suffix"), 3).Trim()
                    name = strTaxid + " " + StringUtil.GetLeft(drImportedExcel("rname1"), 40).Trim() + " " + StringUtil.GetLeft(drImportedExcel("LastName"), 40).Trim() + " " + StringUtil.GetLeft(drImportedExcel("CompanyName"), 40).Trim()
                    name = name.Trim()
                    ' Description must stay built exactly like the lookup key in
                    ' DeleteExcelErrorData. If either changes, later imports no longer match
                    ' existing recipients.
                    pvm.Description = name
                    ' Seventeen slots with sixteen filled; imported recipients get EntityType "P"
                    ' and an empty ControlId.
                    Dim parmBusinessEntity As SQLiteParameter() = New SQLiteParameter(16) {}
                    parmBusinessEntity(0) = New SQLiteParameter("@EntityName2", pvm.EntityName2)
                    parmBusinessEntity(1) = New SQLiteParameter("@EntityType", "P")
                    parmBusinessEntity(2) = New SQLiteParameter("@TaxId", strTaxid)
                    parmBusinessEntity(3) = New SQLiteParameter("@PersonNameLast", pvm.PersonNameLast)
                    parmBusinessEntity(4) = New SQLiteParameter("@PersonNameFirst", pvm.PersonNameFirst)
                    parmBusinessEntity(5) = New SQLiteParameter("@PersonNameMiddle", pvm.PersonNameMiddle)
                    parmBusinessEntity(6) = New SQLiteParameter("@PersonNameSuffix", pvm.PersonNameSuffix)
                    parmBusinessEntity(7) = New SQLiteParameter("@AddressStreetLine1", pvm.AddressLine1)
                    parmBusinessEntity(8) = New SQLiteParameter("@AddressStreetLine2", pvm.AddressLine2)
                    parmBusinessEntity(9) = New SQLiteParameter("@AddressCity", pvm.City)
                    parmBusinessEntity(10) = New SQLiteParameter("@AddressStateOrProvince", pvm.StateOrProvince)
                    parmBusinessEntity(11) = New SQLiteParameter("@AddressPostalCode", pvm.PostalCode)
                    parmBusinessEntity(12) = New SQLiteParameter("@AddressCountryCode", pvm.CountryCode)
                    parmBusinessEntity(13) = New SQLiteParameter("@Phone", pvm.Phone.Number)
                    parmBusinessEntity(14) = New SQLiteParameter("@IsSSN", pvm.IsTaxIdSsn)
                    parmBusinessEntity(15) = New SQLiteParameter("@ControlId", String.Empty)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, parmBusinessEntity)
                    ' Runs after each insert and takes no parameters.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity)
                    Threading.Thread.Sleep(50)
                    'Insert data in Recipient table
                    Dim newId As String = DataAccess.GetNewlyCreatedID(pvm.PersonNameFirst, pvm.PersonNameLast, pvm.EntityName2, strTaxid)
                    ' The new entity is found again by names and encrypted TIN. When none is
                    ' found, no recipient row links it to the filer.
                    If Not String.IsNullOrEmpty(newId) Then
                        Dim parm2(3) As SQLiteParameter
                        parm2(0) = New SQLiteParameter("@RecipientId", newId)
                        parm2(1) = New SQLiteParameter("@FilerId", FilerId)
                        parm2(2) = New SQLiteParameter("@Description", pvm.Description)
                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, parm2)
                    End If

                ElseIf drImportedExcel("Error") = "2" Then
                    ' Updates an existing recipient. Only address, country, postal code and phone
                    ' are passed, using the same country rules as the insert branch.
                    Dim recipientId = drImportedExcel("ExistId")
                    Dim state As String
                    Dim PostalCode1 As String
                    Dim CntCode1 As String
                    Dim strPhoneNumber As String
                    ' In the US case CntCode1 is set to "US", which the phone check below uses.
                    If StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToLower() = "us" Then
                        state = UCase(StringUtil.GetLeft(drImportedExcel("rstate"), 2))
                        PostalCode1 = StringUtil.GetLeft(drImportedExcel("rzip"), 10).Trim()
                        CntCode1 = "US"
                    Else
                        Province = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower().Trim()
                        state = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper(),
                                             tInfo.ToTitleCase(Province))
                        PostalCode1 = UCase(StringUtil.GetLeft(drImportedExcel("PostalCode"), 15)).Trim()
                        CntCode1 = StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).Trim().ToUpper()
                    End If
                    strPhoneNumber = StringUtil.GetLeft(drImportedExcel("rphone"), 20).Trim()
                    If CntCode1 = "US" Or CntCode1 = "CA" Then
                        If (strPhoneNumber.Length > 0) Then
                            strPhoneNumber = StringUtil.NorthAmericaPhoneNumber(strPhoneNumber)
                        End If
                    End If
                    Dim parmUpdateRecipient As SQLiteParameter() = New SQLiteParameter(9) {}
                    parmUpdateRecipient(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(drImportedExcel("raddress1"), 40).Trim())
                    parmUpdateRecipient(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(drImportedExcel("raddress2"), 40).Trim())
                    parmUpdateRecipient(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(drImportedExcel("rcity"), 40).Trim())
                    parmUpdateRecipient(3) = New SQLiteParameter("@AddressStateOrProvince", state)
                    parmUpdateRecipient(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2)).Trim())
                    parmUpdateRecipient(5) = New SQLiteParameter("@AddressPostalCode", PostalCode1)
                    parmUpdateRecipient(6) = New SQLiteParameter("@Phone", strPhoneNumber)
                    parmUpdateRecipient(7) = New SQLiteParameter("@Id", recipientId)
                    parmUpdateRecipient(8) = New SQLiteParameter("@ControlId", String.Empty)
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, parmUpdateRecipient)
                End If
                Utilities.MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
            ' An exception stops the remaining rows. It is shown and returned under the key "Save
            ' Recipient Records".
            errorMessages("Save Recipient Records") = ex.Message
        End Try
        ' Callers can test for Nothing to detect success.
        If errorMessages.Count > 0 Then Return errorMessages Else Return Nothing
    End Function
    Public Overrides Sub PrepareData()
        ' Hands DtImportedExcel and the current filer's Id to PrepareDataWithName2. A non-empty
        ' result is shown but not otherwise acted on.
        Dim result As String = BaseExcelImport.PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)
        If result <> String.Empty Then
            MsgBox(result, , "1099-PATR Import")
        End If
    End Sub
    ''' <summary>
    ''' Creates one 1099-PATR form per row from its amounts and flags, reading Error as the
    ''' recipient id, where 0 rolls back the business entity made for that row. Afterwards the
    ''' boolean update runs once and the 0 rows are dropped, leaving the rows that got a form.
    ''' Always returns Nothing; failures are only shown.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each drImportedExcel In DtImportedExcel.Rows
                ' Error must hold an integer by now. Text such as "abc" makes the conversion throw
                ' and ends the whole loop through the Catch, skipping UpdateBoolean1099Patr and
                ' the cleanup.
                Dim recipientId As Integer = Trim(drImportedExcel("Error").ToString())
                If recipientId = 0 Then
                    RollBackBusinessEntity(drImportedExcel)
                Else
                    ' ClientId numbers the forms per recipient: no earlier form gives 1, and a
                    ' highest value of "3" gives 4.
                    Dim transNo As String = DataAccess.GetMaxTransaction("IrsFormData1099Patr", recipientId)

                    If String.IsNullOrWhiteSpace(transNo) Then
                        transNo = 1
                    Else
                        transNo = Integer.Parse(transNo) + 1
                    End If


                    ' Twenty-seven slots with twenty-five filled. BOX5 is added last as
                    ' @AmtNonqualified, after the BOX13 flag.
                    Dim parmOneTwoFourTax As SQLiteParameter() = New SQLiteParameter(26) {}
                    parmOneTwoFourTax(0) = New SQLiteParameter("@IsEFile", 0)
                    parmOneTwoFourTax(1) = New SQLiteParameter("@RecipientId", CInt(Trim(drImportedExcel("Error").ToString())))
                    Dim IsSecondTaxIdNoticed1 As String = String.Empty
                    ' Flag text is cut to 5 upper-case characters. Empty, "0" or "FALSE" gives
                    ' "0", "1" or "TRUE" gives "1", and any other text leaves the parameter an
                    ' empty string.
                    Dim secondTinNoticeText As String = StringUtil.GetLeft(UCase(drImportedExcel("TIN_2").ToString()), 5)
                    If secondTinNoticeText = "" OrElse secondTinNoticeText = "0" OrElse secondTinNoticeText = "FALSE" Then
                        IsSecondTaxIdNoticed1 = "0"
                    ElseIf secondTinNoticeText = "1" OrElse secondTinNoticeText = "TRUE" Then
                        IsSecondTaxIdNoticed1 = "1"
                    End If
                    parmOneTwoFourTax(2) = New SQLiteParameter("@IsSecondTaxIdNoticed", IsSecondTaxIdNoticed1)
                    ' Each amount is cut to 16 characters and passed through CheckImportAmt.
                    parmOneTwoFourTax(3) = New SQLiteParameter("@AmtPatronage", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX1"), 16)))
                    parmOneTwoFourTax(4) = New SQLiteParameter("@AmtNonPatronage", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX2"), 16)))
                    parmOneTwoFourTax(5) = New SQLiteParameter("@AmtPerUnit", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX3"), 16)))
                    parmOneTwoFourTax(6) = New SQLiteParameter("@AmtFederalTax", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX4"), 16)))
                    parmOneTwoFourTax(7) = New SQLiteParameter("@AmtRedemption", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX6"), 16)))
                    parmOneTwoFourTax(8) = New SQLiteParameter("@AmtDomestic", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX7"), 16)))
                    parmOneTwoFourTax(9) = New SQLiteParameter("@AmtQualifiedPayment", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX8"), 16)))
                    parmOneTwoFourTax(10) = New SQLiteParameter("@AmtAdjustment", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX9"), 16)))
                    parmOneTwoFourTax(11) = New SQLiteParameter("@AmtInvestment", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX10"), 16)))
                    parmOneTwoFourTax(12) = New SQLiteParameter("@AmtWorkCredit", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX11"), 16)))
                    parmOneTwoFourTax(13) = New SQLiteParameter("@AmtOtherCredits", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX12"), 16)))
                    parmOneTwoFourTax(14) = New SQLiteParameter("@OtherCredits", StringUtil.GetLeft(drImportedExcel("BOX12_Notes"), 10).Trim())
                    parmOneTwoFourTax(15) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    parmOneTwoFourTax(16) = New SQLiteParameter("@IsFinished", 1)
                    parmOneTwoFourTax(17) = New SQLiteParameter("@ClientId", transNo)
                    parmOneTwoFourTax(18) = New SQLiteParameter("@IsVoid", 0)
                    parmOneTwoFourTax(19) = New SQLiteParameter("@IsPrinted", 0)
                    parmOneTwoFourTax(20) = New SQLiteParameter("@IsCorrected", 0)
                    ' Saved upper-cased and cut to 20 characters.
                    parmOneTwoFourTax(21) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO"), 20).Trim().ToUpper)
                    parmOneTwoFourTax(22) = New SQLiteParameter("@FilerId", FilerId)
                    Dim IsCoop1 As String = String.Empty
                    ' Same mapping as the second-TIN flag above, applied to BOX13.
                    Dim coopText As String = StringUtil.GetLeft(UCase(drImportedExcel("BOX13").ToString()), 5)
                    If coopText = "" OrElse coopText = "0" OrElse coopText = "FALSE" Then
                        IsCoop1 = "0"
                    ElseIf coopText = "1" OrElse coopText = "TRUE" Then
                        IsCoop1 = "1"
                    End If
                    parmOneTwoFourTax(23) = New SQLiteParameter("@IsCoop", IsCoop1)
                    parmOneTwoFourTax(24) = New SQLiteParameter("@AmtNonqualified", CheckImportAmt(StringUtil.GetLeft(drImportedExcel("BOX5"), 16)))
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099Patr, parmOneTwoFourTax)
                    Utilities.MyMsg.FlushMemory()
                End If
            Next
            ' Runs once for the whole import, after every form is inserted.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099Patr)
            ' Walks backward so removals do not shift unvisited rows. Comparing the text with 0
            ' converts it to a number, so "0" matches.
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If (DtImportedExcel.Rows(i)("Error").ToString() = 0) Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' Fills a RecipientVm and an IrsForm1099PatrVm from the row's raw text, so each row is checked
    ''' by Validator1099Patr.ValidImport and not by rules of its own. The TIN is checked before any
    ''' encryption.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim cVm As RecipientVm = New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        Dim Province As String
        Dim tInfo As TextInfo = New CultureInfo("en-US", False).TextInfo
        cVm.TaxId = drImportedExcel("rfin").ToString().Trim()
        cVm.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        cVm.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        cVm.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        cVm.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        cVm.EntityName2 = drImportedExcel("CompanyName").ToString().Trim()
        cVm.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        cVm.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        cVm.City = drImportedExcel("rcity").ToString().Trim()
        cVm.CountryCode = drImportedExcel("CountryCode").ToString().Trim()
        cVm.Phone.Number = drImportedExcel("rphone").ToString()
        ' Non-US rows only get the province title-cased here; GetProvince is applied later, in
        ' Modify.
        If (UCase(cVm.CountryCode) = "US") Then
            cVm.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            cVm.PostalCode = drImportedExcel("rzip").ToString().Trim()
        Else
            Province = drImportedExcel("Province").ToString().ToLower().Trim()
            cVm.StateOrProvince = tInfo.ToTitleCase(Province)
            cVm.PostalCode = drImportedExcel("PostalCode").ToString().Trim()
        End If

        ' The form view model wraps the recipient, so recipient and form fields are validated
        ' together for this import's filer.
        Dim oVm As IrsForm1099PatrVm = New IrsForm1099PatrVm(cVm)
        oVm.CurrFilerId = FilerId
        ' The account number is cut to 22 characters for validation.
        oVm.AccountNumber = StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO").ToString(), 22).ToUpper().Trim()
        oVm.AmtPatronage = StringUtil.GetLeft(drImportedExcel("BOX1"), 16)
        oVm.AmtNonPatronage = StringUtil.GetLeft(drImportedExcel("BOX2"), 16)
        oVm.AmtPerUnit = StringUtil.GetLeft(drImportedExcel("BOX3"), 16)
        oVm.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4"), 16)
        oVm.AmtNonqualified = StringUtil.GetLeft(drImportedExcel("BOX5"), 16)
        oVm.AmtRedemption = StringUtil.GetLeft(drImportedExcel("BOX6"), 16)
        oVm.AmtDomestic = StringUtil.GetLeft(drImportedExcel("BOX7"), 16)
        oVm.AmtQualified = StringUtil.GetLeft(drImportedExcel("BOX8"), 16)
        oVm.AmtAdjustment = StringUtil.GetLeft(drImportedExcel("BOX9"), 16)
        oVm.AmtInvestment = StringUtil.GetLeft(drImportedExcel("BOX10"), 16)
        oVm.AmtWorkCredit = StringUtil.GetLeft(drImportedExcel("BOX11"), 16)
        oVm.AmtOtherCredits = StringUtil.GetLeft(drImportedExcel("BOX12"), 16)
        oVm.OtherCredits = StringUtil.GetLeft(drImportedExcel("BOX12_Notes"), 10).Trim()
        ' IsCoop gets the BOX13 text, which ValidateExcelData has already passed through
        ' BooleanCheck.
        oVm.IsCoop = StringUtil.GetLeft(drImportedExcel("BOX13"), 5).ToString().ToUpper()

        Utilities.MyMsg.FlushMemory()
        Dim validator1099Patr As Validator1099Patr = New Validator1099Patr()
        Return validator1099Patr.ValidImport(oVm)

    End Function

    ''' <summary>
    ''' Called for rows whose recipient id is 0. It runs RollBackRecipientBusinessEntity matched on
    ''' the encrypted, trimmed TIN and the three name fields, and returns Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        Dim strTaxid As Object = DataEncryption.Encrypt(drImport("rfin").ToString().Trim())
        Dim name As String = drImport("rname1").ToString().Trim()
        Dim Lname As String = drImport("LastName").ToString().Trim()
        Dim Coname As String = drImport("CompanyName").ToString().Trim()
        Dim parmRollbackBusinessEntity As SQLiteParameter() = New SQLiteParameter(4) {}
        parmRollbackBusinessEntity(0) = New SQLiteParameter("@TaxId", strTaxid)
        parmRollbackBusinessEntity(1) = New SQLiteParameter("@FirstName", name)
        parmRollbackBusinessEntity(2) = New SQLiteParameter("@LastName", Lname)
        parmRollbackBusinessEntity(3) = New SQLiteParameter("@name2", Coname)
        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, parmRollbackBusinessEntity)

        Return Nothing
    End Function

End Class
