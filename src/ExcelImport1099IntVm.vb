' Imports the 1099-INT worksheet of an Excel template for one filer into the database.
' GetExcelData copies the workbook to a Temp folder, checks its package title, reads the sheet
' through OLE DB into DtImportedExcel and strips the instruction rows. ValidateExcelData then
' normalizes each row, records validation messages in the Error column and drops rows with no
' name. Each later step reads the Error values that earlier steps leave and rewrites them, so the
' steps must run in order: GetImportErrorData and SaveToErrorExcel report failing rows,
' DeleteExcelErrorData removes them and marks existing keys, Modify or Update save recipients,
' PrepareData stores recipient ids, and UpdateTaxForm writes the forms.
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.OleDb
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.ViewModel.Validation

''' <summary>
''' Imports the "1099INT" worksheet for one filer. The "Error" column carries each row's state
''' from step to step: "Error |..." for validation messages, "Blank" for rows with no name, "1"
''' for a valid row, "2" for a valid row whose recipient key already exists, and finally a
''' recipient id (0 when none is found) that UpdateTaxForm parses as an integer.
''' </summary>
Public Class ExcelImport1099IntVm
    Inherits _BaseExcelImport


    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model passed to every RecipientVM built in ValidateFields, Modify and Update; it
    ''' stays Nothing unless SetVmMdiHost is set first.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' Takes Object and assigns it to an MdiHostVM field, so a value of another type fails with a
    ''' cast error at run time rather than at compile time.
    ''' </summary>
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


    ''' <summary>
    ''' Shared, so one Message value is seen by every instance of this class.
    ''' </summary>
    Private Shared _Message As String

    ''' <summary>
    ''' Worksheet name used in the OLE DB table name, in the FileType column of every kept row and
    ''' in the "choose a template" message.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Number of spreadsheet rows above the data, header included; it sizes both the range read in
    ''' GetExcelData and the rows deleted in RemoveImportInstructionRows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    Protected Property StartCell As String
    ''' <summary>
    ''' Built in GetExcelData as column AM plus the last row number to read.
    ''' </summary>
    Protected Property EndCell As String

    Public Shared Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value

        End Set
    End Property

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        ' These are needed in the import instructions, so they are already defined
        Me.NameOfExcelWorksheet = "1099INT"
        ' Nine rows: the header row, which OLE DB turns into column names, plus eight instruction
        ' rows that RemoveImportInstructionRows deletes.
        Me.CountOfInstructionRows = 9 'MTG num rows + heading

        'This will be used in loading the worksheet
        Me.FirstRow = "A1:AN1"
        ' Top-left of the range read; with HDR=YES the row it starts on supplies the column names.
        Me.StartCell = "A1"
    End Sub
    ''' <summary>
    ''' Returns CountryCode unchanged when lkupCountries has a row with that code. With no such row,
    ''' FirstOrDefault yields Nothing and calling ToString on it throws, so the result is an empty
    ''' string, as it is for any other failure of the query.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim countryName = (From form In _Context.lkupCountries
            Where form.Code = CountryCode
            Select form.Name).FirstOrDefault.ToString

            Return CountryCode
        Catch ex As Exception
            Return String.Empty

        End Try

    End Function


    ''' <summary>
    ''' Required override; no settings are applied for this import.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' Fills DtImportedExcel from the template and hands the processed table out through
    ''' excelDataTable. Returns an empty string on success, otherwise a message for the user; every
    ''' early Return still passes through the Finally block, which deletes the temporary copy.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String

        Try
            ' This moves it from the user file to the app directory so it can open the file without reading it exclusively
            Const folderName As String = "Temp"
            ' The Temp folder must already exist under the application directory for the copy to
            ' succeed. A failing copy is not an OleDbException, so it leaves this method as an
            ' exception after the Finally block runs.
            Dim executableLocation As String = My.Application.Info.DirectoryPath & "\" & folderName & "\"
            FileCopy(excelFileLocation, executableLocation & "excel.xlsx")
            executableLocation = executableLocation & "excel.xlsx"


            ' leaving the workbook open impacts database interaction 
            Dim SpreadsheetDocument As SpreadsheetDocument
            Try
                ' Opened read-only only to read the package Title, then closed before OLE DB opens
                ' the same copy.
                SpreadsheetDocument = SpreadsheetDocument.Open(executableLocation, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            Dim TheFileTitle = SpreadsheetDocument.PackageProperties.Title
            SpreadsheetDocument.Close()

            If TheFileTitle IsNot Nothing Then

                ' Only a template whose document title contains the software tax year is accepted;
                ' any other title, or no title, gets the "get the template" message.
                If TheFileTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' With 50 records requested the range ends at AM59: row 1 is the header, rows
                    ' 2 to 9 are the instructions and rows 10 to 59 the data. Columns after AM are
                    ' not read.
                    EndCell = "AM"
                    EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)

                    ' HDR=YES makes the first row of the range the column names that the rest of
                    ' this class indexes, such as rfin, f1 or CountryCode.
                    Dim oConn As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", executableLocation))

                    ' Potential problem here if they are cutting and pasting instead of keying the records.   They could clear cells so there would be no row to count.
                    'First worksheet and cell used
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' For 50 records this reads [1099INT$A1:AM59]. A missing sheet or a bad range
                    ' throws inside the inner Try, and the method returns the "choose a template"
                    ' message.
                    Dim strSql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try

                        Dim adapt As New OleDbDataAdapter(strSql, oConn)

                        ' Clear removes rows but keeps columns, so columns added by an earlier
                        ' import stay in place and CreateImportDataTableFields skips adding them
                        ' again.
                        DtImportedExcel.Clear()
                        adapt.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try


                    ' An empty read, even from a template with the right title, is reported as a
                    ' wrong file before any rows are removed.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    ' Instruction rows are removed first, then the working columns are added to
                    ' DtImportedExcel and the report columns to DtError.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    ' The caller receives the table returned by DeleteExtraNum, not
                    ' DtImportedExcel itself.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    'deleting the Temp file created
                    Kill(executableLocation)
                Else
                    Return "Please get the template and try again."
                End If

            Else
                Return "Please get the template and try again."
            End If
        Catch ex As OleDbException
            ' This error code is turned into the "close the file" message; any other OLE DB
            ' failure returns its own text in the message.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)

        Finally
            'deleting the Temp file created
            Dim tempCopy As String = My.Application.Info.DirectoryPath & "\Temp\excel.xlsx"
            ' Checked for existence because the success path has already deleted the copy and a
            ' failed copy may never have created it.
            If System.IO.File.Exists(tempCopy) Then
                Kill(tempCopy)
            End If
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes DataTable rows from CountOfInstructionRows - 2 down to 0, which with 9 is rows 7 to
    ''' 0: the eight instruction rows below the header. Removing from the highest index down keeps
    ''' the lower indexes in place as rows shift.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String

        ' A table with fewer than nine rows is left unchanged and only a message is returned.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < Me.CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else

            ' Should start at the data but just add the top part and they should not impact each other
            For intLoop As Integer = Me.CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(intLoop)
            Next
        End If
        Return String.Empty

    End Function

    ''' <summary>
    ''' Adds the columns the later steps write into. The check on Error makes a repeat call add
    ''' nothing, since adding an existing column name to a DataTable throws.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            If DtImportedExcel.Columns.Contains("Error") Then
            Else
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                ' FilerId is the only added column typed Integer; the others hold text such as
                ' "True", "False" or "1".
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Gives DtError the columns that GetImportErrorData fills and SaveToErrorExcel reads; the
    ''' check on Error again stops a second call from adding duplicates.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            If DtError.Columns.Contains("Error") Then
            Else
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
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes this filer's 1099-INT forms through the stored procedure. A failure is passed on
    ''' to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim Params(2) As SqlParameter
            Params(0) = New SqlParameter("@FormTable", "IrsFormData1099Int")
            Params(1) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(Me.DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", Params)
        Catch ex As Exception
            ' Throw with no operand rethrows the same exception with its stack trace intact.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' This method add data validation in excel file
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Three passes over DtImportedExcel: validate and mark each row, delete rows marked Blank,
        ' then write fixed values on the rest. Returns Nothing on success, and on failure shows
        ' the exception message and returns it.
        Dim flagText As String
        Try
            Dim rowIndex As Integer
            Dim lastRowIndex As Integer = DtImportedExcel.Rows.Count - 1
            rowIndex = 0
            While rowIndex <= lastRowIndex
                ' StrErrorResult is reset to "Error |" for each row, so messages never carry over
                ' between rows; a row with no messages never has Error written and stays empty.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")


                'populate default country for US EN import
                If DtImportedExcel.Rows(rowIndex)("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(rowIndex)("CountryCode") = GetCountry(DtImportedExcel.Rows(rowIndex)("CountryCode").ToString)
                End If

                ' Flags are uppercased before BooleanCheck, and the converted value replaces the
                ' cell that UpdateTaxForm later reads for IsFATCA and IsSecondTaxIdNoted.
                flagText = DtImportedExcel.Rows(rowIndex)("rfatca").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("rfatca") = ExcelUtil.BooleanCheck(flagText)

                flagText = DtImportedExcel.Rows(rowIndex)("r2notice").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("r2notice") = ExcelUtil.BooleanCheck(flagText)

                Dim dic As Dictionary(Of String, String) = Me.ValidateFields(DtImportedExcel.Rows(rowIndex))

                For Each kv As KeyValuePair(Of String, String) In dic
                    ' Each key holds, after its first "|", a comma-separated list of column names.
                    ' For a key like "x|rzip,rstate" the message is appended once for each of
                    ' those names that is a column here; names that are not columns add nothing.
                    Dim keys() As String = kv.Key.Split("|")(1).Split(",")
                    For Each key As String In keys
                        If DtImportedExcel.Columns.Contains(key) Then
                            StrValidationResult = kv.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' Written after every append, so the cell ends holding the whole list,
                            ' for example "Error |first message|second message|".
                            DtImportedExcel.Rows(rowIndex)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' Only a row with no first name, last name or company and no validation error is
                ' marked Blank; a nameless row that failed validation keeps its error text so it
                ' is reported.
                If DtImportedExcel.Rows(rowIndex)("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(rowIndex)("LastName").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(rowIndex)("CompanyName").ToString = String.Empty AndAlso DtImportedExcel.Rows(rowIndex)("Error").ToString = String.Empty Then

                    ' These placeholder values last only until the deletion pass below removes the
                    ' row.
                    DtImportedExcel.Rows(rowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("rfin") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(rowIndex)("CompanyName") = "Name_Missing"

                End If
                rowIndex += 1

            End While

            Thread.Sleep(100)

            ' Walks from the last row back so RemoveAt does not shift rows that are still to be
            ' checked.
            rowIndex = DtImportedExcel.Rows.Count - 1

            'Delete blank record
            While (rowIndex >= 0)
                If DtImportedExcel.Rows(rowIndex)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(rowIndex)
                End If

                rowIndex = rowIndex - 1
            End While

            ' Every remaining row, including those with errors, gets these values;
            ' GetImportErrorData copies FilerId and FileType from them, so it must run after this
            ' method.
            Dim lastKeptRowIndex As Integer = DtImportedExcel.Rows.Count - 1
            rowIndex = 0
            While (rowIndex <= lastKeptRowIndex)
                DtImportedExcel.Rows(rowIndex)("IsVoid") = "False"
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = "False"
                DtImportedExcel.Rows(rowIndex)("TaxYear") = "2017"
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = "False"
                ' ClientId "1" is one of the two conditions, with Error "1", that Modify and
                ' Update test before saving a recipient.
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = "False"
                DtImportedExcel.Rows(rowIndex)("IsFinished") = "True"
                DtImportedExcel.Rows(rowIndex)("FilerId") = Me.CurrFilerVm.Id
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet
                rowIndex += 1
            End While

            'Sort by TaxID
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"

            Thread.Sleep(100)

            Thread.Sleep(100)
        Catch ex As Exception
            Dim ErrorMessage As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(ErrorMessage, "Excel Data Validation", MyMsg.FlagType.msgError, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return ErrorMessage
        End Try

    End Function
    ''' <summary>
    ''' Copies rows whose Error starts with "Error" into DtError, cleared first.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        ' Returns an empty string even when the copy fails; the failure is shown in a message box
        ' instead, and excelErrorTable keeps its earlier value.
        Try
            ' Clearing first means each call reflects only the current DtImportedExcel.
            DtError.Clear()
            Dim str As String
            Dim drError As DataRow = DtError.NewRow()
            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
                str = String.Empty
                str = DtImportedExcel.Rows(x)("Error").ToString
                If str.Length > 0 Then
                    ' Substring(0, 5) needs at least five characters, so this must run while Error
                    ' holds only empty or "Error |..." text, before DeleteExcelErrorData writes
                    ' "1" or "2"; a shorter value throws and ends the loop in the Catch.
                    If str.Substring(0, 5) = "Error" Then

                        drError = DtError.NewRow()
                        drError("FilerId") = DtImportedExcel.Rows(x)("FilerId")
                        drError("rfin") = DtImportedExcel.Rows(x)("rfin").ToString
                        drError("rname1") = DtImportedExcel.Rows(x)("rname1").ToString
                        drError("LastName") = DtImportedExcel.Rows(x)("LastName").ToString
                        drError("CompanyName") = DtImportedExcel.Rows(x)("CompanyName").ToString
                        drError("raddress1") = DtImportedExcel.Rows(x)("raddress1").ToString
                        drError("raddress2") = DtImportedExcel.Rows(x)("raddress2").ToString
                        drError("rcity") = DtImportedExcel.Rows(x)("rcity").ToString
                        drError("rstate") = DtImportedExcel.Rows(x)("rstate").ToString
                        drError("rzip") = DtImportedExcel.Rows(x)("rzip").ToString
                        drError("FileType") = DtImportedExcel.Rows(x)("FileType").ToString
                        drError("Error") = DtImportedExcel.Rows(x)("Error").ToString
                        DtError.Rows.Add(drError)
                    End If
                End If
            Next
            ' The caller receives DtError itself, so later changes to DtError show through
            ' excelErrorTable.
            excelErrorTable = DtError
            Thread.Sleep(100)

        Catch ex As Exception
            Dim ErrorMessage As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(ErrorMessage, "Excel Data Error", MyMsg.FlagType.msgError, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Turns DtImportedExcel into the rows to save: rows with any Error text are removed, the rest
    ''' are marked "1", and those whose recipient key already exists for this filer become "2".
    ''' Returns Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        ' Runs backwards so removals do not skip rows; after ValidateExcelData a non-empty Error
        ' means a validation failure.
        For x As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(x)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(x)
            End If
        Next


        For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(x)("Error") = "1"
        Next


        Dim taxId As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim companyName As String = String.Empty

        Try
            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
                taxId = DtImportedExcel.Rows(x)("rfin").ToString
                firstName = DtImportedExcel.Rows(x)("rname1").ToString
                lastName = DtImportedExcel.Rows(x)("LastName").ToString
                companyName = DtImportedExcel.Rows(x)("CompanyName").ToString
                ' rfin is used as read, with no truncation or encryption. Example: rfin TID, first
                ' name F, empty last name and company C give "TID F  C"; Trim only strips the
                ' ends, so the inner double space stays.
                Dim recipientKey As String = taxId & " " & firstName & " " & lastName & " " & companyName

                recipientKey = recipientKey.Trim()
                Dim Params2(2) As SqlParameter
                Params2(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                Params2(1) = New SqlParameter("@Number", recipientKey)

                Dim dtRecipient As DataTable = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", Params2).Tables(0)
                If dtRecipient.Rows.Count > 0 Then
                    ' Rows marked "2" fail the Error = "1" test in Modify and Update, so no
                    ' recipient is saved for them there.
                    DtImportedExcel.Rows(x)("Error") = "2"
                End If

            Next
        Catch ex As Exception
            ' A lookup failure shows a message and leaves every later row at "1".
            MsgBox(ex.Message)
        End Try


        Return Nothing
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' This filer's earlier error records are deleted and saved before the new ones are added;
        ' this part is outside the Try, so a failure here reaches the caller.
        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)
        _Context.SaveChanges()

        Try
            Dim ErrorExcelrecord As ErrorExcel = Nothing
            Dim rowitem As Integer = 0
            ' DtError is read from its last row back while rowitem counts up, so with three error
            ' rows the last gets RecordCountPerFiler 1 and the first gets 3.
            For i As Integer = DtError.Rows.Count - 1 To 0 Step -1
                rowitem = rowitem + 1
                ErrorExcelrecord = New ErrorExcel()
                ErrorExcelrecord.FilerId = CurrFilerVm.Id.ToString()
                ErrorExcelrecord.RecordCountPerFiler = rowitem

                ErrorExcelrecord.TaxId = DtError.Rows(i)("rfin").ToString
                ErrorExcelrecord.FirstName = DtError.Rows(i)("rname1").ToString
                ErrorExcelrecord.LastName = DtError.Rows(i)("LastName").ToString
                ErrorExcelrecord.CompanyName = DtError.Rows(i)("CompanyName").ToString
                ErrorExcelrecord.Address1 = DtError.Rows(i)("raddress1").ToString
                ErrorExcelrecord.Address2 = DtError.Rows(i)("raddress2").ToString
                ErrorExcelrecord.City = DtError.Rows(i)("rcity").ToString
                ErrorExcelrecord.State = DtError.Rows(i)("rstate").ToString
                ErrorExcelrecord.Zip = DtError.Rows(i)("rzip").ToString
                ErrorExcelrecord.FileType = DtError.Rows(i)("FileType").ToString
                ErrorExcelrecord.ValidationError = DtError.Rows(i)("Error").ToString
                _Context.ErrorExcels.Add(ErrorExcelrecord)

                ' Saves after each added record, so records added before a failure stay stored.
                If Me._Context.ChangeTracker.HasChanges() Then
                    Me._Context.SaveChanges()
                End If
            Next

            Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Nothing


    End Function
    ''' <summary>
    ''' For each row with Error "1" and ClientId "1", builds a RecipientVM from the row and either
    ''' updates the recipient whose key matches or links it to an entity found by tax id and names;
    ''' on a match Error is replaced by the recipient id. Nothing is added to ErrDict, so the
    ''' function returns Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrDict As New Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        Try
            Dim Client1XA As RecipientVM
            Dim TempString As String = String.Empty
            Dim RecipientKey As String = String.Empty
            Dim client As Integer = 0
            For Each drImportedExcel As Object In Me.DtImportedExcel.Rows
                Dim error1() As String = drImportedExcel.ToString.Split("|")
                If (drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1") Then
                    client = 0
                    ' The key and the encrypted tax id sent to GetRecipientEntityIdByTaxId use the
                    ' first 11 characters of rfin, while TaxId on the view model gets 12.
                    TempString = StringUtil.GetLeft(drImportedExcel("rfin"), 11)


                    'create recipient
                    Client1XA = New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)

                    With Client1XA
                        .EntityName2 = StringUtil.GetLeft(drImportedExcel("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drImportedExcel("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drImportedExcel("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(drImportedExcel("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(drImportedExcel("CountryCode"), 3)
                        ' GetLeft to 4 and then lowercase, so "US" and "us" both take the branch
                        ' using rstate and rzip; other codes use Province and PostalCode.
                        If StringUtil.GetLeft(drImportedExcel("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(drImportedExcel("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(drImportedExcel("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(drImportedExcel("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("Suffix"), 4)

                        RecipientKey = TempString & " " & StringUtil.GetLeft(drImportedExcel("rname1"), 41) & " " & StringUtil.GetLeft(drImportedExcel("LastName"), 41) & " " & StringUtil.GetLeft(drImportedExcel("CompanyName"), 41)
                        .Description = RecipientKey
                    End With

                    ' The key is rebuilt and trimmed for the lookup; Description above keeps the
                    ' untrimmed form.
                    RecipientKey = TempString & " " & StringUtil.GetLeft(drImportedExcel("rname1"), 41) & " " & StringUtil.GetLeft(drImportedExcel("LastName"), 41) & " " & StringUtil.GetLeft(drImportedExcel("CompanyName"), 41)
                    RecipientKey = RecipientKey.Trim()

                    Dim Params2(2) As SqlParameter
                    Params2(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                    Params2(1) = New SqlParameter("@Number", RecipientKey)

                    Dim DtRecipient As DataTable = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", Params2).Tables(0)

                    ' A matching key returns the recipient id in column 0 and the entity id in
                    ' column 1; setting both makes Update act on that existing recipient.
                    If (DtRecipient.Rows.Count > 0) Then
                        drImportedExcel("Error") = DtRecipient.Rows(0)(0)
                        Client1XA.Id = DtRecipient.Rows(0)(0)
                        Client1XA.BusinessEntityId = DtRecipient.Rows(0)(1)
                        Client1XA.Update()
                    Else
                        Dim params(5) As SqlParameter
                        params(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(TempString))
                        params(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("rname1"), 41))
                        params(2) = New SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LastName"), 41))
                        params(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel("CompanyName"), 41))
                        params(4) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)

                        Dim ds As DataSet = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", params)
                        ' An entity found by tax id and names gets the key as its full name
                        ' through UpdateRecipient, whose first returned value becomes both the
                        ' row's Error and the view model's Id.
                        If (ds.Tables(0).Rows.Count > 0) Then
                            Dim Params1(2) As SqlParameter
                            Params1(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0).Item(0))
                            Params1(1) = New SqlParameter("@FullName", RecipientKey)

                            Dim ds1 As DataSet = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "UpdateRecipient", Params1)
                            drImportedExcel("Error") = ds1.Tables(0).Rows(0).Item(0)

                            Client1XA.Id = ds1.Tables(0).Rows(0).Item(0)
                            Client1XA.BusinessEntityId = ds.Tables(0).Rows(0).Item(0)

                        End If
                        ' Update runs whether or not an entity was found; with none, the view
                        ' model keeps the values it was built with and Error stays "1".
                        Client1XA.Update()
                    End If

                    client = client + 1

                End If
            Next
            ' Saves _Context once after the loop; an exception in any row shows a message and
            ' skips both the remaining rows and this save.
            _Context.SaveChanges()
            Thread.Sleep(100)

        Catch ex As Exception
            Dim myMeassage As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(myMeassage, "Save Recipient Records", MyMsg.FlagType.msgError, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If ErrDict.Count > 0 Then
            Return ErrDict
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same steps as Modify; the lookup key is trimmed as there.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrDict As New Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        Try
            Dim Client1XA As RecipientVM
            Dim TempString As String = String.Empty
            Dim RecipientKey As String = String.Empty
            Dim client As Integer = 0
            For Each drImportedExcel As Object In Me.DtImportedExcel.Rows
                Dim error1() As String = drImportedExcel.ToString.Split("|")
                ' Same test as Modify: rows marked "2" by DeleteExcelErrorData, or already holding
                ' an id from an earlier run of Modify, are skipped.
                If (drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1") Then
                    client = 0
                    TempString = StringUtil.GetLeft(drImportedExcel("rfin"), 11)


                    'create recipient
                    Client1XA = New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)

                    With Client1XA
                        .EntityName2 = StringUtil.GetLeft(drImportedExcel("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drImportedExcel("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drImportedExcel("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(drImportedExcel("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(drImportedExcel("CountryCode"), 3)
                        If StringUtil.GetLeft(drImportedExcel("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(drImportedExcel("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(drImportedExcel("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(drImportedExcel("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("Suffix"), 4)

                        RecipientKey = TempString & " " & StringUtil.GetLeft(drImportedExcel("rname1"), 41) & " " & StringUtil.GetLeft(drImportedExcel("LastName"), 41) & " " & StringUtil.GetLeft(drImportedExcel("CompanyName"), 41)
                        .Description = RecipientKey
                    End With
                    RecipientKey = RecipientKey.Trim()

                    Dim Params2(2) As SqlParameter
                    Params2(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                    Params2(1) = New SqlParameter("@Number", RecipientKey)

                    Dim DtRecipient As DataTable = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", Params2).Tables(0)

                    ' Column 0 is the recipient id and column 1 the entity id, as in Modify.
                    If (DtRecipient.Rows.Count > 0) Then
                        drImportedExcel("Error") = DtRecipient.Rows(0)(0)
                        Client1XA.Id = DtRecipient.Rows(0)(0)
                        Client1XA.BusinessEntityId = DtRecipient.Rows(0)(1)
                        Client1XA.Update()
                    Else
                        Dim params(5) As SqlParameter
                        params(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(TempString))
                        params(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("rname1"), 41))
                        params(2) = New SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LastName"), 41))
                        params(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel("CompanyName"), 41))
                        params(4) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)

                        Dim ds As DataSet = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", params)
                        If (ds.Tables(0).Rows.Count > 0) Then
                            Dim Params1(2) As SqlParameter
                            Params1(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0).Item(0))
                            Params1(1) = New SqlParameter("@FullName", RecipientKey)

                            Dim ds1 As DataSet = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "UpdateRecipient", Params1)
                            drImportedExcel("Error") = ds1.Tables(0).Rows(0).Item(0)

                            Client1XA.Id = ds1.Tables(0).Rows(0).Item(0)
                            Client1XA.BusinessEntityId = ds.Tables(0).Rows(0).Item(0)

                        End If
                        Client1XA.Update()
                    End If

                    client = client + 1

                End If
            Next
            ' As in Modify, an exception in any row skips the remaining rows and this save.
            _Context.SaveChanges()
            Thread.Sleep(100)

        Catch ex As Exception
            Dim myMeassage As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(myMeassage, "Save Recipient Records", MyMsg.FlagType.msgError, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If ErrDict.Count > 0 Then
            Return ErrDict
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string and does no work.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' Stores the matching recipient id in Error for each row whose key exists, for
    ''' UpdateTaxForm to read. Rows with no match get 0, which UpdateTaxForm skips.
    ''' </summary>
    Public Overrides Sub PrepareData()
        ' The key here begins with the encrypted rfin rather than the plain value, followed by the
        ' names as in DeleteExcelErrorData.
        Try
            Dim encryptedTaxId As String
            Dim firstName As String
            Dim lastName As String
            Dim companyName As String

            For x As Integer = 0 To DtImportedExcel.Rows.Count - 1
                encryptedTaxId = DataEncryption.Encrypt(DtImportedExcel(x)("rfin").ToString)
                firstName = DtImportedExcel(x)("rname1").ToString
                lastName = DtImportedExcel(x)("LastName").ToString
                companyName = DtImportedExcel(x)("CompanyName").ToString
                Dim recipientKey As String = encryptedTaxId & " " & firstName & " " & lastName & " " & companyName

                recipientKey = recipientKey.Trim()
                Dim Params2(2) As SqlParameter
                Params2(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                Params2(1) = New SqlParameter("@Number", recipientKey)

                Dim dtRecipient As DataTable = DBUtils.ExecuteDataset(Me.DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", Params2).Tables(0)
                If dtRecipient.Rows.Count > 0 Then
                    ' Overwrites whatever Error held, including "2" or an id from Modify, so each
                    ' row reached ends with an id or "0".
                    Me.DtImportedExcel(x)("Error") = dtRecipient.Rows(0)(0)

                Else
                    Me.DtImportedExcel(x)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            ' A failed lookup shows a message and leaves the remaining rows with their earlier
            ' Error values, which UpdateTaxForm then tries to parse.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one 1099-INT form for each row, using the recipient id held in Error; a row with 0
    ''' gets none. Error text that is not numeric throws, which shows a message box and stops the
    ''' remaining rows.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each drImportedExcel As Object In DtImportedExcel.Rows
                ' Implicit conversion of the trimmed text: "0" gives 0 and the row is skipped,
                ' "42" gives recipient 42.
                Dim _RecipientId As Integer = Trim(drImportedExcel("Error").ToString)
                If _RecipientId = 0 Then Continue For

                Dim strMaxCount As String
                ' Ordering by length first makes numeric text sort by value: with ClientIds "9"
                ' and "10", "10" comes first and the new form gets 11; with none, it gets 1. A
                ' ClientId that is not an integer makes Integer.Parse throw.
                Dim c = (From form In _Context.IrsFormData1099Int Where form.RecipientId = _RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()
                If String.IsNullOrWhiteSpace(c) Then
                    strMaxCount = 1
                Else
                    strMaxCount = Integer.Parse(c) + 1
                End If

                Dim error1() As String = drImportedExcel.ToString.Split("|")

                'add Irs1099Form record
                Dim Params1(33) As SqlParameter
                Params1(1) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(drImportedExcel("raccountno"), 20))
                ' An empty flag is sent as "False"; otherwise the uppercased value, cut to five
                ' characters.
                Params1(2) = New SqlParameter("@IsFATCA", StringUtil.GetLeft(If(UCase(drImportedExcel("rfatca").ToString()) = "", "False", UCase(drImportedExcel("rfatca").ToString())), 5))
                Params1(3) = New SqlParameter("@IsSecondTaxIdNoted", StringUtil.GetLeft(If(UCase(drImportedExcel("r2notice").ToString()) = "", "False", UCase(drImportedExcel("r2notice").ToString())), 5))
                Params1(4) = New SqlParameter("@PayerRTN", StringUtil.GetLeft(drImportedExcel("prtn"), 14))
                Params1(5) = New SqlParameter("@InterestIncome", StringUtil.GetLeft(drImportedExcel("f1"), 14))
                Params1(6) = New SqlParameter("@EarlyWithdrawal", StringUtil.GetLeft(drImportedExcel("f2"), 14))
                Params1(7) = New SqlParameter("@USSavingsAndTreas", StringUtil.GetLeft(drImportedExcel("f3"), 14))
                Params1(8) = New SqlParameter("@FederalIncome", StringUtil.GetLeft(drImportedExcel("f4"), 14))
                Params1(9) = New SqlParameter("@Investment", StringUtil.GetLeft(drImportedExcel("f5"), 14))
                Params1(10) = New SqlParameter("@ForeignTax", StringUtil.GetLeft(drImportedExcel("f6"), 14))
                Params1(11) = New SqlParameter("@ForeignOrUSpossession", StringUtil.GetLeft(drImportedExcel("f7"), 14))
                Params1(12) = New SqlParameter("@TaxExempt", StringUtil.GetLeft(drImportedExcel("f8"), 14))
                Params1(13) = New SqlParameter("@SpecifiedPrivate", StringUtil.GetLeft(drImportedExcel("f9"), 14))
                Params1(14) = New SqlParameter("@MarketDiscount", StringUtil.GetLeft(drImportedExcel("f10"), 14))
                Params1(15) = New SqlParameter("@BondPremium", StringUtil.GetLeft(drImportedExcel("f11"), 14))

                Params1(16) = New SqlParameter("@BondPremiumOnTreasury", StringUtil.GetLeft(drImportedExcel("f12"), 14))

                Params1(17) = New SqlParameter("@BondPremiumOnTaxExempt", StringUtil.GetLeft(drImportedExcel("f13"), 14))

                Params1(18) = New SqlParameter("@TaxExemptAndCUSIPNo", StringUtil.GetLeft(drImportedExcel("f14"), 14))
                Params1(19) = New SqlParameter("@State1", StringUtil.GetLeft(drImportedExcel("f15a"), 14))
                Params1(20) = New SqlParameter("@State2", StringUtil.GetLeft(drImportedExcel("f15b"), 14))
                Params1(21) = New SqlParameter("@StateIDNo1", StringUtil.GetLeft(drImportedExcel("f16a"), 15))
                Params1(22) = New SqlParameter("@StateIDNo2", StringUtil.GetLeft(drImportedExcel("f16b"), 15))
                Params1(23) = New SqlParameter("@StateTaxWithheld1", StringUtil.GetLeft(drImportedExcel("f17a"), 14))
                Params1(24) = New SqlParameter("@StateTaxWithheld2", StringUtil.GetLeft(drImportedExcel("f17b"), 14))
                Params1(25) = New SqlParameter("@IsEFIle", "False")
                Params1(26) = New SqlParameter("@IsCorrected", "False")
                ' The tax year here comes from SoftwareTaxYear rather than from the TaxYear
                ' column.
                Params1(27) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                Params1(28) = New SqlParameter("@IsFinished", "True")
                Params1(29) = New SqlParameter("@ClientId", strMaxCount)
                ' The recipient id is converted again from Error, the same value tested at the top
                ' of the loop.
                Params1(30) = New SqlParameter("@RecipientId", CType(Trim(drImportedExcel("Error").ToString), Integer))
                Params1(31) = New SqlParameter("@IsVoid", "False")
                Params1(32) = New SqlParameter("@IsPrinted", "False")
                Params1(33) = New SqlParameter("@IsEdit", "False")

                ' One SaveForm1099INT call per row; an exception stops the loop, and forms already
                ' saved for earlier rows remain.
                DBUtils.ExecuteNonQuery(Me.DBConnString, CommandType.StoredProcedure, "SaveForm1099INT", Params1)

            Next

        Catch ex As Exception
            Dim myMessage As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(myMessage, "Save Tax Data", MyMsg.FlagType.msgError, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds recipient and 1099-INT view models from the raw cell text and returns the validator's
    ''' dictionary, which ValidateExcelData reads. Most amounts are cut to 14 characters before
    ''' validation, f7 to 41 and f16a and f16b to 16, while f3, f5, f15a and f15b are passed whole.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim recipientVmObj As New RecipientVM(_currMdiHostVm, Me.CurrFilerVm, 0)
        With recipientVmObj
            .TaxId = drImportedExcel("rfin").ToString
            .PersonNameFirst = drImportedExcel("rname1").ToString
            .PersonNameMiddle = drImportedExcel("MiddleName").ToString
            .PersonNameLast = drImportedExcel("LastName").ToString
            .PersonNameSuffix = drImportedExcel("Suffix").ToString
            .EntityAddress = New AddressInfo
            .EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString
            .EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString
            .EntityAddress.City = drImportedExcel("rcity").ToString
            .EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString
            .EntityName2 = drImportedExcel("CompanyName").ToString
            .Phone.Number = drImportedExcel("rphone").ToString
            ' CountryCode here is the value ValidateExcelData has already resolved, so the
            ' comparison ignores case and only US selects rstate and rzip.
            If (UCase(recipientVmObj.EntityAddress.CountryCode) = "US") Then
                .EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString
                .EntityAddress.PostalCode = drImportedExcel("rzip").ToString
            Else
                .EntityAddress.StateOrProvince = drImportedExcel("Province").ToString
                .EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString
            End If
        End With
        Dim irsForm1099IntVmObj = New IrsForm1099intVM(recipientVmObj)
        With irsForm1099IntVmObj
            .InterestIncome = StringUtil.GetLeft(drImportedExcel("f1").ToString(), 14)
            .EarlyWithdrawal = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 14)
            .USSavingsAndTreas = drImportedExcel("f3").ToString()
            .FederalIncome = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 14)
            .Investment = drImportedExcel("f5").ToString()
            .ForeignTax = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 14)
            .ForeignOrUSpossession = StringUtil.GetLeft(drImportedExcel("f7").ToString(), 41)
            .TaxExempt = StringUtil.GetLeft(drImportedExcel("f8").ToString(), 14)
            .SpecifiedPrivate = StringUtil.GetLeft(drImportedExcel("f9").ToString(), 14)
            .MarketDiscount = StringUtil.GetLeft(drImportedExcel("f10").ToString(), 14)
            .BondPremium = StringUtil.GetLeft(drImportedExcel("f11").ToString(), 14)
            .BondPremiumOnTreasury = StringUtil.GetLeft(drImportedExcel("f12").ToString(), 14)
            .BondPremiumOnTaxExempt = StringUtil.GetLeft(drImportedExcel("f13").ToString(), 14)
            .TaxExemptAndCUSIPNo = StringUtil.GetLeft(drImportedExcel("f14").ToString(), 14)
            .State1 = drImportedExcel("f15a").ToString()
            .State2 = drImportedExcel("f15b").ToString()
            .StateIDNo1 = StringUtil.GetLeft(drImportedExcel("f16a").ToString(), 16)
            .StateIDNo2 = StringUtil.GetLeft(drImportedExcel("f16b").ToString(), 16)
            .StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f17a").ToString(), 14)
            .StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f17b").ToString(), 14)
        End With
        ' The dictionary returned here is empty-safe for ValidateExcelData: with no entries, no
        ' message is appended and Error stays empty.
        Dim validator As New FormValidation._1099INTValidator
        Return validator.ValidImport(irsForm1099IntVmObj)

    End Function
End Class
