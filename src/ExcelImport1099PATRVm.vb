' Imports a 1099-PATR worksheet into recipient and form records for the current filer, using the
' shared DtImportedExcel and DtError tables from the base class. GetExcelData copies the workbook,
' checks its package Title, reads a fixed cell range through OLE DB and adds bookkeeping columns.
' ValidateExcelData then fills the Error column. GetImportErrorData and SaveToErrorExcel move
' failing rows into DtError and the ErrorExcels table, and DeleteExcelErrorData keeps only clean
' rows. Modify or Update next write recipient ids into Error, and UpdateTaxForm parses them to
' save each form. The Error column holds messages, then status codes, then ids, so these calls
' must run in that order.
Imports LanraNix.Utilities
Imports System.IO
Imports LanraNix.TaxSoftware.Model
Imports DocumentFormat.OpenXml.Packaging
Imports ExcelImportHelper
Imports System.ComponentModel.DataAnnotations
Imports LanraNix.TaxSoftware.Enums
Imports System.Data.OleDb


''' <summary>
''' Differs from the base import only in the worksheet name, instruction row count and range that
''' the constructor sets, and in the form-specific columns the methods read.
''' </summary>
Public Class ExcelImport1099PATRvm
    Inherits _BaseExcelImport

#Region "Variables"
    Private _vm As FilerVm
    ''' <summary>
    ''' Passed to each RecipientVM built in Modify, Update and ValidateFields. SetVmMdiHost takes an
    ''' Object and converts it on assignment, so a value of another type fails there.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM

    Private _currRecipientVm As RecipientVM
#End Region

#Region "Properties"
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = value
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    '.........excel import begin..............'
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Used both to size the read range in GetExcelData and to decide how many rows
    ''' RemoveImportInstructionRows drops.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    ''' <summary>
    ''' StartCell and EndCell bound the OLE DB range; EndCell is only built inside GetExcelData from
    ''' the requested record count.
    ''' </summary>
    Protected Property StartCell As String
    Protected Property EndCell As String
    Public Shared Property Message As String
#End Region


    ''' <summary>
    ''' One instruction row is the header row that OLE DB turns into column names, so the data rows
    ''' start directly under A1.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099PATR"
        CountOfInstructionRows = 1
        FirstRow = "A1:AB1"
        StartCell = "A1"
    End Sub
    ''' <summary>
    ''' Left empty because the constructor already assigns every setting this import uses.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Returns String.Empty on success or a message for the user, and passes the table back through
    ''' excelDataTable. For example, a request for 50 records gives EndCell "AB51" and the query
    ''' "SELECT * FROM [1099PATR$A1:AB51]". Row 1 becomes the header, which leaves up to 50 data
    ''' rows.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            ' Each import overwrites the same excel.xlsx in a Temp folder beside the executable.
            ' That folder must already exist for FileCopy to succeed, and an IO error here is not
            ' caught by the OleDbException handler below.
            Dim wrkFolder As String = "Temp"
            Dim localCopy As String = My.Application.Info.DirectoryPath & "\" & wrkFolder & "\"
            FileCopy(excelFileLocation, localCopy & "excel.xlsx")
            localCopy = localCopy & "excel.xlsx"
            Dim Ssdoc As SpreadsheetDocument

            ' The copy is opened read-only, and any failure to open it as a spreadsheet package
            ' returns the generic wrong-file message.
            Try
                ' Open a SpreadsheetDocument based on a filepath.
                Ssdoc = SpreadsheetDocument.Open(localCopy, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' The package Title is the template marker. A workbook without a Title is rejected,
            ' and the document is closed before OLE DB opens the same file.
            Dim appVersion As String = Ssdoc.PackageProperties.Title
            If appVersion IsNot Nothing Then
                Ssdoc.Close()
                ' Only a Title containing the expected year text goes on to the read. Any other
                ' Title gets the get-the-template message.
                If appVersion.ToString.Contains("2017") Then
                    EndCell = "AB"
                    ' The last row number adds the instruction rows to the requested count, so the
                    ' header row does not use up one of the requested records.
                    EndCell = EndCell & CStr(CountOfRecordsRequested + CountOfInstructionRows)
                    ' HDR=YES makes the first row of the range the column names, which is why
                    ' later code can address cells as TIN, BOX1 or COUNTRYCODE. The connection is
                    ' never opened explicitly; the adapter's Fill opens and closes it.
                    Dim excelCon As New OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", localCopy))
                    ' The zero check runs after the range is built. Returning here leaves the
                    ' local copy in the Temp folder.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    Dim selectSQL = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim daExcel As New OleDb.OleDbDataAdapter(selectSQL, excelCon)
                        ' Clearing removes old rows but keeps the columns, which is why
                        ' CreateImportDataTableFields guards against adding its columns twice.
                        DtImportedExcel.Clear()
                        daExcel.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure to read the range, such as a workbook with no sheet named
                        ' 1099PATR, is reported as a wrong template.
                        Return "Please choose a " & NameOfExcelWorksheet & " template."
                    End Try


                    ' A range with a header but no data rows is treated as a wrong file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    '.................................................
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    '...................
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    Kill(localCopy)
                Else
                    Return "Please get the template and try again."
                End If

            Else
                Ssdoc.Close()
                Return "Please get the template and try again."
            End If
        Catch exception As Data.OleDb.OleDbException
            Debug.Print("Error in the GetExcelData  " & exception.Message)
            If exception.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", exception.Message)
            End If
        End Try

        ' An empty string is the only value that tells the caller the read succeeded.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the Name for a Code in lkupCountries. When no code matches, FirstOrDefault gives
    ''' Nothing, and ToString on it throws, so the catch returns String.Empty. A database failure
    ''' gives the same empty result.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Dim countryName = ""
        Try
            countryName = _Context.lkupCountries.Where(Function(x) x.Code = CountryCode).Select(Function(s) s.Name).FirstOrDefault()

            Return countryName.ToString()
        Catch ex As Exception
            Return String.Empty

        End Try
    End Function

    ''' <summary>
    ''' Removes CountOfInstructionRows - 1 rows from the top, since HDR=YES already took the first
    ''' instruction row as the header. With the value 1 the loop runs from -1 down to 0 and removes
    ''' nothing. With 3 it removes index 1, then index 0. Going backwards keeps the lower indexes
    ''' valid while rows are removed.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If
        For counter As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(counter)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the bookkeeping columns that ValidateExcelData fills for every kept row. The
    ''' Contains("Error") guard stops a second import into the same table from adding duplicate
    ''' columns, which would throw.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only integer column here. The others hold text such as "True",
            ' "False" or "1", which later code compares as strings.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Gives DtError the columns that GetImportErrorData copies and SaveToErrorExcel reads. The
    ''' Error column guard makes the setup run once per table.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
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
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes every 1099-PATR form of the current filer. Any failure is passed on to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        ' A VB array declared with bound 2 has three elements, and only the first two are set
        ' before the stored procedure call.
        Try
            Dim prmtr(2) As SqlClient.SqlParameter

            prmtr(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099PATR")
            prmtr(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", prmtr)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Fills Error for each row and drops blank rows. Results live in DtImportedExcel, and the
    ''' function returns Nothing. An exception shows a message box, leaves the rows processed
    ''' so far changed and returns its message.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the catch block knows at which row the loop stopped.
        Dim counter As Integer = 0
        Try
            Dim formErrorType As String
            For counter = 0 To DtImportedExcel.Rows.Count - 1

                ' StrErrorResult is shared and reset for each row. The "Error |" prefix is what
                ' GetImportErrorData tests through the first five characters.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                '..........................COUNTRY CORRECTION ................
                If DtImportedExcel.Rows(counter)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(counter)("COUNTRYCODE") = "US"
                Else
                    ' A non-blank entry is kept when lkupCountries has that Code. An unknown
                    ' code becomes an empty string.
                    DtImportedExcel.Rows(counter)("COUNTRYCODE") = If(GetCountry(DtImportedExcel.Rows(counter)("COUNTRYCODE").ToString) = String.Empty, String.Empty, DtImportedExcel.Rows(counter)("COUNTRYCODE").ToString)
                End If
                ' TIN_2 is upper-cased and replaced by ExcelUtil.BooleanCheck's result before
                ' validation. UpdateTaxForm later reads this stored value.
                formErrorType = DtImportedExcel.Rows(counter)("TIN_2").ToString.ToUpper
                DtImportedExcel.Rows(counter)("TIN_2") = ExcelUtil.BooleanCheck(formErrorType)
                '.....................................................
                Dim dicValidationResults As Generic.Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(counter))
                For Each keyValuePair As KeyValuePair(Of String, String) In dicValidationResults
                    Dim arrErrorColumns = keyValuePair.Key.Split("|")(1).Split(",")
                    For Each colName As String In arrErrorColumns
                        If DtImportedExcel.Columns.Contains(colName) Then
                            StrValidationResult = keyValuePair.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(counter)("Error") = StrErrorResult
                        End If
                    Next

                Next

                ' A row counts as blank only when all three name fields are empty and validation
                ' left no message. The placeholder values make the later removal loop find it.
                If DtImportedExcel.Rows(counter)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(counter)("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(counter)("NAME2").ToString = String.Empty AndAlso DtImportedExcel.Rows(counter)("Error").ToString = String.Empty Then

                    DtImportedExcel.Rows(counter)("Error") = "Blank"
                    DtImportedExcel.Rows(counter)("TIN") = "Blank"
                    DtImportedExcel.Rows(counter)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(counter)("NAME2") = "Name_Missing"


                End If

            Next
            Threading.Thread.Sleep(100)
            '...................... remove the blank rows...
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next
            ' Every remaining row gets these values, including rows with errors. This lets
            ' GetImportErrorData copy FilerId and FileType, and Modify and Update require ClientId
            ' "1". TaxYear here is a fixed string, while UpdateTaxForm sends
            ' _BaseVM.SoftwareTaxYear.
            For import As Integer = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(import)("IsVoid") = "False"
                DtImportedExcel.Rows(import)("IsCorrected") = "False"
                DtImportedExcel.Rows(import)("TaxYear") = "2017"
                DtImportedExcel.Rows(import)("IsPrinted") = "False"
                DtImportedExcel.Rows(import)("ClientId") = "1"
                DtImportedExcel.Rows(import)("IsEfile") = "False"
                DtImportedExcel.Rows(import)("IsFinished") = "True"
                DtImportedExcel.Rows(import)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(import)("FileType") = NameOfExcelWorksheet
            Next

            ' Only DefaultView is sorted. The Rows collection keeps its original order, and every
            ' later loop walks Rows.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = counter To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Copies rows whose Error starts with "Error" into DtError and passes DtError itself back by
    ''' reference. The five-character test expects every non-empty Error to be at least five
    ''' characters long, as ValidateExcelData leaves them. The function returns String.Empty on both
    ''' success and failure, and a failure is shown only in a message box.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim strError As String
            Dim drError As DataRow = DtError.NewRow()

            For counter As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strError = String.Empty
                strError = DtImportedExcel.Rows(counter)("Error").ToString
                If strError.Length > 0 AndAlso strError.Substring(0, 5) = "Error" Then
                    drError = DtError.NewRow()
                    drError("FilerId") = DtImportedExcel.Rows(counter)("FilerId")
                    drError("TIN") = DtImportedExcel.Rows(counter)("TIN").ToString
                    drError("FIRSTNAME") = DtImportedExcel.Rows(counter)("FIRSTNAME").ToString
                    drError("LASTNAME") = DtImportedExcel.Rows(counter)("LASTNAME").ToString
                    drError("NAME2") = DtImportedExcel.Rows(counter)("NAME2").ToString
                    drError("ADDRESS1") = DtImportedExcel.Rows(counter)("ADDRESS1").ToString
                    drError("ADDRESS2") = DtImportedExcel.Rows(counter)("ADDRESS2").ToString
                    drError("CITY") = DtImportedExcel.Rows(counter)("CITY").ToString
                    drError("STATE") = DtImportedExcel.Rows(counter)("STATE").ToString
                    drError("ZIP") = DtImportedExcel.Rows(counter)("ZIP").ToString
                    drError("FileType") = DtImportedExcel.Rows(counter)("FileType").ToString
                    drError("Error") = DtImportedExcel.Rows(counter)("Error").ToString
                    DtError.Rows.Add(drError)
                End If
            Next
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row that still has any Error text, then marks the rest "1". Each remaining row
    ''' is then looked up by "TIN FIRSTNAME LASTNAME NAME2", trimmed only at the ends. For TIN "99",
    ''' FIRSTNAME "Ann", an empty LASTNAME and NAME2 "Co", the key is "99 Ann  Co", with the inner
    ''' double space kept. A match changes the mark to "2", and Modify and Update skip such rows.
    ''' The function returns msg, which is never assigned, and a lookup failure is shown in a
    ''' message box.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim msg As String
        Dim tin As String
        Dim firstName As String
        Dim lastName As String
        Dim middleName As String
        Dim name2 As String

        For counter As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(counter)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(counter)
            End If
        Next
        ' Rows that survive get "1" so that Modify and Update can pick them out. A match in the
        ' next loop overwrites this mark.
        For counter As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(counter)("Error") = "1"
        Next

        tin = String.Empty
        firstName = String.Empty
        lastName = String.Empty
        middleName = String.Empty
        name2 = String.Empty
        Try
            For counter As Integer = 0 To DtImportedExcel.Rows.Count - 1
                tin = DtImportedExcel.Rows(counter)("TIN").ToString
                firstName = DtImportedExcel.Rows(counter)("FIRSTNAME").ToString
                lastName = DtImportedExcel.Rows(counter)("LASTNAME").ToString
                name2 = DtImportedExcel.Rows(counter)("NAME2").ToString
                Dim fullName As String = tin & " " & firstName & " " & lastName & " " & name2
                fullName = fullName.Trim
                Dim prmtr(2) As SqlClient.SqlParameter
                prmtr(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                prmtr(1) = New SqlClient.SqlParameter("@Number", fullName)
                If DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", prmtr).Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(counter)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' The filer's earlier error rows are removed and saved before the Try, so a failure there goes
    ''' to the caller and nothing new is added. The new rows are then added from the last DtError
    ''' row to the first and numbered from 1. With three rows, index 2 gets RecordCountPerFiler 1
    ''' and index 0 gets 3. Each added row is saved at once, so a failure keeps the rows already
    ''' saved.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Dim msg As String
        '..............the obsoleted record from errorexcel is deleted firstly.....................
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()
        '............ then the new error records are inserted...................
        Try
            Dim errorRow As Integer
            Dim iErrorCount As Integer

            Dim objError As ErrorExcel

            errorRow = DtError.Rows.Count - 1
            iErrorCount = 0
            For counter As Integer = errorRow To 0 Step -1
                iErrorCount = iErrorCount + 1
                objError = New ErrorExcel()
                objError.FilerId = CurrFilerVm.Id.ToString
                objError.RecordCountPerFiler = iErrorCount
                objError.TaxId = DtError.Rows(counter)("TIN").ToString
                objError.FirstName = DtError.Rows(counter)("FIRSTNAME").ToString
                objError.LastName = DtError.Rows(counter)("LASTNAME").ToString
                objError.Address1 = DtError.Rows(counter)("ADDRESS1").ToString
                objError.Address2 = DtError.Rows(counter)("ADDRESS2").ToString
                objError.CompanyName = DtError.Rows(counter)("NAME2").ToString
                objError.City = DtError.Rows(counter)("CITY").ToString
                objError.State = DtError.Rows(counter)("STATE").ToString
                objError.Zip = DtError.Rows(counter)("ZIP").ToString
                objError.FileType = DtError.Rows(counter)("FileType").ToString
                objError.ValidationError = DtError.Rows(counter)("Error").ToString
                _Context.ErrorExcels.Add(objError)
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If

            Next
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return msg
    End Function

    ''' <summary>
    ''' For each row with Error "1" and ClientId "1", builds a RecipientVM with each field cut to
    ''' its length limit. It first looks the recipient up by the trimmed name key. A match writes
    ''' the recipient id into Error and updates the record. Otherwise it looks up a business entity
    ''' by the encrypted TIN and names. If one is found, UpdateRecipient returns the recipient id.
    ''' The function returns Nothing on success, or one "Save Recipient Records" entry after a
    ''' failure.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        '' modification of the recipients table 
        Dim dicErrorMsgs As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
        Dim dicModify As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
        Try

            Dim TIN As String = String.Empty
            Dim rowlist() As String
            Dim FullName As String = String.Empty
            Dim counter As Integer = 0
            For Each row In DtImportedExcel.Rows
                rowlist = row.ToString.Split("|")
                If row("Error") = "1" Then
                    If row("ClientId") = "1" Then
                        counter = 0
                        ' This TIN, cut to 11 characters, goes into the lookup key and the
                        ' encrypted tax id, while .TaxId below keeps up to 12 characters.
                        TIN = StringUtil.GetLeft(row("TIN"), 11)

                        Dim rcVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)


                        With rcVm
                            .EntityName2 = (StringUtil.GetLeft(row("NAME2"), 41))
                            .EntityAddress.AddressLine1 = (StringUtil.GetLeft(row("ADDRESS1"), 41))
                            .EntityAddress.AddressLine2 = (StringUtil.GetLeft(row("ADDRESS2"), 41))
                            .EntityAddress.City = (StringUtil.GetLeft(row("CITY"), 41))
                            .EntityAddress.CountryCode = (StringUtil.GetLeft(row("COUNTRYCODE"), 2))

                            ' The comparison is case-insensitive, so "us" and "US" both use STATE
                            ' and ZIP. Any other code, including the empty string left for an
                            ' unknown country, uses PROVINCE and POSTALCODE.
                            If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower() = "us" Then
                                .EntityAddress.StateOrProvince = (StringUtil.GetLeft(row("STATE"), 3))
                                .EntityAddress.PostalCode = (StringUtil.GetLeft(row("ZIP"), 11)) ' for update or insert of bus Entity

                            Else
                                .EntityAddress.StateOrProvince = (StringUtil.GetLeft(row("PROVINCE"), 21))
                                .EntityAddress.PostalCode = (StringUtil.GetLeft(row("POSTALCODE"), 16)) ' for update or insert of bus Entity

                            End If

                            .Phone.Number = (StringUtil.GetLeft(row("PHONE"), 16)) ' for update or insert of bus Entity

                            .TaxId = (StringUtil.GetLeft(row("TIN"), 12))
                            .PersonNameLast = (StringUtil.GetLeft(row("LASTNAME"), 41))
                            .PersonNameFirst = (StringUtil.GetLeft(row("FIRSTNAME"), 41))
                            .PersonNameMiddle = (StringUtil.GetLeft(row("MIDNAME"), 2))
                            .PersonNameSuffix = (StringUtil.GetLeft(row("SUFFIX"), 4))

                            ' Description takes the untrimmed key, while the copy built next is
                            ' trimmed before it is sent as @Number.
                            FullName = TIN & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)
                            .Description = FullName
                        End With

                        FullName = TIN & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)
                        FullName = FullName.Trim ' remove spaces
                        Dim prmtr(2) As SqlClient.SqlParameter
                        prmtr(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        prmtr(1) = New SqlClient.SqlParameter("@Number", FullName)
                        Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", prmtr).Tables(0)

                        ' A match stores the recipient id from the first column and the business
                        ' entity id from the second before Update runs. The id in Error is what
                        ' UpdateTaxForm parses.
                        If dt.Rows.Count > 0 Then
                            row("Error") = dt.Rows(0)(0)
                            rcVm.Id = CInt(dt.Rows(0)(0))
                            rcVm.BusinessEntityId = CInt(dt.Rows(0)(1))
                            rcVm.Update()
                        Else
                            Dim prmtrRe(5) As SqlClient.SqlParameter

                            prmtrRe(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(TIN))
                            ' Column names are looked up case-insensitively by the DataRow
                            ' indexer, so "FirstName" here reads the same FIRSTNAME column used
                            ' above.
                            prmtrRe(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FirstName"), 41))
                            prmtrRe(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                            prmtrRe(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("NAME2"), 41))
                            prmtrRe(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                            dt = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", prmtrRe).Tables(0)

                            ' When no entity matches either, Error keeps "1" and rcVm.Update runs
                            ' without an id taken from the database.
                            If dt.Rows.Count > 0 Then
                                Dim prmtrRecipient(2) As SqlClient.SqlParameter
                                prmtrRecipient(0) = New SqlClient.SqlParameter("@RecipientEntityId", dt.Rows(0)(0))
                                prmtrRecipient(1) = New SqlClient.SqlParameter("@FullName", FullName)

                                Dim dts As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", prmtrRecipient)

                                row("Error") = dts.Tables(0).Rows(0)(0)
                                rcVm.Id = CInt(dts.Tables(0).Rows(0)(0))
                                rcVm.BusinessEntityId = CInt(dt.Rows(0)(0))
                            End If
                            rcVm.Update()
                        End If

                        counter += 1

                    End If
                End If
            Next
            ' Saves whatever the shared context is tracking after all rows are processed. A
            ' failure inside the loop skips this save.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            dicErrorMsgs("Save Recipient Records") = ex.Message
        End Try

        If dicErrorMsgs.Count > 0 Then
            Return dicErrorMsgs
        End If
        Return Nothing
    End Function

    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        '' modification of the recipients table 
        Dim dicErrorMsgs As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
        Dim dicModify As Generic.Dictionary(Of String, String) = New Generic.Dictionary(Of String, String)
        Try
            Dim TIN As String = String.Empty
            Dim rowlist() As String
            Dim FullName As String = String.Empty
            Dim counter As Integer = 0
            For Each row In DtImportedExcel.Rows
                rowlist = row.ToString.Split("|")
                If row("Error") = "1" Then
                    If row("ClientId") = "1" Then
                        counter = 0
                        TIN = StringUtil.GetLeft(row("TIN"), 11)

                        Dim rcVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                        With rcVm
                            .EntityName2 = (StringUtil.GetLeft(row("NAME2"), 41))
                            .EntityAddress.AddressLine1 = (StringUtil.GetLeft(row("ADDRESS1"), 41))
                            .EntityAddress.AddressLine2 = (StringUtil.GetLeft(row("ADDRESS2"), 41))
                            .EntityAddress.City = (StringUtil.GetLeft(row("CITY"), 41))
                            .EntityAddress.CountryCode = (StringUtil.GetLeft(row("COUNTRYCODE"), 2))

                            If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower() = "us" Then
                                .EntityAddress.StateOrProvince = (StringUtil.GetLeft(row("STATE"), 3))
                                .EntityAddress.PostalCode = (StringUtil.GetLeft(row("ZIP"), 11))  '' for update or insert of bus Entity

                            Else
                                .EntityAddress.StateOrProvince = (StringUtil.GetLeft(row("PROVINCE"), 21))
                                .EntityAddress.PostalCode = (StringUtil.GetLeft(row("POSTALCODE"), 16))

                            End If

                            .Phone.Number = (StringUtil.GetLeft(row("PHONE"), 16)) '' for update or insert of bus Entity

                            .TaxId = (StringUtil.GetLeft(row("TIN"), 12))
                            .PersonNameLast = (StringUtil.GetLeft(row("LASTNAME"), 41))
                            .PersonNameFirst = (StringUtil.GetLeft(row("FIRSTNAME"), 41))
                            .PersonNameMiddle = (StringUtil.GetLeft(row("MIDNAME"), 2))
                            .PersonNameSuffix = (StringUtil.GetLeft(row("SUFFIX"), 4))
                            FullName = TIN & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)

                            .Description = FullName
                        End With

                        Dim prmtr(2) As SqlClient.SqlParameter
                        prmtr(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        prmtr(1) = New SqlClient.SqlParameter("@Number", FullName)

                        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", prmtr)
                        Dim dt As DataTable = ds.Tables(0)

                        If dt.Rows.Count > 0 Then
                            ' The recipient id written into Error is what UpdateTaxForm later
                            ' turns into @RecipientId.
                            row("Error") = ds.Tables(0).Rows(0)(0)
                            rcVm.Id = dt.Rows(0)(0)
                            rcVm.BusinessEntityId = dt.Rows(0)(1)
                            rcVm.Update()
                        Else

                            Dim parmtrRe(5) As SqlClient.SqlParameter

                            parmtrRe(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(TIN))
                            parmtrRe(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                            parmtrRe(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                            parmtrRe(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("NAME2"), 41))

                            parmtrRe(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                            Dim ds2 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", parmtrRe)

                            Dim dt2 As DataTable = ds2.Tables(0)

                            If dt2.Rows.Count > 0 Then
                                Dim prmtr2(2) As SqlClient.SqlParameter
                                prmtr2(0) = New SqlClient.SqlParameter("@RecipientEntityId", dt2.Rows(0)(0))
                                prmtr2(1) = New SqlClient.SqlParameter("@FullName", FullName)

                                Dim ds4 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", prmtr2)
                                row("Error") = ds4.Tables(0).Rows(0)(0)
                                rcVm.Id = ds4.Tables(0).Rows(0)(0)  ' PKID in RecipientVM
                                rcVm.BusinessEntityId = dt2.Rows(0)(0)  ' BusEntId foreign key 
                            End If
                            ' Runs whether or not the entity lookup matched. Only a match replaces
                            ' the id and business entity id assigned by the constructor.
                            rcVm.Update()
                        End If

                        counter += 1

                    End If
                End If

            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            dicErrorMsgs("Save Recipient Records") = ex.Message
        End Try

        If dicErrorMsgs.Count > 0 Then
            Return dicErrorMsgs
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Does nothing and returns String.Empty. The form rows are saved by UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String


        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the matching recipient id into Error for every row whose trimmed key is found. Rows
    ''' with no match keep their previous Error value. A failure shows a message box, and the rows
    ''' already processed keep their new values.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim TIN As String
            Dim FirstName As String
            Dim LastName As String
            Dim CompanyName As String
            Dim FullName As String
            For counter As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel(counter).Item("TIN").ToString()
                FirstName = DtImportedExcel(counter).Item("FIRSTNAME").ToString()
                LastName = DtImportedExcel(counter).Item("LASTNAME").ToString()
                CompanyName = DtImportedExcel(counter).Item("NAME2").ToString()
                FullName = TIN & " " & FirstName & " " & LastName & " " & CompanyName
                FullName = FullName.Trim
                Dim prmtr(2) As SqlClient.SqlParameter
                prmtr(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                prmtr(1) = New SqlClient.SqlParameter("@Number", FullName)
                Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", prmtr).Tables(0)

                If dt.Rows.Count > 0 Then
                    DtImportedExcel(counter).Item("Error") = dt.Rows(0)(0)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Every row in DtImportedExcel must hold an integer recipient id in Error by now. Each row
    ''' saves one form through SaveForm1099patr, using the next ClientId for its recipient. A
    ''' failure shows a message box, the rows saved before it stay saved, and the function returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows


                Dim recipientId As Integer = CInt(Trim(row("Error").ToString))

                ' Sorting by length first and then by text gives the numeric maximum for digit
                ' strings without leading zeros. With "9" and "10", "10" comes first, so the next
                ' id is "11". A plain text sort would have picked "9".
                Dim clientId As String = (From form In _Context.IrsFormData1099Patr Where form.RecipientId = recipientId Order By form.ClientId.Length Descending, form.ClientId Descending).Take(1).Select(Function(form) form.ClientId).FirstOrDefault

                ' With no earlier form the id starts at 1, stored as the string "1". A non-numeric
                ' stored id makes Integer.Parse throw, which ends the loop in the catch.
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(clientId) + 1
                End If

                Dim rowlist() As String = row.ToString.Split("|")

                ' The bound 22 gives 23 elements, and only the first 22 are filled.
                Dim sarrParam(22) As SqlClient.SqlParameter

                sarrParam(0) = New SqlClient.SqlParameter("@IsEFIle", "False")
                sarrParam(1) = New SqlClient.SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                ' An empty TIN_2 is sent as "False". Any other value is upper-cased and cut to
                ' five characters, so "TRUE" and "FALSE" pass unchanged.
                sarrParam(2) = New SqlClient.SqlParameter("@IsSecondTaxIdNoticed", StringUtil.GetLeft(If(UCase(row("TIN_2").ToString) = "", "False", UCase(row("TIN_2").ToString)), 5))    ' FALSE if empty
                'Decimal (10, 2) = NULL
                sarrParam(3) = New SqlClient.SqlParameter("@AmtPatronage", StringUtil.GetLeft(row("BOX1"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(4) = New SqlClient.SqlParameter("@AmtNonPatronage", StringUtil.GetLeft(row("BOX2"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(5) = New SqlClient.SqlParameter("@AmtPerUnit", StringUtil.GetLeft(row("BOX3"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(6) = New SqlClient.SqlParameter("@AmtFederalTax", StringUtil.GetLeft(row("BOX4"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(7) = New SqlClient.SqlParameter("@AmtRedemption", StringUtil.GetLeft(row("BOX5"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(8) = New SqlClient.SqlParameter("@AmtDomestic", StringUtil.GetLeft(row("BOX6"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(9) = New SqlClient.SqlParameter("@AmtInvestment", StringUtil.GetLeft(row("BOX7"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(10) = New SqlClient.SqlParameter("@AmtWorkCredit", StringUtil.GetLeft(row("BOX8"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(11) = New SqlClient.SqlParameter("@AmtAdjustment", StringUtil.GetLeft(row("BOX9"), 14))
                'Decimal (10, 2) = NULL
                sarrParam(12) = New SqlClient.SqlParameter("@AmtOtherCredits", StringUtil.GetLeft(row("BOX10"), 14))


                'OtherCredits' Char (15) NULL 
                sarrParam(13) = New SqlClient.SqlParameter("@OtherCredits", StringUtil.GetLeft(row("BOX10_Notes"), 15))


                ' The tax year comes from _BaseVM.SoftwareTaxYear, not from the TaxYear column
                ' filled during validation.
                sarrParam(14) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                sarrParam(15) = New SqlClient.SqlParameter("@IsFinished", "True")
                sarrParam(16) = New SqlClient.SqlParameter("@ClientId", clientId) '= 1, increment if greater than one
                sarrParam(17) = New SqlClient.SqlParameter("@IsVoid", "False")
                sarrParam(18) = New SqlClient.SqlParameter("@IsPrinted", "False")
                sarrParam(19) = New SqlClient.SqlParameter("@IsCorrected", "False")
                sarrParam(20) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20))
                sarrParam(21) = New SqlClient.SqlParameter("@IsEdit", "False")


                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099patr", sarrParam)

            Next
        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

    End Function

    ''' <summary>
    ''' Numeric text is read as an OLE Automation date serial. Other text is parsed as a date, and
    ''' text that fails to parse gets a fixed fallback date. Blank input returns String.Empty. The
    ''' Date results are turned into strings on assignment, so a serial with no time part gives only
    ''' the date. A serial outside the Int32 range throws OverflowException to the caller.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        Dim numDate As Double
        Dim i2 As Integer

        If String.IsNullOrWhiteSpace(dtStr) Then
            GetDateTimeStr = String.Empty
        Else
            If (IsNumeric(dtStr)) Then
                ' Fix drops the time fraction of a serial.
                i2 = Convert.ToInt32(Fix(CDbl(dtStr)))
                ' Formatting an integer with "d" writes its plain decimal digits, so numDate
                ' equals the truncated serial.
                numDate = CDbl(i2.ToString("d"))
                GetDateTimeStr = DateTime.FromOADate(numDate)

            Else
                Dim numDate2 As DateTime
                Dim conversionsucceeded As Boolean = DateTime.TryParse(dtStr, numDate2)
                If (conversionsucceeded) Then
                    GetDateTimeStr = numDate2.ToString("d")
                Else
                    GetDateTimeStr = DateTime.Parse("2020-1-1")

                End If 'numDate2 has the DateTime value
            End If

        End If

    End Function

    ''' <summary>
    ''' Builds a throwaway RecipientVM and IrsForm1099PATRVM from one row so the 1099-PATR validator
    ''' can check them. It returns the validator's dictionary, whose key format ValidateExcelData
    ''' parses. A new AddressInfo is assigned before the address fields are set, so each row starts
    ''' from an empty address.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Generic.Dictionary(Of String, String)

        Dim newRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        newRecipientVm.TaxId = drImportedExcel("TIN").ToString
        newRecipientVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        newRecipientVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        newRecipientVm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        newRecipientVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        newRecipientVm.EntityAddress = New AddressInfo
        newRecipientVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        newRecipientVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        newRecipientVm.EntityAddress.City = drImportedExcel("CITY").ToString
        newRecipientVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        newRecipientVm.EntityName2 = drImportedExcel("NAME2").ToString

        newRecipientVm.Phone.Number = drImportedExcel("PHONE").ToString
        ' This uses the same rule as Modify and Update, so the fields validated here are the ones
        ' that are later saved.
        If UCase(newRecipientVm.EntityAddress.CountryCode) = "US" Then
            newRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            newRecipientVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            newRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            newRecipientVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        Dim newFormVm As New IrsForm1099PATRVM(newRecipientVm)
        With newFormVm

            ' The amounts get the same 14-character cut that UpdateTaxForm applies before saving.
            .AmtPatronage = StringUtil.GetLeft(drImportedExcel("BOX1"), 14)
            .AmtNonPatronage = StringUtil.GetLeft(drImportedExcel("BOX2"), 14)
            .AmtPerUnit = StringUtil.GetLeft(drImportedExcel("BOX3"), 14)
            .AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4"), 14)
            .AmtRedemption = StringUtil.GetLeft(drImportedExcel("BOX5"), 14)
            .AmtDomestic = StringUtil.GetLeft(drImportedExcel("BOX6"), 14)
            .AmtInvestment = StringUtil.GetLeft(drImportedExcel("BOX7"), 14)
            .AmtWorkCredit = StringUtil.GetLeft(drImportedExcel("BOX8"), 14)
            .AmtAdjustment = StringUtil.GetLeft(drImportedExcel("BOX9"), 14)
            .AmtOtherCredits = StringUtil.GetLeft(drImportedExcel("BOX10"), 14)
            .OtherCredits = StringUtil.GetLeft(drImportedExcel("BOX10_Notes"), 15)

        End With

        Dim validators As New TaxSoftware.ViewModel.Validation.FormValidation._1099PATRValidator
        Return validators.ValidImport(newFormVm)
    End Function

End Class
