' Imports a 1098E Excel worksheet for the current filer: it reads the sheet into DtImportedExcel,
' validates each row, copies failing rows into DtError and the ErrorExcels table, creates or
' updates recipients, and saves one form per recipient through stored procedures. The steps share
' the DtImportedExcel and DtError tables, and the added Error column carries each row's state from
' one step to the next: validation text or "Blank", then "1" or "2" after DeleteExcelErrorData,
' then a recipient id after Modify, Update or PrepareData, which UpdateTaxForm reads as
' RecipientId. Each step therefore expects the earlier ones to have run on the same instance.
' Recipients are matched by the trimmed key "TIN FIRSTNAME LASTNAME" through the
' GetRecipientIdByFilerAndNo procedure.
Imports LanraNix.Utilities
Imports LanraNix.Utilities.StringUtil
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.OleDb
Imports LanraNix.TaxSoftware.Model
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.ViewModel.Validation
Imports System.Data.Entity

''' <summary>
''' Overrides the base import steps for the 1098E layout; CurrFilerVm, DtImportedExcel, DtError,
''' StrErrorResult, DBConnString and _Context are used here without being declared in this class.
''' </summary>
Public Class ExcelImport1098EVM
    Inherits _BaseExcelImport

#Region "Private"
    Private _vm As FilerVm
    ''' <summary>
    ''' Passed to every RecipientVM this class builds, in ValidateFields, Modify and Update, and
    ''' stays Nothing until SetVmMdiHost is called.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM
    ''' <summary>
    ''' Typed as Object; the constructor stores the string "1098E", which is used as the sheet name
    ''' in the query, as the FileType value and in the template error message.
    ''' </summary>
    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Typed as Object but holds an Integer, so arithmetic on it in GetExcelData and
    ''' RemoveImportInstructionRows is late bound.
    ''' </summary>
    Private _CountOfInstructionRows As Object
    Private _FirstRow As String
    Private _StartCell As String
    Private _EndCell As String
    ''' <summary>
    ''' Shared, so every instance of this class reads and writes the same message.
    ''' </summary>
    Private Shared _Message As String
#End Region

#Region "Public"

#Region "Set Connect toViewModel"
    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(ByVal value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' CType throws InvalidCastException when the value is not an MdiHostVM; a Nothing value is
    ''' stored as Nothing.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(ByVal value As Object)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(ByVal value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property
#End Region

#End Region

#Region "Settings"
    Protected Overrides Property NameOfExcelWorksheet() As Object
        Get
            Return _NameOfExcelWorksheet
        End Get
        Set(ByVal value As Object)
            _NameOfExcelWorksheet = value
        End Set
    End Property

    Protected Property CountOfInstructionRows() As Object
        Get
            Return _CountOfInstructionRows
        End Get
        Set(ByVal value As Object)
            _CountOfInstructionRows = value
        End Set
    End Property

    Protected Property FirstRow() As String
        Get
            Return _FirstRow
        End Get
        Set(ByVal value As String)
            _FirstRow = value
        End Set
    End Property

    Protected Property StartCell() As String
        Get
            Return _StartCell
        End Get
        Set(ByVal value As String)
            _StartCell = value
        End Set
    End Property

    Protected Property EndCell() As String
        Get
            Return _EndCell
        End Get
        Set(ByVal value As String)
            _EndCell = value
        End Set
    End Property

    Public Shared Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Fixes the layout for this form: sheet "1098E", one instruction row, and a read range that
    ''' starts at A1 and ends in column R.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        Me.NameOfExcelWorksheet = "1098E"
        ' A value of 1 means only the header row comes before the data: GetExcelData adds 1 to the
        ' requested count when building EndCell, and RemoveImportInstructionRows then has no rows
        ' to remove.
        Me.CountOfInstructionRows = 1
        Me.FirstRow = "A1:R1"
        Me.StartCell = "A1"
    End Sub
    ''' <summary>
    ''' Left empty because the constructor already assigns every setting.
    ''' </summary>
    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Returns String.Empty on success and a user-facing message otherwise; excelDataTable is
    ''' assigned only on the success path.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim strFolderName = "Temp"
            ' The user's file is copied to a fixed name, excel.xlsx, in a Temp folder under the
            ' application directory, and all later reads use the copy, not the user's file.
            Dim strPath = My.Application.Info.DirectoryPath & "\" & strFolderName & "\"
            FileCopy(excelFileLocation, strPath & "excel.xlsx")
            strPath = strPath & "excel.xlsx"


            Dim Spreadsheet As SpreadsheetDocument
            Try
                ' Opened read-only only to read the package Title; a file that is not a valid
                ' package ends here with the "not a correct file" message.
                Spreadsheet = SpreadsheetDocument.Open(strPath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            ' The Title document property serves as the template marker, and the package is closed
            ' in both branches before OleDb opens the same copy.
            Dim title = Spreadsheet.PackageProperties.Title
            If title IsNot Nothing Then
                Spreadsheet.Close()
                ' Only workbooks whose title contains "2017" go on to be read; any other title, or
                ' none at all, returns the template message.
                If title.ToString().Contains("2017") Then
                    Me.EndCell = "R"


                    ' Example: 50 records requested with 1 instruction row gives 50 + 1 = 51, so
                    ' EndCell becomes "R51" and the range covers the header row plus 50 data rows.
                    Me.EndCell = Me.EndCell & CStr(CountOfRecordsRequested + Me.CountOfInstructionRows)
                    ' HDR=YES makes the first row of the range the column names (TIN, FIRSTNAME,
                    ' BOX1 and so on), which every later method indexes by name.
                    Dim excelConnection As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", strPath))

                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    ' With the defaults and 50 records this yields SELECT * FROM [1098E$A1:R51].
                    Dim strQuery = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, Me.StartCell, Me.EndCell)
                    Try
                        Dim excelAdapter = New OleDbDataAdapter(strQuery, excelConnection)
                        ' Clear removes rows but keeps columns, so columns added by an earlier
                        ' import on this instance remain and CreateImportDataTableFields skips
                        ' adding them again.
                        DtImportedExcel.Clear()
                        excelAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure while filling, such as a workbook without a sheet named
                        ' 1098E, is reported as the wrong template.
                        Return "Please choose a " + Me.NameOfExcelWorksheet + " template."
                    End Try

                    ' A range holding only the header row fills zero rows and is treated as an
                    ' invalid file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                    ' The temporary copy is deleted only on this success path; every earlier
                    ' return leaves excel.xlsx in the Temp folder until the next import copies
                    ' over it.
                    Kill(strPath)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                Spreadsheet.Close()
                Return "Please get the template and try again."
            End If
        Catch excelEx As OleDbException
            ' This one OleDb error code is reported as the file still being open; every other
            ' OleDb error is returned with the method name and the provider's message.
            If excelEx.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", excelEx.Message)
            End If
        End Try
        Return String.Empty
    End Function

    Public Function GetCountry(ByVal CountryCode As String) As String

        Try
            Dim strCountry As String = _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Removes rows from the top of the table, counting down so each RemoveAt leaves the lower
    ''' indexes unchanged; returns an error string instead of throwing when the table is missing or
    ''' too short.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Dim intloop As Integer
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")

        End If

        ' With CountOfInstructionRows = 1 the loop runs from -1 down to 0 and executes no
        ' iterations, because HDR=YES has already consumed the header row as column names.
        For intloop = CountOfInstructionRows - 2 To 0 Step -1 ' Subtract two to account for the header row
            DtImportedExcel.Rows.RemoveAt(intloop)
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the bookkeeping columns that ValidateExcelData fills for every row and that later steps
    ''' read.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        ' The presence of "Error" guards the whole block, so a second call on the same table adds
        ' nothing and avoids duplicate-column exceptions.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "ClientId",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "isVoid",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsCorrected",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "TaxYear",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsPrinted",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsEfile",
                .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsFinished",
                .DataType = GetType(String)})

            ' The only typed column here; ValidateExcelData stores CurrFilerVm.Id into it, and the
            ' other flags are stored as text such as "False".
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(Integer)})

            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Builds the DtError schema once; its column names must match those copied in
    ''' GetImportErrorData and read in SaveToErrorExcel.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "TIN",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FIRSTNAME",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "LASTNAME",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ADDRESS1",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ADDRESS2",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "CITY",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "STATE",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ZIP",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)})
        End If


        Return String.Empty

    End Function


    Public Overrides Sub DeleteData()
        Try
            Dim paramsRecip(2) As SqlParameter
            paramsRecip(0) = New SqlParameter("@FormTable", "IrsFormData1098E")
            paramsRecip(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", paramsRecip)
        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Fills each row's Error column with validation messages, drops rows that are entirely blank,
    ''' then stamps the bookkeeping columns; rows that keep an empty Error are the ones
    ''' DeleteExcelErrorData treats as valid.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim i As Integer = 0
        Try
            Dim cnt = DtImportedExcel.Rows.Count - 1

            For i = 0 To cnt
                ' The shared buffer is reset for each row, so every failing row's text starts with
                ' "Error |", the prefix GetImportErrorData looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' A blank country defaults to "US", which sends ValidateFields, Modify and Update
                ' down the STATE/ZIP branch rather than PROVINCE/POSTALCODE.
                If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString())

                End If

                Dim dicValidationResult As Dictionary(Of String, String) = ValidateFields(CType(DtImportedExcel.Rows(i), DataRow))
                For Each vr As KeyValuePair(Of String, String) In dicValidationResult
                    ' Each validator key must contain a "|" followed by a comma-separated list of
                    ' column names; for a key like "Name|FIRSTNAME,LASTNAME" with both columns
                    ' present, the message is appended twice, giving "Error |msg|msg|".
                    For Each strColumn In vr.Key.Split("|"c)(1).Split(","c)



                        If DtImportedExcel.Columns.Contains(strColumn) Then
                            Me.StrValidationResult = vr.Value
                            StrErrorResult.Append(Me.StrValidationResult + "|")



                            ' Error is written only when a listed column exists in the sheet, so a
                            ' row whose messages all name absent columns keeps an empty Error.
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If

                    Next
                Next

                ' A row with no first name, no last name and no recorded error is marked "Blank",
                ' and the TIN and FIRSTNAME placeholders fill the row until the loop below removes
                ' it.
                If DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(i).Item("LASTNAME").ToString() = String.Empty AndAlso DtImportedExcel.Rows(i).Item("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("TIN") = "Blank"
                    DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
                End If

            Next i
            Threading.Thread.Sleep(100)

            Dim i2 As Integer

            ' Counting down lets RemoveAt delete marked rows without shifting rows that have not
            ' been checked yet.
            For i2 = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i2)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i2)
                End If
            Next

            ' Every remaining row gets ClientId "1"; Modify and Update process only rows whose
            ' ClientId is "1" and whose Error is "1".
            For i3 = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i3)("IsVoid") = "False"
                DtImportedExcel.Rows(i3)("IsCorrected") = "False"
                DtImportedExcel.Rows(i3)("TaxYear") = "2017"
                DtImportedExcel.Rows(i3)("IsPrinted") = "False"
                DtImportedExcel.Rows(i3)("ClientId") = "1"
                DtImportedExcel.Rows(i3)("IsEfile") = "False"
                DtImportedExcel.Rows(i3)("IsFinished") = "True"
                DtImportedExcel.Rows(i3)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i3)("FileType") = NameOfExcelWorksheet
            Next
            ' The sort applies only to DefaultView; the Rows collection that the later loops index
            ' keeps its original order.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)


        Catch ex As Exception
            Dim strMsg As String = ex.Message
            Dim CaptionMsg As String = "Excel Data Validation"
            StringUtil.RetVar = MyMsg.xMsgBox(strMsg, CaptionMsg & "", MyMsg.MyButtons.MyOKOnly + MyMsg.MyIcons.MyStopIcon, MyMsg.DefaultButton.Button1, )
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For j As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(j)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(j)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try
    End Function

    ''' <summary>
    ''' Copies each row whose Error begins with "Error" into DtError and hands DtError itself back
    ''' to the caller; a failure is shown in a message box and String.Empty is returned in every
    ''' case.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim strError As String

            ' This first NewRow is never added; each matching row below creates its own.
            Dim row As DataRow = DtError.NewRow()
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strError = String.Empty
                strError = DtImportedExcel.Rows(i)("Error").ToString()
                ' Substring(0, 5) reads the first five characters; status values such as "Blank"
                ' have already been removed, and a failing row begins with "Error |".
                If strError.Length > 0 AndAlso strError.Substring(0, 5) = "Error" Then
                    row = DtError.NewRow()
                    row("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    row("TIN") = DtImportedExcel.Rows(i)("TIN").ToString()
                    row("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                    row("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                    row("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString()
                    row("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString()
                    row("CITY") = DtImportedExcel.Rows(i)("CITY").ToString()
                    row("STATE") = DtImportedExcel.Rows(i)("STATE").ToString()
                    row("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString()
                    row("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                    row("Error") = DtImportedExcel.Rows(i)("Error").ToString()

                    DtError.Rows.Add(row)
                End If
            Next
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim strMsg As String = ex.Message
            Dim CaptionMsg As String = "Excel Data Error"
            StringUtil.RetVar = MyMsg.xMsgBox(strMsg, CaptionMsg & "", MyMsg.MyButtons.MyOKOnly + MyMsg.MyIcons.MyStopIcon, MyMsg.DefaultButton.Button1, )
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps only rows that passed validation, marks them "1", and then marks "2" on those whose
    ''' recipient already exists, so Modify and Update act only on rows still marked "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' Any non-empty Error removes the row, including validation text and the message
            ' written by ValidateExcelData's catch block.
            If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next i

        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i)("Error") = "1"
        Next i

        Dim SSN As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim strNotFoundMsg As String = String.Empty

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1


                SSN = DtImportedExcel.Rows(i)("TIN").ToString()
                firstName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                lastName = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                ' Example: TIN "123456789", first name "Ann", last name "Lee" give the key
                ' "123456789 Ann Lee"; with a blank first name the key is "123456789  Lee",
                ' because Trim clears only the ends.
                Dim fullName As String = SSN & " " & firstName & " " & lastName
                fullName = fullName.Trim()


                Dim param(2) As SqlParameter

                param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlParameter("@Number", fullName)
                Dim dSet As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)

                ' A match means the recipient already exists for this filer, so the row is marked
                ' "2" and skipped by Modify and Update.
                If dSet.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"

                End If
            Next i

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the filer's stored error rows with the current contents of DtError; the removal
    ''' runs outside the Try, so a failure there goes to the caller rather than to the message box.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()

        Try

            Dim model As ErrorExcel


            Dim cntError As Integer = DtError.Rows.Count - 1

            Dim iR As Integer = 0
            ' DtError is walked from its last row to its first, so with 3 error rows the row at
            ' index 2 gets RecordCountPerFiler 1 and the row at index 0 gets 3.
            For i As Integer = cntError To 0 Step -1
                iR += 1

                model = New ErrorExcel()
                model.FilerId = CurrFilerVm.Id.ToString()
                model.RecordCountPerFiler = iR
                model.TaxId = DtError.Rows(i)("TIN").ToString()
                model.FirstName = DtError.Rows(i)("FIRSTNAME").ToString()
                model.LastName = DtError.Rows(i)("LASTNAME").ToString()
                model.Address1 = DtError.Rows(i)("ADDRESS1").ToString()
                model.Address2 = DtError.Rows(i)("ADDRESS2").ToString()
                model.City = DtError.Rows(i)("CITY").ToString()
                model.State = DtError.Rows(i)("STATE").ToString()
                model.Zip = DtError.Rows(i)("ZIP").ToString()
                model.FileType = DtError.Rows(i)("FileType").ToString()
                model.ValidationError = DtError.Rows(i)("Error").ToString()


                _Context.ErrorExcels.Add(model)
                ' Changes are saved after each added record instead of once at the end.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next i

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' For each new row (Error "1", ClientId "1") it fills a RecipientVM from the sheet, then
    ''' either updates the recipient found by the name key or attaches the row to an existing entity
    ''' found by encrypted TaxId, and writes the resulting recipient id back into Error for
    ''' UpdateTaxForm.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dictResult = New Dictionary(Of String, String)()
        Dim dictRecipient = New Dictionary(Of String, String)()
        Try

            Dim strSSN As String = String.Empty
            Dim strFullName As String = String.Empty


            Dim cnt As Integer = 0


            ' Rows are typed Object, so indexing and the "1" comparisons below are late bound.
            For Each dr As Object In DtImportedExcel.Rows


                dr.ToString().Split("|"c)
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    cnt = 0
                    ' The key here uses only the first 11 characters of TIN, so it equals the key
                    ' built in DeleteExcelErrorData and PrepareData only when the TIN is 11
                    ' characters or shorter.
                    strSSN = GetLeft(dr("TIN"), 11)
                    Dim objRecipientVM As RecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)




                    With objRecipientVM
                        .EntityAddress.AddressLine1 = GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = GetLeft(dr("COUNTRYCODE"), 2)

                        ' The first two letters of the country code choose the fields: "us" in any
                        ' case uses STATE and ZIP cut to 3 and 11 characters, and anything else
                        ' uses PROVINCE and POSTALCODE cut to 21 and 16.
                        If GetLeft(dr("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(dr("ZIP"), 11)

                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("POSTALCODE"), 16)
                        End If

                        .Phone.Number = GetLeft(dr("PHONE"), 16)


                        .TaxId = GetLeft(dr("TIN"), 12)
                        .PersonNameLast = GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = GetLeft(dr("SUFFIX"), 4)
                        strFullName = strSSN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41)

                        .Description = strFullName

                    End With
                    ' Rebuilt outside the With block and trimmed so it matches the trimmed keys
                    ' used in DeleteExcelErrorData and PrepareData.
                    strFullName = strSSN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41)

                    strFullName = strFullName.Trim()

                    Dim param(2) As SqlParameter
                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlParameter("@Number", strFullName)
                    Dim dSet As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                    Dim dTable As DataTable = dSet.Tables(0)


                    ' When the key matches, Error is replaced by the found recipient id, and the
                    ' second column of the result supplies BusinessEntityId.
                    If dTable.Rows.Count > 0 Then
                        'Modify the existing recipient
                        dr("Error") = dTable.Rows(0)(0)
                        objRecipientVM.Id = dTable.Rows(0)(0)
                        objRecipientVM.BusinessEntityId = dTable.Rows(0)(1)
                        objRecipientVM.Update()

                    Else
                        'Add a NEW Recipient here
                        Dim param1(5) As SqlParameter
                        ' The entity is looked up by encrypted TIN together with first name, last
                        ' name, an empty company name and the filer id.
                        param1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strSSN))
                        param1(1) = New SqlParameter("@FirstName", GetLeft(dr("FirstName"), 41))
                        param1(2) = New SqlParameter("@LastName", GetLeft(dr("LastName"), 41))
                        param1(3) = New SqlParameter("@CompanyName", "")
                        param1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dSet1 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", param1)

                        ' UpdateRecipient returns a recipient id for the found entity; that id
                        ' replaces Error and becomes the view model's Id.
                        If dSet1.Tables(0).Rows.Count > 0 Then
                            Dim param2(2) As SqlParameter
                            param2(0) = New SqlParameter("@RecipientEntityId", dSet1.Tables(0).Rows(0)(0))
                            param2(1) = New SqlParameter("@FullName", strFullName)
                            Dim dSet2 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", param2)

                            dr("Error") = dSet2.Tables(0).Rows(0)(0)
                            objRecipientVM.Id = CInt(dSet2.Tables(0).Rows(0)(0))
                            objRecipientVM.BusinessEntityId = CInt(dSet1.Tables(0).Rows(0)(0))
                        End If
                        ' Update runs whether or not an entity was found; when none was found, Id
                        ' is not assigned here and the row's Error stays "1".
                        objRecipientVM.Update()

                    End If
                    cnt = cnt + 1
                End If
            Next

            ' One SaveChanges call after all rows, in addition to whatever each RecipientVM.Update
            ' call saves.
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim strMsg As String = ex.Message
            Dim CaptionMsg As String = "Save Recipient Records"
            StringUtil.RetVar = MyMsg.xMsgBox(strMsg, CaptionMsg & "", MyMsg.MyButtons.MyOKOnly + MyMsg.MyIcons.MyStopIcon, MyMsg.DefaultButton.Button1, )
        End Try
        If dictRecipient.Count > 0 Then
            Return dictRecipient
        End If
    End Function
    ''' <summary>
    ''' Same flow as Modify.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dictResult = New Dictionary(Of String, String)()
        Dim dictRecipient = New Dictionary(Of String, String)()
        Try

            Dim strSSN As String = String.Empty
            Dim strFullName As String = String.Empty

            Dim cnt As Integer = 0

            For Each dr As Object In DtImportedExcel.Rows

                dr.ToString().Split("|"c)
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    cnt = 0
                    strSSN = GetLeft(dr("TIN"), 11)
                    Dim objRecipientVM As RecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)


                    With objRecipientVM
                        .EntityAddress.AddressLine1 = GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = GetLeft(dr("COUNTRYCODE"), 2)

                        If GetLeft(dr("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = GetLeft(dr("ZIP"), 11)

                        Else
                            .EntityAddress.StateOrProvince = GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = GetLeft(dr("POSTALCODE"), 16)
                        End If

                        .Phone.Number = GetLeft(dr("PHONE"), 16)


                        .TaxId = GetLeft(dr("TIN"), 12)
                        .PersonNameLast = GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = GetLeft(dr("SUFFIX"), 4)
                        strFullName = strSSN & " " & GetLeft(dr("FIRSTNAME"), 41) & " " & GetLeft(dr("LASTNAME"), 41)

                        .Description = strFullName

                    End With

                    Dim param(2) As SqlParameter
                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlParameter("@Number", strFullName)
                    Dim dSet As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                    Dim dTable As DataTable = dSet.Tables(0)


                    If dTable.Rows.Count > 0 Then
                        'Modify the existing recipient



                        dr("Error") = dTable.Rows(0)(0)
                        objRecipientVM.Id = CInt(dTable.Rows(0)(0))
                        objRecipientVM.BusinessEntityId = dTable.Rows(0)(1)
                        objRecipientVM.Update()

                    Else
                        'Add a NEW Recipient here
                        Dim param1(5) As SqlParameter
                        param1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strSSN))
                        param1(1) = New SqlParameter("@FirstName", GetLeft(dr("FIRSTNAME"), 41))
                        param1(2) = New SqlParameter("@LastName", GetLeft(dr("LastName"), 41))
                        param1(3) = New SqlParameter("@CompanyName", "")
                        param1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dSet1 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", param1)

                        If dSet1.Tables(0).Rows.Count > 0 Then
                            Dim param2(2) As SqlParameter
                            param2(0) = New SqlParameter("@RecipientEntityId", dSet1.Tables(0).Rows(0)(0))
                            param2(1) = New SqlParameter("@FullName", strFullName)
                            Dim dSet2 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", param2)

                            dr("Error") = dSet2.Tables(0).Rows(0)(0)
                            objRecipientVM.Id = CInt(dSet2.Tables(0).Rows(0)(0))
                            objRecipientVM.BusinessEntityId = CInt(dSet1.Tables(0).Rows(0)(0))
                        End If
                        objRecipientVM.Update()

                    End If
                    cnt = cnt + 1
                End If
            Next

            _Context.SaveChanges()

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim strMsg As String = ex.Message
            Dim CaptionMsg As String = "Save Recipient Records"
            StringUtil.RetVar = MyMsg.xMsgBox(strMsg, CaptionMsg & "", MyMsg.MyButtons.MyOKOnly + MyMsg.MyIcons.MyStopIcon, MyMsg.DefaultButton.Button1, )
        End Try
        If dictRecipient.Count > 0 Then
            Return dictRecipient
        End If
    End Function
    ''' <summary>
    ''' Does no work and returns String.Empty; rows are saved through Modify or Update and then
    ''' UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' The recipient id found for each row replaces its Error value, and UpdateTaxForm reads that
    ''' value as RecipientId. Rows with no match get 0, so their status value is not read as a
    ''' recipient id.
    ''' </summary>
    Public Overrides Sub PrepareData()
        ' Uses the full TIN in the key, as DeleteExcelErrorData does; an exception stops the loop,
        ' shows a message box, and leaves later rows with their earlier Error values.
        Dim strSSN As String
        Dim strFirstName As String
        Dim strLastName As String
        Dim strFullName As String

        Dim dTable As DataTable
        Try
            Dim cntrR As Integer = DtImportedExcel.Rows.Count - 1
            Dim irowR As Integer = 0


            For irowR = 0 To cntrR
                strSSN = DtImportedExcel.Rows(irowR).Item("TIN").ToString()
                strFirstName = DtImportedExcel.Rows(irowR).Item("FIRSTNAME").ToString()
                strLastName = DtImportedExcel.Rows(irowR).Item("LASTNAME").ToString()
                strFullName = strSSN & " " & strFirstName & " " & strLastName
                strFullName = strFullName.Trim()

                Dim param(2) As SqlParameter
                param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                param(1) = New SqlParameter("@Number", strFullName)
                dTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)
                If dTable.Rows.Count > 0 Then
                    DtImportedExcel.Rows(irowR).Item("Error") = dTable.Rows(0)(0)
                Else
                    DtImportedExcel.Rows(irowR).Item("Error") = "0"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' Inserts one 1098E form per row through SaveForm1098E, using the recipient id held in Error
    ''' and the next free ClientId for that recipient; the first failure stops the loop and is shown
    ''' in a message box, and the method always returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each dr As Object In DtImportedExcel.Rows

                ' Error must hold the recipient id as integer text by now; the same value is sent
                ' as @RecipientId. A row whose recipient PrepareData did not find holds 0 and gets
                ' no form.
                Dim irSec As Integer = CInt(Trim(dr("Error").ToString()))
                If irSec = 0 Then Continue For
                '  No real primary key for 1098E so check that one does not already exist before insert
                Dim strClientId = (From form In _Context.IrsFormData1098E
                                   Where form.RecipientId = irSec
                                   Order By form.ClientId.Length Descending, form.ClientId Descending
                                   Take 1
                                   Select form.ClientId).FirstOrDefault

                ' Ordering by length and then by text gives the numeric maximum for digit-only
                ' ids, since "10" is longer than "9"; with existing ids "9" and "10" the next is
                ' "11", and with none it is 1.
                If String.IsNullOrWhiteSpace(strClientId) Then
                    strClientId = 1
                Else
                    strClientId = CStr(Integer.Parse(strClientId) + 1)
                End If

                Dim strError As String() = dr.ToString().Split("|"c)

                Dim iSaveform1098E(22) As SqlParameter
                iSaveform1098E(0) = New SqlParameter("@AccountNumber", GetLeft(dr("ACCOUNT_NO"), 20))
                iSaveform1098E(1) = New SqlParameter("@AmtLoanInterest", GetLeft(ExcelUtil.GetAmount(dr("BOX1")), 13))
                ' A blank BOX2 is sent as "False"; any other value is trimmed, uppercased and cut
                ' to 5 characters, so " true " becomes "TRUE".
                iSaveform1098E(2) = New SqlParameter("@IsFeeIncluded", GetLeft(If(UCase(dr("BOX2").ToString().Trim()) = "", "False", UCase(dr("BOX2").ToString().Trim())), 5))

                iSaveform1098E(8) = New SqlParameter("@IsEFIle", False)
                iSaveform1098E(9) = New SqlParameter("@IsCorrected", "False")
                ' The tax year comes from SoftwareTaxYear, not from the TaxYear column that
                ' ValidateExcelData stamps on each row.
                iSaveform1098E(10) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                iSaveform1098E(11) = New SqlParameter("@IsFinished", "True")
                iSaveform1098E(12) = New SqlParameter("@ClientId", strClientId)
                iSaveform1098E(13) = New SqlParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                iSaveform1098E(14) = New SqlParameter("@IsVoid", "False")
                iSaveform1098E(15) = New SqlParameter("@IsPrinted", "False")
                iSaveform1098E(16) = New SqlParameter("@IsEdit", "False")
                Dim rows As Integer = DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1098E", iSaveform1098E)


            Next

        Catch ex As Exception
            Dim strMsg As String = ex.Message
            Dim CaptionMsg As String = "Save Tax Data"
            StringUtil.RetVar = MyMsg.xMsgBox(strMsg, CaptionMsg & "", MyMsg.MyButtons.MyOKOnly + MyMsg.MyIcons.MyStopIcon, MyMsg.DefaultButton.Button1, )
        End Try


        Return Nothing
    End Function


    ''' <summary>
    ''' A numeric string is read as a day serial number with its fraction dropped; other text that
    ''' parses as a date is returned in short-date form, unparsable text is returned unchanged, and
    ''' null or empty input returns String.Empty.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim tmpDate As Date
                If DateTime.TryParse(dtStr, tmpDate) Then
                    Return tmpDate.ToString("d")
                Else
                    Return dtStr
                End If

            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Builds throwaway recipient and form view models from one row and returns the validator's
    ''' results, keyed by strings that ValidateExcelData splits on "|" and ",".
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim objR As RecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        objR.TaxId = drImportedExcel("TIN").ToString()
        objR.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
        objR.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
        objR.PersonNameLast = drImportedExcel("LASTNAME").ToString()
        objR.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()

        objR.EntityAddress = New AddressInfo()
        objR.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
        objR.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
        objR.EntityAddress.City = drImportedExcel("CITY").ToString()
        objR.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
        objR.Phone.Number = drImportedExcel("PHONE").ToString()


        ' UCase makes the test case-insensitive; by this point ValidateExcelData has already
        ' replaced a blank country with "US".
        If UCase(objR.EntityAddress.CountryCode) = "US" Then
            objR.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            objR.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
        Else
            objR.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            objR.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        End If


        Dim Obj1098E As IrsForm1098EVM = New IrsForm1098EVM(objR)

        Obj1098E.AccountNumber = drImportedExcel("ACCOUNT_NO").ToString
        Obj1098E.AmtLoanInterest = GetLeft(drImportedExcel("BOX1").ToString(), 13)
        ' Only TRUE, FALSE or blank (after trimming and uppercasing) are parsed into
        ' IsFeeIncluded; any other value sets IsBoolean to False and leaves IsFeeIncluded unset
        ' for the validator to see.
        If drImportedExcel("BOX2").ToString.ToUpper.Trim = "FALSE" Or drImportedExcel("BOX2").ToString.ToUpper.Trim = "" Or drImportedExcel("BOX2").ToString.ToUpper.Trim = "TRUE" Then
            Obj1098E.IsFeeIncluded = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX2").ToString.ToUpper.Trim))
            Obj1098E.IsBoolean = True
        Else
            Obj1098E.IsBoolean = False
        End If

        Dim objValidator As New FormValidation._1098EValidator
        Dim errors As Dictionary(Of String, String)
        errors = objValidator.ValidImport(Obj1098E)
        Return errors
    End Function

End Class
