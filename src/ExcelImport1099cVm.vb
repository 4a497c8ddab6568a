' Loads 1099-C rows from an Excel template, checks them, and turns the valid ones into recipients
' and saved 1099-C forms for the current filer. GetExcelData reads the 1099C sheet into the shared
' DtImportedExcel table, strips instruction rows and adds bookkeeping columns. ValidateExcelData
' then checks each row and stamps defaults. GetImportErrorData and SaveToErrorExcel collect and
' store failing rows, DeleteExcelErrorData drops them, Modify or Update create or update
' recipients, and UpdateTaxForm writes one form per row. The Error column carries state between
' steps (validation text, then a 1 or 2 status, then a recipient id), so the calls must run in
' this order.
Imports System.Data.SqlClient
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports System.Data.Entity
''' <summary>
''' One instance carries a whole import: the tables filled in GetExcelData are read and rewritten by
''' every later step, so all of them must be called on the same instance.
''' </summary>
Public Class ExcelImport1099cVm
    Inherits _BaseExcelImport
#Region " Set VM's "

    Private _vm As FilerVm
    ''' <summary>
    ''' Host passed to every RecipientVM this class builds; it stays Nothing until SetVmMdiHost is
    ''' called.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(ByVal filerVM As FilerVm)
            _vm = filerVM
        End Set
    End Property

    ''' <summary>
    ''' Takes Object and casts with CType, so passing anything that is not an MdiHostVM throws
    ''' InvalidCastException at assignment.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(ByVal mdiHostVm As Object)
            _currMdiHostVm = CType(mdiHostVm, MdiHostVM)
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(ByVal Recipient As RecipientVM)
            _currRecipientVm = Recipient
        End Set
    End Property

#End Region

#Region " Private Variables "
    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Used as the sheet part of the OLE DB range query, in the wrong-template message, and as the
    ''' FileType stamped on each imported row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet() As Object
        Get
            Return _NameOfExcelWorksheet
        End Get
        Set(ByVal Value As Object)
            _NameOfExcelWorksheet = Value
        End Set
    End Property
    ''' <summary>
    ''' Held as Object, so the arithmetic done with it in GetExcelData and
    ''' RemoveImportInstructionRows is late-bound.
    ''' </summary>
    Protected Property CountOfInstructionRows() As Object
    Protected Property FirstRow() As String
    Protected Property StartCell() As String
    Protected Property EndCell() As String
    Public Shared Property Message As String
#End Region


#Region "New"
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        Me.NameOfExcelWorksheet = "1099C"
        ' Nine rows come before the data: the header row, which HDR=YES turns into column names,
        ' and eight more that RemoveImportInstructionRows deletes from the table.
        Me.CountOfInstructionRows = 9
        Me.FirstRow = "A1:AN1"
        Me.StartCell = "A1"
    End Sub
#End Region

#Region "Override Setting"

    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' By what it returns this is an existence check: a matching lookup row gives back CountryCode
    ''' itself. When no row matches, ToString on the Nothing result throws and the catch returns
    ''' String.Empty, as it does for any query failure.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
#End Region


#Region "Public Overrides"
    ''' <summary>
    ''' Returns String.Empty on success or a user-facing message; the ByRef table is only assigned
    ''' on the success path. Only OleDbException is caught at this level, so other failures, such as
    ''' the copy failing, propagate to the caller.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim TempUnZipFolderName As String = "Temp"
            ' Works on a copy named excel.xlsx in a Temp folder under the application directory,
            ' so that folder must already exist for FileCopy to succeed.
            Dim psth As String = My.Application.Info.DirectoryPath & "\" & TempUnZipFolderName & "\"
            FileCopy(excelFileLocation, psth & "excel.xlsx")
            psth = psth & "excel.xlsx"
            Dim excelDoc As SpreadsheetDocument
            Try
                ' Opened read-only just to read the package Title; a file that is not a valid
                ' OpenXML spreadsheet package fails here and gets the wrong-file message.
                excelDoc = SpreadsheetDocument.Open(psth, False)
            Catch ex As System.Exception
                Return "This Excel file is not a corrrect file."
            End Try

            Dim title As String = excelDoc.PackageProperties.Title
            ' The package is closed before OLE DB opens the same copy.
            excelDoc.Close()
            If title IsNot Nothing Then
                ' Only a workbook whose Title contains 2017 is accepted; any other Title, or none,
                ' returns the get-the-template message.
                If (title.ToString().Contains("2017")) Then
                    Me.EndCell = "X"
                    ' The range ends at column X and spans the requested records plus the
                    ' instruction rows: requesting 50 gives X59, so the query below reads
                    ' [1099C$A1:X59].
                    Me.EndCell &= CStr(CountOfRecordsRequested + Me.CountOfInstructionRows)
                    Dim strExcelConn As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", psth)
                    Dim sqlQuery As String
                    Dim conExcel As OleDbConnection = New OleDbConnection(strExcelConn)
                    ' A zero count is rejected before any query runs.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    sqlQuery = String.Format("SELECT * FROM [{0}${1}:{2}]", Me.NameOfExcelWorksheet, Me.StartCell, Me.EndCell)
                    Try
                        Dim dadexcel As OleDbDataAdapter = New OleDbDataAdapter(sqlQuery, conExcel)
                        ' Cleared first so a repeat import on the same instance does not append to
                        ' rows from an earlier run.
                        Me.DtImportedExcel.Clear()
                        dadexcel.Fill(Me.DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + Me.NameOfExcelWorksheet + " template."
                    End Try

                    If Me.DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' Order matters: instruction rows go before the bookkeeping columns are added
                    ' and before DeleteExtraNum runs. With 50 requested, A1:X59 yields 58 table
                    ' rows; removing 8 leaves 50.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    ' The caller's table is what DeleteExtraNum returns for the imported rows; the
                    ' later steps of this class keep reading DtImportedExcel.
                    excelDataTable = DeleteExtraNum(Me.DtImportedExcel)
                    ' The temporary copy is deleted only once the rows are in memory.
                    Kill(psth)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                Return "Please get the template and try again."
            End If
        Catch EX As OleDbException
            ' This HRESULT is reported to the user as the workbook still being open elsewhere; any
            ' other OLE DB error is shown with its own message.
            If EX.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", EX.Message)
            End If
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Requires at least CountOfInstructionRows rows, otherwise returns an error text and leaves
    ''' the table untouched. Indices 7 down to 0 are removed, eight rows in all; deleting from the
    ''' highest index keeps the lower indices still to be removed valid.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If Me.DtImportedExcel Is Nothing OrElse Me.DtImportedExcel.Rows.Count < Me.CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else
            For i As Integer = Me.CountOfInstructionRows - 2 To 0 Step -1
                Me.DtImportedExcel.Rows.RemoveAt(i)
            Next
        End If
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If Me.DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            ' Guarded on the Error column so a second call on the same table does not add the
            ' columns again, which DataColumnCollection would reject as duplicates.
            If Not Me.DtImportedExcel.Columns.Contains("Error") Then

                'Step 1 : Create Columns
                Dim column As DataColumn

                '< =============  Columns for Validation  ============>
                column = New DataColumn()
                ' Error starts empty and is reused by later steps: validation text, then a 1 or 2
                ' status, then the recipient id read by UpdateTaxForm.
                column.ColumnName = "Error"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                ' < =============  Columns for existing Table  ============>
                column = New DataColumn()
                ' ClientId and the flag columns below are filled by ValidateExcelData; a ClientId
                ' of 1 is what Modify and Update look for.
                column.ColumnName = "ClientId"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "isVoid"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "IsCorrected"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "TaxYear"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "IsPrinted"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "IsEfile"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "IsFinished"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "FilerId"
                ' FilerId is the only non-string column added here; it receives CurrFilerVm.Id.
                column.DataType = GetType(System.Int32)
                Me.DtImportedExcel.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "FileType"
                column.DataType = GetType(System.String)
                Me.DtImportedExcel.Columns.Add(column)

            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the DtError schema that GetImportErrorData fills and SaveToErrorExcel reads. The null
    ''' check is made on DtImportedExcel, while the columns are added to DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If Me.DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            ' Error is added last, so this guard only skips a rerun once the whole schema exists.
            If Not Me.DtError.Columns.Contains("Error") Then

                'Step 1 : Create Columns
                Dim column As DataColumn

                column = New DataColumn()
                column.ColumnName = "FilerId"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "rfin"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "rname1"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "LastName"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "CompanyName"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)
                column = New DataColumn()

                column.ColumnName = "raddress1"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "raddress2"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)


                column = New DataColumn()
                column.ColumnName = "rcity"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "rstate"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "rzip"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)


                column = New DataColumn()
                column.ColumnName = "FileType"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

                column = New DataColumn()
                column.ColumnName = "Error"
                column.DataType = GetType(System.String)
                Me.DtError.Columns.Add(column)

            End If
        End If
        Return String.Empty
    End Function


    Public Overrides Sub DeleteData()
        Try
            ' The stored procedure takes the form table name and the filer id. Any failure is
            ' passed on to the caller.
            Dim ParamArray1(2) As SqlParameter
            ParamArray1(0) = New SqlParameter("@FormTable", "IrsFormData1099c")
            ParamArray1(1) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)

            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", ParamArray1)
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Runs after GetExcelData. For each row it normalises the country and the f5_bit flag,
    ''' collects validator messages into Error, drops rows with no name at all, and stamps default
    ''' flags on every remaining row. Any failure shows a message box and returns the exception
    ''' text.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            Dim rCount As Integer = Me.DtImportedExcel.Rows.Count - 1
            Dim i As Integer = 0
            Dim strBooleanCheck As String
            For i = 0 To rCount
                Me.StrErrorResult.Clear()
                ' Each row's text starts with this prefix, but it is only written into the row
                ' when a message matches a column, so rows that pass keep an empty Error, which
                ' GetImportErrorData relies on.
                Me.StrErrorResult.Append("Error |")
                If Me.DtImportedExcel.Rows(i).Item("CountryCode").ToString() = String.Empty Then
                    ' A blank country becomes US, which later selects the rstate and rzip columns
                    ' instead of Province and PostalCode.
                    Me.DtImportedExcel.Rows(i).Item("CountryCode") = "US"
                Else
                    ' GetCountry gives back the same code when it exists in the lookup and an
                    ' empty string otherwise.
                    Me.DtImportedExcel.Rows(i).Item("CountryCode") = GetCountry(Me.DtImportedExcel.Rows(i).Item("CountryCode").ToString())
                End If
                strBooleanCheck = Me.DtImportedExcel.Rows(i).Item("f5_bit").ToString().ToUpper()
                Me.DtImportedExcel.Rows(i).Item("f5_bit") = ExcelUtil.BooleanCheck(strBooleanCheck)
                ' ValidateFields reads the row after the two replacements above, so it sees the
                ' normalised country and flag.
                Dim Errors = ValidateFields(Me.DtImportedExcel.Rows(i))
                For Each objAcc As KeyValuePair(Of String, String) In Errors
                    'Loop Through all properties and validations for this field
                    Dim str() As String = objAcc.Key.Split("|")(1).Split(",")
                    For Each col As String In str
                        'then check if column names match
                        If Me.DtImportedExcel.Columns.Contains(col) Then
                            ' The message is appended once per listed column present in the table:
                            ' value 'Bad TIN' with key 'x|rfin,rname1' gives 'Error |Bad TIN|Bad
                            ' TIN|'.
                            Me.StrValidationResult = objAcc.Value
                            Me.StrErrorResult.Append(Me.StrValidationResult + "|")
                            'Mark Error column with error text
                            Me.DtImportedExcel.Rows(i).Item("Error") = Me.StrErrorResult
                        End If
                    Next
                Next

                ' A row counts as blank only when first name, last name and company are all empty
                ' and no validation message was recorded; a nameless row with errors stays, so it
                ' appears in the error list.
                If Me.DtImportedExcel.Rows(i).Item("rname1").ToString() = String.Empty AndAlso Me.DtImportedExcel.Rows(i).Item("LastName").ToString() = String.Empty AndAlso Me.DtImportedExcel.Rows(i).Item("CompanyName").ToString() = String.Empty AndAlso Me.DtImportedExcel.Rows(i).Item("Error").ToString() = String.Empty Then
                    Me.DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    ' These placeholder values only mark the row; it is deleted in the backward
                    ' pass below.
                    Me.DtImportedExcel.Rows(i).Item("rfin") = "Blank"
                    Me.DtImportedExcel.Rows(i).Item("rname1") = "Name_Missing"
                    Me.DtImportedExcel.Rows(i).Item("CompanyName") = "Name_Missing"
                End If
            Next
            Threading.Thread.Sleep(100)
            i = Me.DtImportedExcel.Rows.Count - 1
            ' Walks backwards so RemoveAt does not shift rows that are still to be checked.
            While i >= 0
                If Me.DtImportedExcel.Rows(i).Item("Error").ToString() = "Blank" Then
                    Me.DtImportedExcel.Rows.RemoveAt(i)
                End If
                i = i - 1
            End While
            i = 0
            While i <= Me.DtImportedExcel.Rows.Count - 1
                Me.DtImportedExcel.Rows(i).Item("IsVoid") = "False"
                Me.DtImportedExcel.Rows(i).Item("IsCorrected") = "False"
                ' The tax year written to the row is fixed text, while UpdateTaxForm sends
                ' SoftwareTaxYear to the database.
                Me.DtImportedExcel.Rows(i).Item("TaxYear") = "2017"
                Me.DtImportedExcel.Rows(i).Item("IsPrinted") = "False"
                ' ClientId 1 marks every surviving row as new data for Modify and Update.
                Me.DtImportedExcel.Rows(i).Item("ClientId") = "1"
                Me.DtImportedExcel.Rows(i).Item("IsEfile") = "False"
                Me.DtImportedExcel.Rows(i).Item("IsFinished") = "True"
                Me.DtImportedExcel.Rows(i).Item("FilerId") = Me.CurrFilerVm.Id
                Me.DtImportedExcel.Rows(i).Item("FileType") = Me.NameOfExcelWorksheet
                i = i + 1
            End While
            ' The sort applies to DefaultView only; Rows keeps its order, and the later loops in
            ' this class iterate Rows.
            Me.DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.msgExclamation, MyMsg.DefaultButton.msgdefault1stOK, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Must run after ValidateExcelData and before DeleteExcelErrorData, because it picks rows
    ''' whose Error text begins with 'Error' and DeleteExcelErrorData later overwrites that column.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            Me.DtError.Clear()
            Dim drError As DataRow = Me.DtError.NewRow()
            Dim strError As String
            For row = 0 To Me.DtImportedExcel.Rows.Count - 1
                strError = Me.DtImportedExcel.Rows(row).Item("Error").ToString()
                ' At this stage every non-empty value begins with 'Error |'; a shorter value, such
                ' as the '1' status set later, would make Substring(0, 5) throw.
                If strError.Length > 0 Then
                    If strError.Substring(0, 5) = "Error" Then
                        drError = DtError.NewRow()
                        drError.Item("FilerId") = Me.DtImportedExcel.Rows(row).Item("FilerId")
                        drError.Item("rfin") = Me.DtImportedExcel.Rows(row).Item("rfin").ToString()
                        drError.Item("rname1") = Me.DtImportedExcel.Rows(row).Item("rname1").ToString()
                        drError.Item("LastName") = Me.DtImportedExcel.Rows(row).Item("LastName").ToString()
                        drError.Item("CompanyName") = Me.DtImportedExcel.Rows(row).Item("CompanyName").ToString()
                        drError.Item("raddress1") = Me.DtImportedExcel.Rows(row).Item("raddress1").ToString()
                        drError.Item("raddress2") = Me.DtImportedExcel.Rows(row).Item("raddress2").ToString()
                        drError.Item("rcity") = Me.DtImportedExcel.Rows(row).Item("rcity").ToString()
                        drError.Item("rstate") = Me.DtImportedExcel.Rows(row).Item("rstate").ToString()
                        drError.Item("rzip") = Me.DtImportedExcel.Rows(row).Item("rzip").ToString()
                        drError.Item("FileType") = Me.DtImportedExcel.Rows(row).Item("FileType").ToString()
                        drError.Item("Error") = Me.DtImportedExcel.Rows(row).Item("Error").ToString()
                        Me.DtError.Rows.Add(drError)
                    End If
                End If
            Next
            ' The caller receives the DtError instance itself, so later changes to DtError are
            ' visible through it.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            ' Failures are only shown in a message box; the method still returns String.Empty.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.msgExclamation, MyMsg.DefaultButton.msgdefault1stOK, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes every row that has any Error text, leaving only rows that passed, then rewrites
    ''' Error as a status: 1 for a recipient not yet known for this filer, 2 when
    ''' GetRecipientIdByFilerAndNo already finds one. Modify and Update act only on status 1.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i = Me.DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If (Me.DtImportedExcel.Rows(i).Item("Error").ToString() <> String.Empty) Then
                Me.DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        ' Every remaining row starts as status 1 before the database check.
        For i = 0 To Me.DtImportedExcel.Rows.Count - 1

            Me.DtImportedExcel.Rows(i).Item("Error") = "1"
        Next

        Dim rfin As String = String.Empty
        Dim name As String = String.Empty
        Dim lastName As String = String.Empty
        Dim companyName As String = String.Empty
        Try
            For r = 0 To Me.DtImportedExcel.Rows.Count - 1
                rfin = Me.DtImportedExcel.Rows(r).Item("rfin").ToString()
                name = Me.DtImportedExcel.Rows(r).Item("rname1").ToString()
                lastName = Me.DtImportedExcel.Rows(r).Item("LastName").ToString()
                companyName = Me.DtImportedExcel.Rows(r).Item("CompanyName").ToString()
                Dim fullName As String = rfin + " " + name + " " + lastName + " " + companyName
                ' The key joins tax id, first name, last name and company with single spaces; Trim
                ' removes only outer spaces, so rfin '111', an empty first name, last 'Last' and
                ' company 'Co' give '111  Last Co' with two inner spaces. Modify and PrepareData
                ' build their keys the same way.
                fullName = fullName.Trim()
                Dim ParamArray1(2) As SqlParameter
                ParamArray1(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                ParamArray1(1) = New SqlParameter("@Number", fullName)
                Dim temp As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", ParamArray1).Tables(0)
                If temp.Rows.Count > 0 Then
                    Me.DtImportedExcel.Rows(r).Item("Error") = "2"
                End If
            Next
        Catch ex As Exception
            ' A database failure is shown and stops the loop; rows not yet checked keep status 1.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces this filer's stored error rows with the current DtError. The delete and its
    ''' SaveChanges run outside the Try, so a failure there reaches the caller, while later failures
    ''' only show a message box.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = Me.CurrFilerVm.Id))
        _Context.SaveChanges()
        Try
            Dim bindex As Integer = DtError.Rows.Count - 1
            Dim errExcel As ErrorExcel
            Dim count As Integer = 0
            ' Iterates from the last DtError row to the first, numbering as it goes: with three
            ' rows, index 2 gets RecordCountPerFiler 1 and index 0 gets 3.
            For r = bindex To 0 Step -1
                count = count + 1
                errExcel = New ErrorExcel()
                errExcel.FilerId = Me.CurrFilerVm.Id.ToString()
                errExcel.RecordCountPerFiler = count
                errExcel.TaxId = DtError.Rows(r).Item("rfin").ToString()
                errExcel.FirstName = DtError.Rows(r).Item("rname1").ToString()
                errExcel.LastName = DtError.Rows(r).Item("LastName").ToString()
                errExcel.CompanyName = DtError.Rows(r).Item("CompanyName").ToString()
                errExcel.Address1 = DtError.Rows(r).Item("raddress1").ToString()
                errExcel.Address2 = DtError.Rows(r).Item("raddress2").ToString()
                errExcel.City = DtError.Rows(r).Item("rcity").ToString()
                errExcel.State = DtError.Rows(r).Item("rstate").ToString()
                errExcel.Zip = DtError.Rows(r).Item("rzip").ToString()
                errExcel.FileType = DtError.Rows(r).Item("FileType").ToString()
                errExcel.ValidationError = DtError.Rows(r).Item("Error").ToString()
                _Context.ErrorExcels.Add(errExcel)
                ' Each added record is saved on its own, so a failure part way through leaves the
                ' earlier records stored.
                If _Context.ChangeTracker.HasChanges() Then _Context.SaveChanges()
            Next
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' For each row with status 1 and ClientId 1, builds a RecipientVM from the row. If the name
    ''' key already matches a recipient it updates that one; otherwise it looks the entity up by
    ''' encrypted tax id, renames it through UpdateRecipient, and then calls Update. The recipient
    ''' id obtained is written back into Error, where UpdateTaxForm reads it.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As System.Data.DataTable) As System.Collections.Generic.Dictionary(Of String, String)
        Dim listOfErrors As New Dictionary(Of String, String)
        Dim recErrorResult As New Dictionary(Of String, String)
        Try
            Dim RecipientEntityid As String = String.Empty
            Dim FullName As String = String.Empty
            Dim Existindex As Integer = 0
            '* < ===  Loop through Data Table ===>
            For Each dr In DtImportedExcel.Rows
                Dim RecError() As String = dr.ToString.Split("|")
                'we must have all ClientId 1 (new data) for insert, all other data will be updated with current validations
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    Existindex = 0
                    ' The key and the encrypted tax id lookup use StringUtil.GetLeft(rfin, 11),
                    ' while the view model's TaxId below uses a length of 12.
                    RecipientEntityid = StringUtil.GetLeft(dr.Item("rfin"), 11)
                    '< == Initiate new Object of Type in ViewModel == >
                    Dim vmRec As New RecipientVM(Me._currMdiHostVm, Me.CurrFilerVm, 0)
                    With vmRec
                        '< == Set Entity List values == >
                        .EntityName2 = StringUtil.GetLeft(dr.Item("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr.Item("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr.Item("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr.Item("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr.Item("CountryCode"), 3)
                        ' Compared in lower case against us; since a blank country was already
                        ' turned into US, those rows take rstate and rzip and all others take
                        ' Province and PostalCode.
                        If StringUtil.GetLeft(dr.Item("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr.Item("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr.Item("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr.Item("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr.Item("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr.Item("rphone"), 16)

                        '< == Set Recipient values Contractor, Employee and Non-Employee == >
                        .TaxId = StringUtil.GetLeft(dr.Item("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr.Item("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr.Item("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr.Item("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr.Item("Suffix"), 4)

                        FullName = RecipientEntityid + " " + StringUtil.GetLeft(dr.Item("rname1"), 41) + " " + StringUtil.GetLeft(dr.Item("LastName"), 41) + " " + StringUtil.GetLeft(dr.Item("CompanyName"), 41)
                        .Description = FullName
                    End With

                    'Get Recipient Entity
                    FullName = RecipientEntityid + " " + StringUtil.GetLeft(dr.Item("rname1"), 41) + " " + StringUtil.GetLeft(dr.Item("LastName"), 41) + " " + StringUtil.GetLeft(dr.Item("CompanyName"), 41)
                    ' Only this lookup copy is trimmed; Description keeps the untrimmed form built
                    ' inside the With block.
                    FullName = FullName.Trim()

                    Dim recp As DataTable
                    Dim parm(2) As SqlParameter
                    parm(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                    parm(1) = New SqlParameter("@Number", FullName)
                    recp = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", parm).Tables(0)

                    ' By how the code assigns them, column 0 of the result is the recipient id and
                    ' column 1 the business entity id.
                    If recp.Rows.Count > 0 Then
                        dr.Item("Error") = recp.Rows(0)(0)
                        vmRec.Id = recp.Rows(0)(0)
                        vmRec.BusinessEntityId = recp.Rows(0)(1)
                        vmRec.Update()
                    Else
                        Dim ParamArray1(5) As SqlParameter

                        ' The tax id is sent in encrypted form, together with the names and the
                        ' filer id.
                        ParamArray1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(RecipientEntityid))
                        ParamArray1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr.Item("rname1"), 41))
                        ParamArray1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr.Item("LastName"), 41))
                        ParamArray1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr.Item("CompanyName"), 41))
                        ParamArray1(4) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                        Dim temp As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", ParamArray1)
                        If temp.Tables(0).Rows.Count > 0 Then
                            Dim [ParamArray](2) As SqlParameter

                            [ParamArray](0) = New SqlParameter("@RecipientEntityId", temp.Tables(0).Rows(0)(0))
                            [ParamArray](1) = New SqlParameter("@FullName", FullName)
                            Dim RecipientEntitiy As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", [ParamArray])
                            ' When UpdateRecipient returns a row, its first value becomes the
                            ' recipient id for both the data row and the view model.
                            dr.Item("Error") = RecipientEntitiy.Tables(0).Rows(0)(0)
                            vmRec.Id = RecipientEntitiy.Tables(0).Rows(0)(0)
                            vmRec.BusinessEntityId = temp.Tables(0).Rows(0)(0)
                        End If
                        ' Runs whether or not an entity was found by tax id; when none was, vmRec
                        ' keeps whatever Id it had from construction.
                        vmRec.Update()
                    End If
                    Existindex = Existindex + 1
                End If
            Next

            ' Pending changes on the shared context are saved once, after all rows have been
            ' handled.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)

        Catch ex As System.Exception
            ' A failure stops the loop; stored procedure calls already made are not undone here.
            ' The message is shown and returned under the key 'Save Recipient Records'.
            Dim errmsg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(errmsg, "Save Recipient Records", MyMsg.FlagType.msgExclamation, MyMsg.DefaultButton.msgdefault1stOK, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            recErrorResult("Save Recipient Records") = errmsg
        End Try
        If recErrorResult.Count > 0 Then
            Return recErrorResult
        End If
    End Function

    ''' <summary>
    ''' Same flow as Modify for rows with status 1 and ClientId 1, writing the recipient id it
    ''' obtains into Error.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As System.Data.DataTable) As System.Collections.Generic.Dictionary(Of String, String)
        Dim listOfErrors As New Dictionary(Of String, String)
        Dim recErrorResult As New Dictionary(Of String, String)
        Try
            Dim RecipientEntityid As String = String.Empty
            Dim FullName As String = String.Empty
            Dim Existindex As Integer = 0
            '* < ===  Loop through Data Table ===>
            For Each dr In DtImportedExcel.Rows
                Dim RecError() As String = dr.ToString.Split("|")
                'we must have all ClientId 1 (new data) for insert, all other data will be updated with current validations
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    Existindex = 0
                    RecipientEntityid = StringUtil.GetLeft(dr.Item("rfin"), 11)
                    '< == Initiate new Object of Type in ViewModel == >
                    Dim vmRec As New RecipientVM(Me._currMdiHostVm, Me.CurrFilerVm, 0)
                    With vmRec
                        '< == Set Entity List values == >
                        .EntityName2 = StringUtil.GetLeft(dr.Item("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr.Item("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr.Item("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr.Item("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr.Item("CountryCode"), 3)
                        If StringUtil.GetLeft(dr.Item("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr.Item("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr.Item("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr.Item("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr.Item("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr.Item("rphone"), 16)

                        '< == Set Recipient values Contractor, Employee and Non-Employee == >
                        .TaxId = StringUtil.GetLeft(dr.Item("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr.Item("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr.Item("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr.Item("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr.Item("Suffix"), 4)

                        FullName = RecipientEntityid + " " + StringUtil.GetLeft(dr.Item("rname1"), 41) + " " + StringUtil.GetLeft(dr.Item("LastName"), 41) + " " + StringUtil.GetLeft(dr.Item("CompanyName"), 41)
                        .Description = FullName
                    End With

                    'Get Recipient Entity
                    Dim recp As DataTable
                    Dim parm(2) As SqlParameter
                    parm(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                    parm(1) = New SqlParameter("@Number", FullName)
                    ' Here the lookup key is the same untrimmed FullName given to Description,
                    ' whereas Modify trims it first, so a row with an empty company sends a key
                    ' that ends in a space.
                    recp = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", parm).Tables(0)

                    If recp.Rows.Count > 0 Then
                        dr.Item("Error") = recp.Rows(0)(0)
                        vmRec.Id = recp.Rows(0)(0)
                        vmRec.BusinessEntityId = recp.Rows(0)(1)
                        vmRec.Update()
                    Else
                        Dim ParamArray1(5) As SqlParameter

                        ParamArray1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(RecipientEntityid))
                        ParamArray1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr.Item("rname1"), 41))
                        ParamArray1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr.Item("LastName"), 41))
                        ParamArray1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr.Item("CompanyName"), 41))
                        ParamArray1(4) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                        Dim temp As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", ParamArray1)
                        If temp.Tables(0).Rows.Count > 0 Then
                            Dim [ParamArray](2) As SqlParameter

                            [ParamArray](0) = New SqlParameter("@RecipientEntityId", temp.Tables(0).Rows(0)(0))
                            [ParamArray](1) = New SqlParameter("@FullName", FullName)
                            Dim RecipientEntitiy As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", [ParamArray])
                            dr.Item("Error") = RecipientEntitiy.Tables(0).Rows(0)(0)
                            vmRec.Id = RecipientEntitiy.Tables(0).Rows(0)(0)
                            vmRec.BusinessEntityId = temp.Tables(0).Rows(0)(0)
                        End If
                        vmRec.Update()
                    End If
                    Existindex = Existindex + 1
                End If
            Next

            _Context.SaveChanges()
            Threading.Thread.Sleep(100)

        Catch ex As System.Exception
            Dim errmsg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(errmsg, "Save Recipient Records", MyMsg.FlagType.msgExclamation, MyMsg.DefaultButton.msgdefault1stOK, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            recErrorResult("Save Recipient Records") = errmsg
        End Try
        If recErrorResult.Count > 0 Then
            Return recErrorResult
        End If
    End Function

    ''' <summary>
    ''' Performs no work and always returns String.Empty.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As System.Data.DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes the recipient id into Error for each row whose name key already matches a recipient
    ''' of this filer; unmatched rows keep their current Error value.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim count As Integer = 0
        '* < ===  Loop through Data Table ===>
        Try
            For Each dr In DtImportedExcel.Rows
                ' count follows the position of dr, so each lookup reads the same row the loop is
                ' on.
                Dim rfin As String = DtImportedExcel(count).Item("rfin").ToString()
                Dim name As String = DtImportedExcel(count).Item("rname1").ToString()
                Dim lastName As String = DtImportedExcel(count).Item("LastName").ToString()
                Dim companyName As String = DtImportedExcel(count).Item("CompanyName").ToString()
                Dim fullName As String = rfin + " " + name + " " + lastName + " " + companyName
                fullName = fullName.Trim()
                Dim parm(2) As SqlParameter
                parm(0) = New SqlParameter("@FilerId", Me.CurrFilerVm.Id)
                parm(1) = New SqlParameter("@Number", fullName)
                Dim temp As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", parm).Tables(0)
                If temp.Rows.Count > 0 Then
                    DtImportedExcel(count).Item("Error") = temp.Rows(0)(0)
                End If
                count = count + 1
            Next

        Catch ex As Exception
            ' A failure is shown and ends the loop; later rows are left unchanged.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one 1099-C form per remaining row through SaveForm1099C, using the recipient id that
    ''' Modify, Update or PrepareData left in Error.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each dr In Me.DtImportedExcel.Rows
                ' Error must hold a whole number at this point; any other text fails the
                ' conversion and ends the loop through the catch, after earlier rows were already
                ' saved.
                Dim RecipientId As Integer = Trim(dr.Item("Error").ToString())
                Dim ClientId As String = (From form In _Context.IrsFormData1099c
                                          Where form.RecipientId = RecipientId
                                          Order By form.ClientId.Length Descending, form.ClientId Descending
                                          Take 1
                                          Select formClientId = form.ClientId).FirstOrDefault()
                ' ClientId is stored as text, so the query orders by length first and then by text
                ' to reach the numeric maximum: existing '9' and '10' put '10' first, giving 11. A
                ' recipient with no form starts at 1.
                If String.IsNullOrWhiteSpace(ClientId) Then ClientId = 1 Else ClientId = Integer.Parse(ClientId) + 1
                Dim edValues() As String = dr.ToString.Split("|")
                Dim ParamArray1(18) As SqlParameter
                ParamArray1(1) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(dr.Item("raccountno"), 20))
                ParamArray1(2) = New SqlParameter("@EventDate", GetDateTimeStr(dr.Item("f1_date").ToString()))
                ParamArray1(3) = New SqlParameter("@AmtDebt", StringUtil.GetLeft(dr.Item("f2"), 14))
                ParamArray1(4) = New SqlParameter("@AmtInterest", StringUtil.GetLeft(dr.Item("f3"), 14))
                ParamArray1(5) = New SqlParameter("@Description1", StringUtil.GetLeft(dr.Item("f4a"), 39))
                ParamArray1(6) = New SqlParameter("@Description2", StringUtil.GetLeft(dr.Item("f4b"), 39))
                ' An empty f5_bit is sent as False; any other value is sent upper-cased.
                ParamArray1(7) = New SqlParameter("@IsLiable", StringUtil.GetLeft(If((UCase(dr.Item("f5_bit").ToString()) = ""), "False", UCase(dr.Item("f5_bit").ToString())), 5))
                ParamArray1(8) = New SqlParameter("@EventCode", StringUtil.GetLeft(dr.Item("f6"), 2))
                ParamArray1(9) = New SqlParameter("@AmtFairMarket", StringUtil.GetLeft(dr.Item("f7"), 14))
                ParamArray1(10) = New SqlParameter("@IsEFIle", "False")
                ParamArray1(11) = New SqlParameter("@IsCorrected", "False")
                ' The tax year comes from SoftwareTaxYear, not from the 2017 text written into the
                ' row during validation.
                ParamArray1(12) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                ParamArray1(13) = New SqlParameter("@IsFinished", "True")
                ParamArray1(14) = New SqlParameter("@ClientId", ClientId)
                ParamArray1(15) = New SqlParameter("@RecipientId", CInt(Trim(dr.Item("Error").ToString())))
                ParamArray1(16) = New SqlParameter("@IsVoid", "False")
                ParamArray1(17) = New SqlParameter("@IsPrinted", "False")
                ParamArray1(18) = New SqlParameter("@IsEdit", "False")
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099C", ParamArray1)
            Next

        Catch ex As Exception
            Dim errmsg As String = ex.Message
            ' The message box is the only report; the loop stops at the failing row.
            StringUtil.RetVar = MyMsg.xMsgBox(errmsg, "Save Tax Data", MyMsg.FlagType.msgExclamation, MyMsg.DefaultButton.msgdefault1stOK, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

#End Region

#Region "Private Functions"
#Region "Validations"
    ''' <summary>
    ''' Maps one raw row onto a fresh RecipientVM and IrsForm1099CVM and returns the result of
    ''' _1099CValidator.ValidImport, whose keys ValidateExcelData splits at '|' and ','.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recModelVM As RecipientVM

        recModelVM = New RecipientVM(Me._currMdiHostVm, Me.CurrFilerVm, 0)
        recModelVM.TaxId = drImportedExcel("rfin").ToString()
        recModelVM.PersonNameFirst = drImportedExcel("rname1").ToString()
        recModelVM.PersonNameMiddle = drImportedExcel("MiddleName").ToString()
        recModelVM.PersonNameLast = drImportedExcel("LastName").ToString()
        recModelVM.PersonNameSuffix = drImportedExcel("Suffix").ToString()
        recModelVM.EntityAddress = New AddressInfo()
        recModelVM.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString()
        recModelVM.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString()
        recModelVM.EntityAddress.City = drImportedExcel("rcity").ToString()
        recModelVM.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString()
        recModelVM.EntityName2 = drImportedExcel("CompanyName").ToString()
        recModelVM.Phone.Number = drImportedExcel("rphone").ToString()
        ' The country decides whether the US state and zip columns or Province and PostalCode are
        ' validated.
        If UCase(recModelVM.EntityAddress.CountryCode) = "US" Then
            recModelVM.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString()
            recModelVM.EntityAddress.PostalCode = drImportedExcel("rzip").ToString()
        Else
            recModelVM.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString()
            recModelVM.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString()
        End If
        Dim _1099CVM As IrsForm1099CVM
        _1099CVM = New IrsForm1099CVM(recModelVM)

        ' Boolean.Parse accepts only True or False text, so if BooleanCheck returns anything else
        ' a FormatException ends validation for all rows.
        _1099CVM.IsLiable = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f5_bit").ToString().ToUpper()))
        ' The date is normalised by GetDateTimeStr first, so Excel serial numbers and parseable
        ' date text reach the validator as dates.
        _1099CVM.EventDate = GetDateTimeStr(drImportedExcel("f1_date").ToString())
        _1099CVM.AmtDebt = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 14)
        _1099CVM.AmtInterest = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 14)
        _1099CVM.Description1 = StringUtil.GetLeft(drImportedExcel("f4a").ToString(), 41)
        _1099CVM.Description2 = StringUtil.GetLeft(drImportedExcel("f4b").ToString(), 41)
        _1099CVM.EventCode = drImportedExcel("f6").ToString()
        _1099CVM.AmtFairMarket = drImportedExcel("f7").ToString()
        Dim fVal As New _1099CValidator
        Return fVal.ValidImport(_1099CVM)
    End Function

    ''' <summary>
    ''' Nothing or empty gives String.Empty; numeric text is read as an OLE Automation date serial;
    ''' other text becomes a short date when Date.TryParse accepts it and is returned unchanged
    ''' otherwise, so the validator can still reject it.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            ' Numeric text such as '43100.75' is treated as the serial for day 43100 at midnight,
            ' and the resulting Date is converted implicitly to the String result.
            If IsNumeric(dtStr) Then
                ' Fix drops the time fraction of a serial.
                Return Date.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            End If
            ' check for date type
            Dim dt As Date
            ' Parsing follows the current culture, so the same text can be read as a different
            ' date on machines with other date settings.
            If Date.TryParse(dtStr, dt) Then
                Return dt.ToString("d")
            End If
            Return dtStr
        Else
            Return String.Empty
        End If
    End Function
#End Region

#End Region

End Class
