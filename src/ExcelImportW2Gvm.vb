' Reads a W-2G worksheet into DtImportedExcel, checks each row, and turns the rows into recipient
' records and W-2G forms in the database. The "Error" column added to DtImportedExcel carries each
' row's state from step to step. It holds validation text or "Blank" after ValidateExcelData, "1"
' or "2" after DeleteExcelErrorData, a recipient id after Modify or Update, and a recipient id or
' "0" after PrepareData, which UpdateTaxForm reads. GetImportErrorData copies rows whose Error
' starts with "Error" into DtError, and SaveToErrorExcel stores them, so both need the validation
' text still in place. _currMdiHostVm is passed into every RecipientVM built here, so it needs to
' be set through SetVmMdiHost before validation or saving.
Imports System.Data.OleDb
Imports LanraNix.Utilities
Imports System.Windows.Forms
Imports System.ServiceModel
Imports System.Security
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Library
Imports System.Collections.Generic


''' <summary>
''' Imports W-2G rows from the "W2G" sheet of a workbook whose Title property contains the software
''' tax year. It validates each row, keeps the rows that fail in DtError, writes recipients for the
''' rows that pass, and saves one W-2G form per row through stored procedures.
''' </summary>
Public Class ExcelImportW2Gvm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model handed to each RecipientVM constructed in ValidateFields, Modify and Update.
    ''' It stays Nothing until SetVmMdiHost is called.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(ByVal value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' The property has no declared type, so it accepts an Object and the assignment converts it to
    ''' MdiHostVM at run time. A value of another type fails at that assignment.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost()
        Set(ByVal value)
            _currMdiHostVm = value
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(ByVal value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

#Region "Excel import properties"

    ''' <summary>
    ''' These settings have no declared type and hold Object values. The constructor fills them,
    ''' except EndCell, which GetExcelData builds from the requested record count.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet
    Protected Property CountOfInstructionRows
    Protected Property FirstRow As String
    Protected Property StartCell As String
    Protected Property EndCell As String

    Public Shared Property Message As String

#End Region 'Excel import properties

#Region "Excel import methods"

    ''' <summary>
    ''' Fixes the sheet name, one instruction row and the top-left cell of the range that
    ''' GetExcelData reads.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "W2G"
        CountOfInstructionRows = 1
        FirstRow = "A1:AE1"
        StartCell = "A1"
    End Sub 'New

    ''' <summary>
    ''' All settings are assigned in the constructor, so this override does no work.
    ''' </summary>
    Protected Overrides Sub SetSettings()
    End Sub 'SetSettings

    ''' <summary>
    ''' Returns an empty string on success and a user message otherwise. On success excelDataTable
    ''' receives the rows left by DeleteExtraNum, and DtImportedExcel holds the rows with the
    ''' working columns added. Only OleDbException is caught, so any other failure, such as in
    ''' FileCopy, reaches the caller.
    ''' </summary>
    Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try

            Dim tempFolder As String = "Temp"
            ' The workbook is copied under the application folder as Temp\excel.xlsx and read from
            ' there, so the OLE DB provider opens only the copy. The Temp folder has to exist for
            ' FileCopy to succeed.
            Dim di As String = My.Application.Info.DirectoryPath + "\" + tempFolder + "\"

            'copy the file to Temp folder
            FileCopy(excelFileLocation, di + "excel.xlsx")
            di += "excel.xlsx"

            'Make sure this is a correct excel file
            Dim doc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Dim packageTitle As String
            Try
                ' Opening the copy read-only checks that it is a valid spreadsheet package. Any
                ' failure returns the "not a correct file" message and leaves the temporary copy
                ' on disk.
                doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(di, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            packageTitle = doc.PackageProperties.Title
            ' The Title is read before the package is closed, and the package is closed in both
            ' branches before anything else happens.
            If packageTitle IsNot Nothing Then
                doc.Close()

                ' Only workbooks whose Title property contains the software tax year are read. A
                ' missing Title or any other Title returns the "get the template" message.
                If packageTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' The range ends in column AE, and its last row is the instruction rows plus
                    ' the requested records. For 50 records and one instruction row EndCell is
                    ' "AE51", so the query reads A1:AE51.
                    EndCell = "AE"
                    EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)

                    'excel file path
                    Dim cnnstr As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", di)
                    ' HDR=YES makes the provider treat the first row of the range as column names.
                    ' That is why later code can read columns such as "BOX9_SSN" and "FIRSTNAME"
                    ' by name.
                    Dim cnn As OleDbConnection = New OleDbConnection(cnnstr)

                    ' A count of 0 is refused before any query runs. The connection string is
                    ' built, but the connection is never opened.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    ' Builds a query such as SELECT * FROM [W2G$A1:AE51]. A workbook without a W2G
                    ' sheet, or with a different layout, fails in Fill and gets the "choose a
                    ' template" message.
                    Dim strsql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim adpt As OleDbDataAdapter = New OleDbDataAdapter(strsql, cnn)
                        ' Clearing first keeps a second import on the same instance from adding to
                        ' the rows of the first.
                        DtImportedExcel.Clear()
                        adpt.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try

                    ' A range holding only the header row gives zero rows and is rejected here.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    'Delete instruction rows from datatable
                    RemoveImportInstructionRows()

                    'Addd fields to table if necesary
                    CreateImportDataTableFields()

                    'Create Import Error Table
                    CreateImportDataErrors()

                    'Delete extra num 
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The temporary copy is deleted only on this successful path. Every early
                    ' return above leaves it on disk.
                    Kill(di)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                ' A package with no Title is closed and rejected the same way as one whose Title
                ' lacks the software tax year.
                doc.Close()
                Return "Please get the template and try again."
            End If
        Catch ex As OleDbException
            ' This OLE DB error code is mapped to the message asking the user to close the
            ' workbook. Any other OLE DB error returns its own text.
            If ex.ErrorCode = -2147467259 Then
                Return ("You must close the file before import.")
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
        End Try
        Return String.Empty
    End Function                  'GetExcelData

    ''' <summary>
    ''' When no row matches, FirstOrDefault gives Nothing and the ToString call throws. The catch is
    ''' therefore what yields the empty string.
    ''' </summary>
    Function GetCountry(CountryCode As String) As String
        Try
            Dim countryName As String = _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Code).FirstOrDefault()
            Return countryName.ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Returns an error text when the table is missing or has fewer rows than
    ''' CountOfInstructionRows, and an empty string otherwise.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If (DtImportedExcel Is Nothing) OrElse (DtImportedExcel.Rows.Count < CountOfInstructionRows) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        ' The loop removes rows from CountOfInstructionRows minus 2 down to 0. With the value 1
        ' set in the constructor it runs from -1 to 0, so no data row is removed, and only the
        ' header row taken by HDR=YES is dropped.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function                         'RemoveImportInstructionRows

    ''' <summary>
    ''' Adds the working columns once. The check on "Error" keeps a repeated call from adding the
    ''' same names again, which the column collection would reject.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only Integer column here. ValidateExcelData fills it from
            ' CurrFilerVm.Id, while every other added column holds text.
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function                       'CreateImportDataTableFields

    ''' <summary>
    ''' Builds the DtError layout that GetImportErrorData fills and SaveToErrorExcel reads. The
    ''' check on "Error" keeps the columns from being added twice.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        If Not DtError.Columns.Contains("Error") Then
            ' FilerId is text in DtError but Integer in DtImportedExcel, so the copy in
            ' GetImportErrorData converts the value.
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "BOX9_SSN", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "CITY", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "STATE", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ZIP", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function                       'CreateImportDataErrors

    ''' <summary>
    ''' Removes every IrsFormDataW2G form of the current filer. A failure reaches the caller.
    ''' </summary>
    Overrides Sub DeleteData()
        Try
            Dim objParamList(2) As SqlParameter
            objParamList(0) = New SqlParameter("@FormTable", "IrsFormDataW2G")
            objParamList(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", objParamList)
        Catch ex As Exception
            ' Rethrowing with Throw alone keeps the original stack trace for the caller.
            Throw
        End Try
    End Sub     'DeleteData
    ''' <summary>
    ''' Per row, this sets COUNTRYCODE, collects validator messages into Error, and marks rows with
    ''' no first name, no last name and no error as "Blank". It then removes the blank rows and
    ''' fills the working columns of the rest. On success the function ends without a Return, so the
    ''' caller receives Nothing; a failure shows a message box and returns the exception text.
    ''' </summary>
    Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is reset for each row and starts with the "Error" prefix that
                ' GetImportErrorData tests. A row with two messages ends up as "Error
                ' |msg1|msg2|".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString = String.Empty Then
                    ' A blank country becomes "US". Any other value is replaced
                    ' by the lkupCountries code it matches, or by an empty string when no code
                    ' matches.
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString)
                End If
                'Validate Business types
                Dim ErrorList As Dictionary(Of String, String)
                ' ValidateFields runs after COUNTRYCODE is replaced, so its choice between the US
                ' and non-US address columns uses the new value.
                ErrorList = ValidateFields(DtImportedExcel.Rows(i))
                For Each errorItem As KeyValuePair(Of String, String) In ErrorList
                    ' Each key holds a label, then "|", then a comma list of field names. A key
                    ' without "|" makes index 1 fail, which ends the whole validation through the
                    ' catch. The message is appended once for each listed field that exists as a
                    ' column, so a message naming two present fields is added twice.
                    Dim fields As String() = errorItem.Key.Split("|")(1).Split(",")
                    For Each fieldItem As String In fields
                        If DtImportedExcel.Columns.Contains(fieldItem) Then
                            StrValidationResult = errorItem.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is written only when a field matches. A row with no messages
                            ' keeps a null Error, which reads as an empty string below and in the
                            ' later steps.
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' All three must be empty, so a row with no names but with a validation error
                ' stays and is reported as an error instead of being dropped. The BOX9_SSN and
                ' FIRSTNAME overwrites only touch rows removed just below.
                If DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("BOX9_SSN") = "Blank"
                    DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
                End If
            Next
            System.Threading.Thread.Sleep(100)
            'Delete blank row 
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Walking backward lets RemoveAt shift later rows without skipping any.
                If DtImportedExcel.Rows(i).Item("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
            ' Every remaining row, valid or not, gets the same defaults. ClientId "1" here,
            ' together with an Error of "1" set later, is what Modify and Update select on.
            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(x).Item("IsVoid") = "False"
                DtImportedExcel.Rows(x).Item("IsCorrected") = "False"
                DtImportedExcel.Rows(x).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(x).Item("IsPrinted") = "False"
                DtImportedExcel.Rows(x).Item("ClientId") = "1"
                DtImportedExcel.Rows(x).Item("IsEfile") = "False"
                DtImportedExcel.Rows(x).Item("IsFinished") = "True"
                ' FilerId has to be filled here because GetImportErrorData copies it into DtError.
                DtImportedExcel.Rows(x).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(x).Item("FileType") = Me.NameOfExcelWorksheet
            Next
            ' Sorting the DefaultView does not reorder Rows. Every later loop walks Rows, so
            ' processing keeps the worksheet order.
            DtImportedExcel.DefaultView.Sort = "BOX9_SSN, ClientId ASC"
            System.Threading.Thread.Sleep(100)
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.MsgBoxOKOnly + MyMsg.FlagType.MsgBoxError + MyMsg.FlagType.MsgBoxSetForeground + MyMsg.FlagType.MsgBoxDefaultButton2)
            Return ex.Message
        End Try
    End Function                      'ValidateExcelData

    ''' <summary>
    ''' Rebuilds DtError from rows whose Error starts with "Error". It has to run after
    ''' ValidateExcelData and before DeleteExcelErrorData replaces the Error values. Rows with an
    ''' empty Error are skipped.
    ''' </summary>
    Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            ' Clear drops earlier rows but keeps the columns that CreateImportDataErrors added.
            DtError.Clear()
            Dim row1 As DataRow
            row1 = DtError.NewRow()
            For rw As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim strError As String = String.Empty
                strError = DtImportedExcel.Rows(rw).Item("Error").ToString
                If strError.Length > 0 Then
                    ' Substring(0, 5) throws for an Error shorter than five characters, and the
                    ' catch reports that in a message box. After ValidateExcelData, every
                    ' non-empty value left in the table starts with "Error |".
                    If strError.Substring(0, 5) = "Error" Then
                        row1 = DtError.NewRow()
                        row1.Item("FilerId") = DtImportedExcel.Rows(rw).Item("FilerId")
                        row1.Item("BOX9_SSN") = DtImportedExcel.Rows(rw).Item("BOX9_SSN").ToString
                        row1.Item("FIRSTNAME") = DtImportedExcel.Rows(rw).Item("FIRSTNAME").ToString
                        row1.Item("LASTNAME") = DtImportedExcel.Rows(rw).Item("LASTNAME").ToString
                        row1.Item("ADDRESS1") = DtImportedExcel.Rows(rw).Item("ADDRESS1").ToString
                        row1.Item("ADDRESS2") = DtImportedExcel.Rows(rw).Item("ADDRESS2").ToString
                        row1.Item("CITY") = DtImportedExcel.Rows(rw).Item("CITY").ToString
                        row1.Item("STATE") = DtImportedExcel.Rows(rw).Item("STATE").ToString
                        row1.Item("ZIP") = DtImportedExcel.Rows(rw).Item("ZIP").ToString
                        row1.Item("FileType") = DtImportedExcel.Rows(rw).Item("FileType").ToString
                        row1.Item("Error") = DtImportedExcel.Rows(rw).Item("Error").ToString
                        DtError.Rows.Add(row1)
                    End If
                End If
            Next
            ' excelErrorTable refers to the same DtError object, so later changes to DtError show
            ' in the caller's table.
            excelErrorTable = DtError
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.MsgBoxOKOnly + MyMsg.FlagType.MsgBoxError + MyMsg.FlagType.MsgBoxSetForeground + MyMsg.FlagType.MsgBoxDefaultButton2)
        End Try
        Return String.Empty
    End Function                      'GetImportErrorData

    ''' <summary>
    ''' Keeps only rows that passed validation and labels them. "1" marks a row to save, and "2"
    ''' marks a row whose key already matches a recipient of the filer, which Modify and Update then
    ''' skip.
    ''' </summary>
    Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i).Item("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        ' "1" replaces the empty Error of every kept row so that Modify and Update pick them up.
        For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(x).Item("Error") = "1"
        Next
        Dim taxId As String = String.Empty
        Dim First As String = String.Empty
        Dim Last As String = String.Empty
        Dim Mid As String = String.Empty
        Dim SSN As String = String.Empty


        Try
            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
                taxId = DtImportedExcel.Rows(x).Item("BOX9_SSN").ToString
                First = DtImportedExcel.Rows(x).Item("FIRSTNAME").ToString
                Last = DtImportedExcel.Rows(x).Item("LASTNAME").ToString
                ' SSN stays empty here, so for tax id T, first name F and last name L the key is
                ' "T F L " and Trim makes it "T F L".
                Dim val As String = taxId + " " + First + " " + Last + " " + SSN
                val = val.Trim
                Dim objParamList(2) As SqlParameter
                objParamList(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                objParamList(1) = New SqlParameter("@Number", val)
                Dim rcnt As Integer = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParamList).Tables(0).Rows.Count
                ' Only the number of returned rows matters here; the recipient id itself is not
                ' kept.
                If rcnt > 0 Then
                    DtImportedExcel.Rows(x).Item("Error") = "2"
                End If
            Next
        Catch ex As Exception
            ' A lookup failure shows the message and stops labelling, so the remaining rows keep
            ' "1".
            MsgBox(ex.Message)
        End Try
    End Function 'DeleteExcelErrorData


    ''' <summary>
    ''' Replaces the filer's stored error list with the rows of DtError. The removal runs outside
    ''' the Try, so a failure there reaches the caller before anything new is added.
    ''' </summary>
    Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()
        Try
            Dim erEx As ErrorExcel
            Dim cnt As Integer = 0
            ' Rows are taken from last to first and numbered from 1. With three error rows, the
            ' last one gets RecordCountPerFiler 1 and the first gets 3.
            For x As Integer = DtError.Rows.Count - 1 To 0 Step -1
                cnt = cnt + 1
                erEx = New ErrorExcel
                erEx.FilerId = CurrFilerVm.Id.ToString
                erEx.RecordCountPerFiler = cnt
                erEx.TaxId = DtError.Rows(x).Item("BOX9_SSN").ToString
                erEx.FirstName = DtError.Rows(x).Item("FIRSTNAME").ToString
                erEx.LastName = DtError.Rows(x).Item("LASTNAME").ToString
                erEx.Address1 = DtError.Rows(x).Item("ADDRESS1").ToString
                erEx.Address2 = DtError.Rows(x).Item("ADDRESS2").ToString
                erEx.City = DtError.Rows(x).Item("CITY").ToString
                erEx.State = DtError.Rows(x).Item("STATE").ToString
                erEx.Zip = DtError.Rows(x).Item("ZIP").ToString
                erEx.FileType = DtError.Rows(x).Item("FileType").ToString
                erEx.ValidationError = DtError.Rows(x).Item("Error").ToString
                _Context.ErrorExcels.Add(erEx)

                ' Saving after every Add writes each error row as it is built. A failure stops the
                ' loop, and the rows before it are already stored.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If

            Next
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function                       'SaveToErrorExcel

    ''' <summary>
    ''' For each row labelled "1" with ClientId "1", this looks up the recipient by key, fills a new
    ''' RecipientVM from the row, calls its Update, and writes the recipient id it found into Error.
    ''' </summary>
    Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim rslt As Dictionary(Of String, String)
        Dim rsltLst As New Dictionary(Of String, String)
        Dim rsltLstSec As New Dictionary(Of String, String)
        Dim currRecipientVm As RecipientVM
        'Save valid data to database
        Try
            Dim SSN As String = String.Empty
            Dim val As String = String.Empty
            Dim Id As Integer = 0
            For Each row In DtImportedExcel.Rows
                'Validate state and changes values
                Dim errorMsgAll As String() = row.ToString.Split("|")
                ' Rows labelled "2" by DeleteExcelErrorData, and rows already holding a recipient
                ' id other than 1, are skipped.
                If (row("Error") = "1" AndAlso row("ClientId") = "1") Then
                    Id = 0
                    ' The SSN used in the lookup key and as the encrypted tax id is cut to 11
                    ' characters, while TaxId on the view model is cut to 12.
                    SSN = StringUtil.GetLeft(row("BOX9_SSN"), 11)
                    currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, Nothing)
                    With currRecipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)
                        ' The country code picks the address source: "US" in any letter case takes
                        ' STATE and ZIP, and any other code takes PROVINCE and POSTALCODE.
                        If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(row("BOX9_SSN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        val = SSN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41)
                        .Description = val
                    End With
                    ' The key is rebuilt and trimmed for the lookup, while Description above keeps
                    ' any trailing space left by an empty last name.
                    val = SSN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41)
                    val = val.Trim
                    Dim objParamList(2) As SqlParameter
                    objParamList(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    objParamList(1) = New SqlParameter("@Number", val)
                    ' Column 0 of the first result row is used as the recipient id, and column 1
                    ' as the business entity id.
                    Dim rcntTable As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParamList).Tables(0)
                    If rcntTable.Rows.Count > 0 Then
                        ' Writing the recipient id into Error takes the row off the "1" label,
                        ' unless that id is itself 1.
                        row("Error") = rcntTable.Rows(0)(0)
                        currRecipientVm.Id = rcntTable.Rows(0)(0)
                        currRecipientVm.BusinessEntityId = rcntTable.Rows(0)(1)

                        currRecipientVm.Update()
                    Else
                        ' With no recipient under this key, the entity is looked up by encrypted
                        ' SSN, first name, last name and filer.
                        Dim objPars(5) As SqlParameter
                        objPars(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(SSN))
                        objPars(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                        objPars(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        objPars(3) = New SqlParameter("@CompanyName", "")
                        objPars(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dsVmP As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", objPars)
                        'Add recipientEntity record 
                        If dsVmP.Tables(0).Rows.Count > 0 Then
                            Dim objPar(2) As SqlParameter
                            objPar(0) = New SqlParameter("@RecipientEntityId", dsVmP.Tables(0).Rows(0)(0))
                            objPar(1) = New SqlParameter("@FullName", val)
                            ' UpdateRecipient receives the entity id and the trimmed key as the
                            ' full name. The first column of its first result row becomes the
                            ' recipient id.
                            Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", objPar)
                            row("Error") = dsRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = dsRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.BusinessEntityId = dsVmP.Tables(0).Rows(0)(0)
                        End If
                        ' Update runs in both branches. When no entity was found, Id and
                        ' BusinessEntityId are not set on this new view model, and Error stays
                        ' "1".
                        currRecipientVm.Update()
                    End If
                    Id = Id + 1
                End If
            Next
            ' SaveChanges commits whatever is pending in _Context after the last row. A failure at
            ' any row skips it and shows a single message box.
            Me._Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.MsgBoxOKOnly + MyMsg.FlagType.MsgBoxError + MyMsg.FlagType.MsgBoxSetForeground + MyMsg.FlagType.MsgBoxDefaultButton2)
        End Try
        If rsltLst.Count > 0 Then
            rslt = rsltLst
        End If
        Return rslt
    End Function            'Modify

    ''' <summary>
    ''' Performs the same steps as Modify on rows with Error "1" and ClientId "1". Because those
    ''' steps replace Error with a recipient id, whichever of Modify and Update runs first takes the
    ''' rows it changes.
    ''' </summary>
    Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim rslt As Dictionary(Of String, String)
        Dim rsltLst As New Dictionary(Of String, String)
        Dim rsltLstSec As New Dictionary(Of String, String)
        Dim currRecipientVm As RecipientVM
        'Save valid data to database
        Try
            Dim SSN As String = String.Empty
            Dim val As String = String.Empty
            Dim Id As Integer = 0
            For Each row In DtImportedExcel.Rows
                'Validate state and changes values
                Dim errorMsgAll As String() = row.ToString.Split("|")
                If (row("Error") = "1" AndAlso row("ClientId") = "1") Then
                    Id = 0
                    SSN = StringUtil.GetLeft(row("BOX9_SSN"), 11)
                    currRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, Nothing)
                    With currRecipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(row("BOX9_SSN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        val = SSN + " " + StringUtil.GetLeft(row("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(row("LASTNAME"), 41)
                        .Description = val
                    End With
                    ' The key is not rebuilt here. The value built for Description is trimmed and
                    ' used for the lookup, which gives the same text as in Modify.
                    val = val.Trim
                    Dim objParamList(2) As SqlParameter
                    objParamList(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    objParamList(1) = New SqlParameter("@Number", val)
                    Dim rcntSet As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParamList)
                    Dim rcntTable As DataTable = rcntSet.Tables(0)
                    If rcntTable.Rows.Count > 0 Then
                        row("Error") = rcntTable.Rows(0)(0)
                        currRecipientVm.Id = rcntTable.Rows(0)(0)
                        currRecipientVm.BusinessEntityId = rcntTable.Rows(0)(1)

                        currRecipientVm.Update()
                    Else
                        Dim objPars(5) As SqlParameter
                        objPars(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(SSN))
                        objPars(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                        objPars(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        objPars(3) = New SqlParameter("@CompanyName", "")
                        objPars(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dsVmP As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", objPars)
                        'Add recipientEntity record 
                        If dsVmP.Tables(0).Rows.Count > 0 Then
                            Dim objPar(2) As SqlParameter
                            objPar(0) = New SqlParameter("@RecipientEntityId", dsVmP.Tables(0).Rows(0)(0))
                            objPar(1) = New SqlParameter("@FullName", val)
                            Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", objPar)
                            row("Error") = dsRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = dsRecipient.Tables(0).Rows(0)(0)
                            currRecipientVm.BusinessEntityId = dsVmP.Tables(0).Rows(0)(0)
                        End If
                        currRecipientVm.Update()
                    End If
                    Id = Id + 1
                End If
            Next
            Me._Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.MsgBoxOKOnly + MyMsg.FlagType.MsgBoxError + MyMsg.FlagType.MsgBoxSetForeground + MyMsg.FlagType.MsgBoxDefaultButton2)
        End Try
        If rsltLst.Count > 0 Then
            rslt = rsltLst
        End If
        Return rslt
    End Function              'Update

    ''' <summary>
    ''' This override does no work and always returns an empty string. Rows are saved by Modify or
    ''' Update and by UpdateTaxForm.
    ''' </summary>
    Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function 'SaveData

    ''' <summary>
    ''' Replaces "Error" with the recipient id for every row whose encrypted SSN-first-last key matches an
    ''' existing recipient of this filer. Rows with no match get 0, which UpdateTaxForm skips.
    ''' </summary>
    Overrides Sub PrepareData()
        Dim First As String
        Dim Last As String
        Dim SSN As String
        Dim val As String
        Dim dt As DataTable

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' The whole BOX9_SSN is encrypted here, while Modify and Update cut the SSN to 11
                ' characters for their keys.
                SSN = DataEncryption.Encrypt(DtImportedExcel.Rows(i).Item("BOX9_SSN").ToString)
                First = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString
                Last = DtImportedExcel.Rows(i).Item("LASTNAME").ToString
                val = SSN + " " + First + " " + Last
                val = val.Trim
                Dim objParamList(2) As SqlParameter
                objParamList(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                objParamList(1) = New SqlParameter("@Number", val)
                dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", objParamList).Tables(0)
                If dt.Rows.Count > 0 Then
                    DtImportedExcel.Rows(i).Item("Error") = dt.Rows(0)(0)
                Else
                    ' Every row is rewritten, including rows labelled "2", so any earlier Error
                    ' value is gone after this call.
                    DtImportedExcel.Rows(i).Item("Error") = "0"
                End If
            Next
        Catch ex As Exception
            ' A lookup failure shows a message and leaves the remaining rows with their previous
            ' Error values.
            MsgBox(ex.Message)
        End Try
        Return
    End Sub 'PrepareData

    ''' <summary>
    ''' Saves one W-2G form per row through SaveFormW2G. Each row's "Error" must hold a recipient id
    ''' by now, or 0 for a row that gets no form. A value CInt cannot read throws, which shows a
    ''' message and stops the remaining rows.
    ''' </summary>
    Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim rslt As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows
                Dim ClientId As String
                Dim val As Integer
                ' A row whose Error is "0" gets no form. An empty Error makes CInt throw, which
                ' ends the loop through the catch.
                val = CInt(Trim(row("Error").ToString))
                If val = 0 Then Continue For
                ' The new form takes the next ClientId after the one of the recipient's newest form.
                ' For example, "3" gives 4, and a recipient with no forms starts at 1.
                ClientId = _Context.IrsFormDataW2g.Where(Function(form) form.RecipientId = val).OrderByDescending(Function(form) form.Id).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()
                If String.IsNullOrWhiteSpace(ClientId) Then
                    ClientId = 1
                Else
                    ' Int32.Parse throws for a stored ClientId that is not a whole number, which
                    ' stops the remaining rows.
                    ClientId = Int32.Parse(ClientId) + 1
                End If

                Dim errorMsgAll As String() = row.ToString.Split("|")
                Dim objParamList(30) As SqlParameter
                objParamList(0) = New SqlParameter("@IsEFIle", "False")
                objParamList(1) = New SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                ' Amounts and text fields are passed as strings cut by GetLeft, so each
                ' parameter's type is inferred from a string value.
                objParamList(2) = New SqlParameter("@AmtReportWinnings", StringUtil.GetLeft(row("BOX1").ToString, 14))
                ' BOX2 goes through GetDateTimeStr, so a date it can parse is sent in the current
                ' culture's short date form, and any other text is sent as typed.
                objParamList(3) = New SqlParameter("@DateWon", GetDateTimeStr(row("BOX2").ToString))
                objParamList(4) = New SqlParameter("@WagerType", StringUtil.GetLeft(row("BOX3"), 1))
                objParamList(5) = New SqlParameter("@AmtFederalTax", StringUtil.GetLeft(row("BOX4").ToString, 14))
                objParamList(6) = New SqlParameter("@TransactionName", StringUtil.GetLeft(row("BOX5"), 20))
                objParamList(7) = New SqlParameter("@RaceName", StringUtil.GetLeft(row("BOX6"), 20))
                objParamList(8) = New SqlParameter("@AmtWagerWinnings", StringUtil.GetLeft(row("BOX7").ToString, 14))
                objParamList(9) = New SqlParameter("@CashierNumber", StringUtil.GetLeft(row("BOX8"), 20))
                objParamList(10) = New SqlParameter("@WindowNumber", StringUtil.GetLeft(row("BOX10"), 20))
                objParamList(11) = New SqlParameter("@FirstId", StringUtil.GetLeft(row("BOX11"), 20))
                objParamList(12) = New SqlParameter("@SecondId", StringUtil.GetLeft(row("BOX12"), 20))
                objParamList(13) = New SqlParameter("@StateName", StringUtil.GetLeft(row("STATE_NAME"), 2))
                objParamList(14) = New SqlParameter("@StateId", StringUtil.GetLeft(row("STATE_ID"), 20))
                objParamList(15) = New SqlParameter("@StateWinnings", StringUtil.GetLeft(row("BOX14").ToString, 14))
                objParamList(16) = New SqlParameter("@StateTaxWithheld", StringUtil.GetLeft(row("BOX15").ToString, 14))
                objParamList(17) = New SqlParameter("@LocalWinnings", StringUtil.GetLeft(row("BOX16").ToString, 14))
                objParamList(18) = New SqlParameter("@LocalTaxWithheld", StringUtil.GetLeft(row("BOX17").ToString, 14))
                objParamList(19) = New SqlParameter("@LocalName", StringUtil.GetLeft(row("BOX18"), 20))
                ' The form's tax year comes from the software tax year, not from the TaxYear
                ' column filled in ValidateExcelData.
                objParamList(21) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                objParamList(22) = New SqlParameter("@IsFinished", "True")
                objParamList(23) = New SqlParameter("@ClientId", ClientId)
                objParamList(25) = New SqlParameter("@IsVoid", "False")
                objParamList(26) = New SqlParameter("@IsPrinted", "False")
                objParamList(27) = New SqlParameter("@IsCorrected", "False")
                objParamList(29) = New SqlParameter("@IsEdit", "False")


                ' One call per row, and each form is written at once, so a failure on a later row
                ' leaves the earlier forms saved.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveFormW2G", objParamList)


            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.MsgBoxOKOnly + MyMsg.FlagType.MsgBoxError + MyMsg.FlagType.MsgBoxSetForeground + MyMsg.FlagType.MsgBoxDefaultButton2)
        End Try
        Return rslt

    End Function 'UpdateTaxForm

    ''' <summary>
    ''' A value that Date.TryParse accepts is rewritten with the current culture's short date
    ''' pattern. Text it rejects, such as "pending", is returned unchanged, and Nothing or an empty
    ''' string gives an empty string.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            Dim dt As Date
            If Date.TryParse(dtStr, dt) Then
                Return dt.ToString("d")
            Else
                Return dtStr
            End If
        Else
            Return String.Empty
        End If
    End Function 'GetDateTimeStr


    ''' <summary>
    ''' Copies one row as text into a new RecipientVM and IrsFormW2GVM and returns the messages from
    ''' W2GValidator.ValidImport. ValidateExcelData reads each key as a label, "|", and a comma list
    ''' of field names. Only the choice between the US and non-US address columns depends on
    ''' COUNTRYCODE.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim rcVm As RecipientVM
        Dim w2 As IrsFormW2GVM
        Dim valFields As W2GValidator
        rcVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, Nothing)

        rcVm.TaxId = drImportedExcel("BOX9_SSN").ToString
        rcVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        rcVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        rcVm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        ' EntityAddress is replaced with a new AddressInfo before the address fields are set, so
        ' no address value from the view model's constructor carries over.
        rcVm.EntityAddress = New AddressInfo
        rcVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        rcVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        rcVm.EntityAddress.City = drImportedExcel("CITY").ToString
        rcVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        rcVm.Phone.Number = drImportedExcel("PHONE").ToString
        ' UCase makes the test case-insensitive, matching the ToLower test that Modify and Update
        ' use when they save.
        If UCase(rcVm.EntityAddress.CountryCode) = "US" Then
            rcVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            rcVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            rcVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            rcVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If
        w2 = New IrsFormW2GVM(rcVm)
        w2.DateWon = GetDateTimeStr(drImportedExcel("BOX2").ToString)
        w2.AmtReportWinnings = StringUtil.GetLeft(drImportedExcel("BOX1"), 14)
        w2.WagerType = StringUtil.GetLeft(drImportedExcel("BOX3"), 2)
        w2.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4"), 14)
        w2.AmtWagerWinnings = StringUtil.GetLeft(drImportedExcel("BOX7"), 14)
        w2.StateWinnings = StringUtil.GetLeft(drImportedExcel("BOX14"), 14)
        w2.StateTaxWithheld = StringUtil.GetLeft(drImportedExcel("BOX15"), 14)
        w2.LocalWinnings = StringUtil.GetLeft(drImportedExcel("BOX16"), 14)
        w2.LocalTaxWithheld = StringUtil.GetLeft(drImportedExcel("BOX17"), 14)
        w2.TransactionName = StringUtil.GetLeft(drImportedExcel("BOX5"), 16)
        w2.RaceName = StringUtil.GetLeft(drImportedExcel("BOX6"), 21)
        w2.CashierNumber = StringUtil.GetLeft(drImportedExcel("BOX8"), 21)
        w2.WindowNumber = StringUtil.GetLeft(drImportedExcel("BOX10"), 21)
        w2.FirstId = StringUtil.GetLeft(drImportedExcel("BOX11"), 21)
        w2.SecondId = StringUtil.GetLeft(drImportedExcel("BOX12"), 21)
        w2.StateName = StringUtil.GetLeft(drImportedExcel("STATE_NAME"), 3)
        w2.StateId = StringUtil.GetLeft(drImportedExcel("STATE_ID"), 16)
        w2.LocalName = StringUtil.GetLeft(drImportedExcel("BOX18"), 21)

        valFields = New W2GValidator
        Return valFields.ValidImport(w2)

    End Function

#End Region 'Excel import methods

End Class 'ExcelImportW2Gvm
