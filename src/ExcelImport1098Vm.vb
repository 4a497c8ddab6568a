' Imports 1098 mortgage-interest records from an Excel template, checks each row, keeps a list of
' the failing rows, creates or refreshes the filer's recipients, and then saves one 1098 form per
' remaining row through stored procedures. GetExcelData reads and trims the sheet, and
' ValidateExcelData normalises and validates each row. GetImportErrorData and SaveToErrorExcel
' copy the rows with validation text into DtError and the ErrorExcels table, and
' DeleteExcelErrorData then drops those rows. Modify or Update write the recipients, and
' PrepareData and UpdateTaxForm attach each form to a recipient id. Each step reads what the step
' before it left in the Error column, so the steps depend on running in that order. Recipients are
' found by a text key made of tax id, first name, last name and company name joined by spaces, and
' each step builds that key itself, differing in trimming, width and whether the tax id is
' encrypted.
Imports LanraNix.TaxSoftware.Model
Imports System.Data.OleDb
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
''' <summary>
''' Imports 1098 forms from the "1098" sheet of the tax year's template for the current filer.
''' The steps share DtImportedExcel, and its Error column carries state from one step to the next:
''' first validation text, then the "1" and "2" markers, then the recipient id that
''' UpdateTaxForm saves against.
''' </summary>
Public Class ExcelImport1098Vm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' _currMdiHostVm is handed to each RecipientVM created in ValidateFields, Modify and Update.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(ByVal value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' The property takes Object, so the value is converted to MdiHostVM only when it is assigned,
    ''' and a value of any other type fails there with an invalid cast.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(ByVal value As Object)
            _currMdiHostVm = value
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(ByVal value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' CountOfInstructionRows counts the template rows above the first record, including the
    ''' heading row. GetExcelData adds it to the requested count to find the last row to read, and
    ''' RemoveImportInstructionRows drops the instruction rows that remain once OLE DB has used the
    ''' heading row for column names.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property StartCell As String
    Protected Property EndCell As String
    Public Shared Property Message As String

    ''' <summary>
    ''' Fixes the sheet name, the nine-row template preamble and the top-left cell. EndCell is left
    ''' to GetExcelData because it depends on how many records the user asks for.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1098"
        CountOfInstructionRows = 9
        StartCell = "A1"
    End Sub

    Protected Overrides Sub SetSettings()

    End Sub

    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' For an unknown code, FirstOrDefault returns Nothing and .Code throws, and the
            ' catch turns that into returning the code unchanged. A database failure is
            ' handled the same way.
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).FirstOrDefault().Code.ToString
        Catch ex As Exception
            Return CountryCode
        End Try
    End Function

    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            ' The method works on a copy named excel.xlsx in a Temp folder beside the executable,
            ' so the user's file is only read. If that folder is missing, FileCopy fails with an
            ' exception that is not an OleDbException, so the exception leaves this method.
            Dim TempFolderName As String = "Temp"
            Dim FolderLocation As String
            Dim PathName As String
            FolderLocation = My.Application.Info.DirectoryPath & "\" & TempFolderName & "\"
            FileCopy(excelFileLocation, FolderLocation & "excel.xlsx")
            PathName = FolderLocation & "excel.xlsx"

            Dim PackageTitle As String
            Dim doc As SpreadsheetDocument
            Try
                ' The workbook is opened read-only with the Open XML SDK only to read the package
                ' Title. Any failure to open it, such as a file that is not an xlsx package, ends
                ' the method here with a message.
                doc = SpreadsheetDocument.Open(PathName, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            PackageTitle = doc.PackageProperties.Title
            If Not PackageTitle Is Nothing Then
                ' Both branches close the document right after the title is read, before any OLE
                ' DB access to the same path.
                doc.Close()
                ' The template is recognised only by its package Title containing the software tax
                ' year. Any other title, or none, asks the user to get the template.
                If PackageTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' Columns A to AN are read, and the last row is the requested records plus the
                    ' instruction rows. For example, 50 records gives AN59, so A1:AN59 holds one
                    ' heading row and 58 data rows. Removing the remaining 8 instruction rows then
                    ' leaves 50 rows.
                    EndCell = "AN"
                    EndCell &= CStr(CountOfRecordsRequested + CountOfInstructionRows)
                    ' HDR=YES turns the first row of the range into column names. For that reason
                    ' the template's headings must match the field names read later, such as rfin,
                    ' rname1, CountryCode and f7_bit.
                    Dim excelConn As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", PathName))
                    ' The zero check comes after the connection object is built, but nothing has
                    ' been opened yet, so returning here leaves no connection open.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' For 50 records this produces SELECT * FROM [1098$A1:AN59].
                    Dim query As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim dAdapter As New OleDbDataAdapter(query, excelConn)
                        ' Fill opens and closes the connection itself. Clear removes earlier rows
                        ' but keeps earlier columns, so a second import in the same instance
                        ' reuses the table layout, and the added columns below are guarded by a
                        ' Contains check.
                        Me.DtImportedExcel.Clear()
                        dAdapter.Fill(Me.DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' These steps change DtImportedExcel in place. excelDataTable receives what
                    ' DeleteExtraNum returns, and the temporary copy is deleted on this path.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    Kill(PathName)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                doc.Close()
                Return "Please get the template and try again."
            End If
        Catch ex2 As OleDbException
            ' This error code is turned into a request to close the file. Any other OLE DB error
            ' is returned with its message under the method name.
            If ex2.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", ex2.Message)
            End If
        End Try
        ' An empty string means success. Every failure above is returned as message text rather
        ' than thrown, except exceptions that are not OleDbException.
        Return String.Empty
    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String
        ''' <summary>
        ''' Remove the instruction rows from the import DataTable object
        ''' </summary>
        ''' <returns>String - Empty if Successful, error otherwise</returns>
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else
            ' Removes indices CountOfInstructionRows - 2 down to 0, which is eight rows for the
            ' value 9, because the heading row was already used up by HDR=YES. Going from the
            ' highest index down keeps the lower indices valid while rows are deleted.
            For indx As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(indx)
            Next
        End If
        RemoveImportInstructionRows = String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        ''' <summary>
        ''' Add fields to the import DataTable object if not already present - irrelevant or
        ''' useless fields should be here as unalterable content provided with the template and
        ''' should only be deleted by code modification
        ''' </summary>
        ''' <returns>String - Empty if Successful, error otherwise</returns>
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            ' Only the Error column is tested. When it already exists none of the ten columns are
            ' added, so a second call on the same table adds nothing. ValidateExcelData later
            ' writes IsVoid, and a DataTable column name lookup falls back to a case-insensitive
            ' match, so that write reaches the isVoid column added here.
            If Not DtImportedExcel.Columns.Contains("Error") Then
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
        End If
        CreateImportDataTableFields = String.Empty
    End Function

    Protected Overrides Function CreateImportDataErrors() As String
        ''' <summary>
        ''' Add fields to the import DataTable object if not already present - irrelevant or
        ''' useless fields should be here as unalterable content provided with the template and
        ''' should only be deleted by code modification
        ''' </summary>
        ''' <returns>String - Empty if Successful, error otherwise</returns>
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            ' Adds DtError's columns once, guarded by its own Error column. These are the fields
            ' GetImportErrorData copies from each failing row and SaveToErrorExcel reads back, and
            ' FilerId is a text column here.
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
        End If
        CreateImportDataErrors = String.Empty
    End Function

    ''' <summary>
    ''' Deletes every saved 1098 form of the current filer through DeleteFormsByFiler. A failure
    ''' is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParams(2) As SqlClient.SqlParameter
            sqlParams(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1098")
            sqlParams(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Normalises and validates each row, removes empty template lines, then fills the fixed
    ''' columns. Any exception is shown in a message box, and the rows not yet validated get
    ''' its message as their error.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim row As Integer
        Try
            Dim lastRowIndex As Integer = DtImportedExcel.Rows.Count - 1
            ' Each row starts with a fresh "Error |" prefix. That prefix reaches the Error column
            ' only when at least one reported field exists in the table, so a row with no errors
            ' keeps an empty Error.
            For row = 0 To lastRowIndex
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' After this step the column holds the code for codes found in
                ' lkupCountries, the text as typed for codes not found, and "US" for blanks.
                ' Later steps compare it with "US" to choose rstate and rzip over Province and
                ' PostalCode.
                If DtImportedExcel.Rows(row)("CountryCode").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(row)("CountryCode") = GetCountry(DtImportedExcel.Rows(row)("CountryCode").ToString)
                End If
                ' f7_bit is upper-cased and replaced by ExcelUtil.BooleanCheck's result before
                ' validation. ValidateFields runs BooleanCheck again on this stored value, and
                ' UpdateTaxForm later sends it as IsSameAddress.
                Dim ValueOfBoolField As String = DtImportedExcel.Rows(row)("f7_bit").ToString.ToUpper()
                DtImportedExcel.Rows(row)("f7_bit") = ExcelUtil.BooleanCheck(ValueOfBoolField)
                ' Each key is split at "|", and the part at index 1 is read as a comma-separated
                ' list of field names; a key without "|" throws and lands in the catch. The
                ' message is appended once for every listed field that is a column, so a key
                ' "x|rfin,rname1" with message "M" gives "Error |M|M|". Listed names that are not
                ' columns add nothing.
                Dim ListOfError As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(row))
                For Each kvp As KeyValuePair(Of String, String) In ListOfError
                    Dim ListOfField() As String = kvp.Key.Split("|"c)(1).Split(","c)
                    For Each FieldName As String In ListOfField
                        If DtImportedExcel.Columns.Contains(FieldName) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(row)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row counts as blank when all three name fields are empty and validation wrote
                ' nothing. The placeholders are set together with the "Blank" marker, and the next
                ' loop drops the row, so such rows never reach the error list. A nameless row that
                ' has validation errors is kept and reported.
                If DtImportedExcel.Rows(row)("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("LastName").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("CompanyName").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Blank"
                    DtImportedExcel.Rows(row)("rfin") = "Blank"
                    DtImportedExcel.Rows(row)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(row)("CompanyName") = "Name_Missing"
                End If
            Next
            Threading.Thread.Sleep(100)

            ' The loop walks backward so that RemoveAt does not shift rows that are still to be
            ' checked.
            For row = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(row)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(row)
                End If
            Next

            ' These fixed values are written to every kept row, including rows with errors.
            ' ClientId "1" is the value Modify and Update require before they touch a row.
            For row = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(row)("IsVoid") = "False"
                DtImportedExcel.Rows(row)("IsCorrected") = "False"
                ' This value is fixed at "2017". UpdateTaxForm sends
                ' _BaseVM.SoftwareTaxYear to the database instead of this column.
                DtImportedExcel.Rows(row)("TaxYear") = "2017"
                DtImportedExcel.Rows(row)("IsPrinted") = "False"
                DtImportedExcel.Rows(row)("ClientId") = "1"
                DtImportedExcel.Rows(row)("IsEfile") = "False"
                DtImportedExcel.Rows(row)("IsFinished") = "True"
                DtImportedExcel.Rows(row)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(row)("FileType") = NameOfExcelWorksheet
            Next
            ' Sorting DefaultView changes only the view. The later steps loop over Rows, so they
            ' keep the sheet order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Threading.Thread.Sleep(100)
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation")
            ' row is shared by all three loops, so it holds the index reached in whichever loop
            ' failed. Rows before that index keep their own text, and only rows from that index on
            ' whose Error is still empty get the exception message.
            For i As Integer = row To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try

    End Function

    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim ErrorString As String
            Dim myDataRow As DataRow = DtError.NewRow()
            ' This must run while Error still holds ValidateExcelData's text. A non-empty value
            ' shorter than five characters, such as the "1" or "2" markers set by
            ' DeleteExcelErrorData, makes Substring throw, and the catch then ends the copy with a
            ' message box.
            For row As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ErrorString = String.Empty
                ErrorString = DtImportedExcel.Rows(row)("Error").ToString
                ' Only rows whose Error starts with "Error", which are the rows with
                ' validation messages, are copied. DtError is cleared first, so a second call
                ' lists them once.
                If ErrorString.Length > 0 AndAlso ErrorString.Substring(0, 5) = "Error" Then
                    myDataRow = DtError.NewRow()
                    myDataRow("FilerId") = DtImportedExcel.Rows(row)("FilerId")
                    myDataRow("rfin") = DtImportedExcel.Rows(row)("rfin").ToString
                    myDataRow("rname1") = DtImportedExcel.Rows(row)("rname1").ToString
                    myDataRow("LastName") = DtImportedExcel.Rows(row)("LastName").ToString
                    myDataRow("CompanyName") = DtImportedExcel.Rows(row)("CompanyName").ToString
                    myDataRow("raddress1") = DtImportedExcel.Rows(row)("raddress1").ToString
                    myDataRow("raddress2") = DtImportedExcel.Rows(row)("raddress2").ToString
                    myDataRow("rcity") = DtImportedExcel.Rows(row)("rcity").ToString
                    myDataRow("rstate") = DtImportedExcel.Rows(row)("rstate").ToString
                    myDataRow("rzip") = DtImportedExcel.Rows(row)("rzip").ToString
                    myDataRow("FileType") = DtImportedExcel.Rows(row)("FileType").ToString
                    myDataRow("Error") = DtImportedExcel.Rows(row)("Error").ToString
                    DtError.Rows.Add(myDataRow)
                End If

            Next
            ' excelErrorTable receives DtError itself, not a copy. SaveToErrorExcel reads DtError
            ' directly, so it sees exactly the rows listed here.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        'Delete all rows with validation error. 
        For I As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' After ValidateExcelData, any non-empty Error is validation text, because blank rows
            ' have already been removed. A second call would remove every row, since all surviving
            ' rows then hold "1".
            If DtImportedExcel.Rows(I)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(I)
            End If
        Next
        'Mark the remaining rows, which have no errors
        For I As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(I)("Error") = "1"
        Next

        Dim lineTaxId As String = String.Empty
        Dim lineFirstName As String = String.Empty
        Dim lineLastName As String = String.Empty
        Dim lineCompanyName As String = String.Empty
        Try

            For I As Integer = 0 To DtImportedExcel.Rows.Count - 1
                lineTaxId = DtImportedExcel.Rows(I)("rfin").ToString()
                lineFirstName = DtImportedExcel.Rows(I)("rname1").ToString()
                lineLastName = DtImportedExcel.Rows(I)("LastName").ToString()
                lineCompanyName = DtImportedExcel.Rows(I)("CompanyName").ToString()
                ' The key is rfin, rname1, LastName and CompanyName joined with single spaces and
                ' trimmed only at the ends. For example, rfin "T1", an empty rname1, LastName
                ' "Lee" and an empty CompanyName give "T1  Lee", with two spaces inside. The tax
                ' id is used as typed here, not encrypted.
                Dim recipientFullName = lineTaxId + " " + lineFirstName + " " + lineLastName + " " + lineCompanyName
                recipientFullName = recipientFullName.Trim()
                Dim sqlParams(2) As SqlClient.SqlParameter

                sqlParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlClient.SqlParameter("@Number", recipientFullName)
                Dim _ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                ' A match means the filer already has this recipient, so the row is marked "2" and
                ' Modify and Update, which act only on "1", leave it alone. The form is still
                ' saved later, because PrepareData looks up every row again and overwrites this
                ' marker.
                If _ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(I)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            ' A lookup failure shows a message box and stops the loop, so the rows after the
            ' failing one keep "1".
            MsgBox(ex.Message)
        End Try
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = Me.CurrFilerVm.Id)) ' Delete errorExcel data to avoid multiple save 
        ' The delete is saved before the Try. A database failure here therefore leaves this method
        ' as an exception, while failures inside the loop only show a message box.
        _Context.SaveChanges()
        Try
            Dim intCount As Integer = DtError.Rows.Count - 1
            Dim ErrExcel As ErrorExcel
            Dim recordCountPerFiler As Integer = 0
            ' The loop walks DtError from the last row to the first, so RecordCountPerFiler counts
            ' in reverse. With three error rows, the last row gets 1 and the first row gets 3.
            For count As Integer = intCount To 0 Step -1
                recordCountPerFiler += 1
                ErrExcel = New ErrorExcel()
                ErrExcel.FilerId = CurrFilerVm.Id.ToString()
                ErrExcel.RecordCountPerFiler = recordCountPerFiler
                ErrExcel.TaxId = DtError.Rows(count)("rfin").ToString()
                ErrExcel.FirstName = DtError.Rows(count)("rname1").ToString()
                ErrExcel.LastName = DtError.Rows(count)("LastName").ToString()
                ErrExcel.CompanyName = DtError.Rows(count)("CompanyName").ToString()
                ErrExcel.Address1 = DtError.Rows(count)("raddress1").ToString()
                ErrExcel.Address2 = DtError.Rows(count)("raddress2").ToString()
                ErrExcel.City = DtError.Rows(count)("rcity").ToString()
                ErrExcel.State = DtError.Rows(count)("rstate").ToString()
                ErrExcel.Zip = DtError.Rows(count)("rzip").ToString()
                ErrExcel.FileType = DtError.Rows(count)("FileType").ToString()
                ErrExcel.ValidationError = DtError.Rows(count)("Error").ToString()
                _Context.ErrorExcels.Add(ErrExcel)
                ' Each record is saved on its own. A failure partway through keeps the records
                ' already saved and skips the rest.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim retVal As Dictionary(Of String, String)
        Dim SaveStatus As New Dictionary(Of String, String)
        Dim UpdateStatus As New Dictionary(Of String, String)

        Dim currRecipientVM As RecipientVM
        Dim taxId As String
        Dim PayerName As String
        Dim ClientId As Integer
        ' Creates recipients for rows marked "1" whose key the filer does not have yet. Rows whose
        ' key is found are skipped entirely, unlike in Update, which refreshes them.
        Try
            taxId = String.Empty
            PayerName = String.Empty
            ClientId = 0
            For Each row In DtImportedExcel.Rows
                Dim Errors() As String = row.ToString().Split("|"c)
                ' row is Object here, because For Each over DataRowCollection yields Object, so
                ' row("Error") and these comparisons are late-bound. ValidateExcelData sets
                ' ClientId "1" on every kept row, so the Error marker is what selects rows.
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    ClientId = 0
                    ' taxId is rfin passed through StringUtil.GetLeft with width 11, while the
                    ' recipient's TaxId below uses 12. Both the key and the encrypted @TaxId use
                    ' the width-11 value.
                    taxId = StringUtil.GetLeft(row("rfin"), 11)
                    currRecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With currRecipientVM
                        .EntityName2 = StringUtil.GetLeft(row("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("CountryCode"), 3)
                        ' The country test uses the value ValidateExcelData stored, compared with
                        ' "us" without regard to case. Any other value, including a code not found
                        ' in lkupCountries, takes Province and PostalCode.
                        If StringUtil.GetLeft(row("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 16)

                        .TaxId = StringUtil.GetLeft(row("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 4)

                        ' PayerName is not trimmed here, unlike the keys in DeleteExcelErrorData,
                        ' Update and PrepareData. For example, rfin "T1" and rname1 "Ann" with
                        ' empty last and company names give "T1 Ann  ", with two trailing spaces.
                        ' That text becomes both the Description and the lookup key.
                        PayerName = taxId + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41) + " " + StringUtil.GetLeft(row("CompanyName"), 41)
                        .Description = PayerName
                    End With
                    Dim sqlParams2(2) As SqlClient.SqlParameter
                    sqlParams2(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams2(1) = New SqlClient.SqlParameter("@Number", PayerName)
                    Dim _ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams2)
                    If _ds.Tables(0).Rows.Count = 0 Then 'Insert
                        Dim sqlParams(5) As SqlClient.SqlParameter
                        sqlParams(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        sqlParams(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("rname1"), 41))
                        sqlParams(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParams(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("CompanyName"), 41))
                        sqlParams(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        ' Looks up a business entity by the encrypted tax id and the names for
                        ' this filer. Column 0 of the first returned row is taken as the entity
                        ' id.
                        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams1(2) As SqlClient.SqlParameter
                            sqlParams1(0) = New SqlClient.SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams1(1) = New SqlClient.SqlParameter("@FullName", PayerName)
                            Dim ds1 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams1)
                            ' UpdateRecipient's first returned value is stored in Error and as the
                            ' recipient Id, so this row now carries a recipient id instead of the
                            ' "1" marker.
                            row("Error") = ds1.Tables(0).Rows(0)(0)
                            currRecipientVM.Id = CInt(ds1.Tables(0).Rows(0)(0))
                            currRecipientVM.BusinessEntityId = CInt(ds.Tables(0).Rows(0)(0))
                        End If
                        ' Update runs whether or not an entity was found. When none was found, the
                        ' view model is saved without the Id and BusinessEntityId set above.
                        currRecipientVM.Update()
                    End If
                    ClientId = ClientId + 1
                End If
            Next
            ' One SaveChanges after the loop commits any pending changes tracked by _Context.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records")
        End Try
        If SaveStatus.Count > 0 Then
            retVal = SaveStatus
        End If
        Return retVal
    End Function
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim retVal As Dictionary(Of String, String)
        Dim SaveStatus As New Dictionary(Of String, String)
        Dim UpdateStatus As New Dictionary(Of String, String)

        Dim currRecipientVM As RecipientVM
        Dim taxId As String
        Dim PayerName As String
        Dim ClientId As Integer
        ' Selects rows and fills the view model the same way as Modify, but the lookup key is
        ' trimmed, and a recipient that already exists is refreshed instead of skipped.
        Try
            taxId = String.Empty
            PayerName = String.Empty
            ClientId = 0
            For Each row In DtImportedExcel.Rows
                Dim Errors() As String = row.ToString().Split("|"c)
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    ClientId = 0
                    taxId = StringUtil.GetLeft(row("rfin"), 11)
                    currRecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With currRecipientVM
                        .EntityName2 = StringUtil.GetLeft(row("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("CountryCode"), 3)
                        If StringUtil.GetLeft(row("CountryCode"), 4).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(row("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(row("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("Suffix"), 4)
                        PayerName = taxId + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41) + " " + StringUtil.GetLeft(row("CompanyName"), 41)
                        .Description = PayerName
                    End With
                    ' The key is rebuilt and trimmed after Description was set, so Description
                    ' keeps the untrimmed text while the lookup uses the trimmed one. For example,
                    ' "T1 Ann  " becomes "T1 Ann".
                    PayerName = taxId + " " + StringUtil.GetLeft(row("rname1"), 41) + " " + StringUtil.GetLeft(row("LastName"), 41) + " " + StringUtil.GetLeft(row("CompanyName"), 41)
                    PayerName = PayerName.Trim()
                    Dim sqlParams2(2) As SqlClient.SqlParameter
                    sqlParams2(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams2(1) = New SqlClient.SqlParameter("@Number", PayerName)
                    Dim _ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams2)
                    Dim _dt As DataTable = _ds.Tables(0)
                    ' From GetRecipientIdByFilerAndNo, column 0 is taken as the recipient id and
                    ' column 1 as its business entity id. Both are set on the view model before
                    ' Update, and Error now holds the recipient id.
                    If _dt.Rows.Count > 0 Then 'Update
                        row("Error") = _ds.Tables(0).Rows(0)(0)
                        currRecipientVM.Id = CInt(_dt.Rows(0)(0))
                        currRecipientVM.BusinessEntityId = CInt(_dt.Rows(0)(1))
                        currRecipientVM.Update()
                    Else  'else insert 
                        'Update RecipientEntity
                        Dim sqlParams(5) As SqlClient.SqlParameter
                        sqlParams(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        sqlParams(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("rname1"), 41))
                        sqlParams(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParams(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("CompanyName"), 41))
                        sqlParams(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        ' This is the same entity lookup as in Modify, but UpdateRecipient
                        ' receives the trimmed name as FullName.
                        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams1(2) As SqlClient.SqlParameter
                            sqlParams1(0) = New SqlClient.SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams1(1) = New SqlClient.SqlParameter("@FullName", PayerName)
                            Dim ds1 As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams1)
                            row("Error") = ds1.Tables(0).Rows(0)(0)
                            currRecipientVM.Id = CInt(ds1.Tables(0).Rows(0)(0))
                            currRecipientVM.BusinessEntityId = CInt(ds.Tables(0).Rows(0)(0))
                        End If
                        currRecipientVM.Update()
                    End If
                    ClientId = ClientId + 1
                End If
            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records")
        End Try
        If SaveStatus.Count > 0 Then
            retVal = SaveStatus
        End If
        Return retVal
    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        ' Recipients are written by Modify and Update, and forms by UpdateTaxForm, so this
        ' override does no work and reports success.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces Error with the recipient id found for each row's trimmed key. UpdateTaxForm
    ''' reads Error as the recipient id, so this must run after the recipients exist. A row with
    ''' no match gets 0, which UpdateTaxForm skips.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim taxId As String
            Dim firstName As String
            Dim lastName As String
            Dim companyName As String
            Dim rowVal As String
            For row As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' Here the tax id part of the key is DataEncryption.Encrypt of the whole rfin.
                ' DeleteExcelErrorData uses the plain rfin, and Modify and Update use the width-11
                ' value. The names are taken whole, without the width-41 limit.
                taxId = DataEncryption.Encrypt(DtImportedExcel.Rows(row)("rfin").ToString())
                firstName = DtImportedExcel.Rows(row)("rname1").ToString()
                lastName = DtImportedExcel.Rows(row)("LastName").ToString()
                companyName = DtImportedExcel.Rows(row)("CompanyName").ToString()
                rowVal = taxId + " " + firstName + " " + lastName + " " + companyName
                rowVal = rowVal.Trim()
                Dim sqlParams(2) As SqlClient.SqlParameter
                sqlParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlClient.SqlParameter("@Number", rowVal)
                Dim _dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams).Tables(0)
                If _dt.Rows.Count > 0 Then
                    DtImportedExcel.Rows(row)("Error") = _dt.Rows(0)(0)
                Else
                    DtImportedExcel.Rows(row)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            ' A failure shows a message box and stops the loop, and the rows after it keep their
            ' earlier Error value.
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim retVal As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows
                ' Error must hold a whole number by now, and rows holding "0" are skipped. Text
                ' that CInt cannot convert throws, and the catch outside the loop turns that into
                ' a message box that also ends the save for the remaining rows.
                Dim entryNo As Integer = CInt(Trim(row("Error").ToString))
                If entryNo = 0 Then Continue For
                ' Finds the highest ClientId among this recipient's saved 1098 forms. Ordering by
                ' length first makes digit strings compare as numbers. With "9" and "10", plain
                ' text ordering would pick "9", but ordering by length puts "10" first, so the
                ' next ClientId is 11.
                Dim clientId As String = _Context.IrsFormData1098.Where(Function(form) form.RecipientId = entryNo).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault
                ' With no earlier form the ClientId is 1; otherwise it is one more than the
                ' highest. A stored ClientId that is not numeric makes Integer.Parse throw.
                ' clientId is a String, so the number is converted back to text.
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(clientId) + 1
                End If
                Dim Errors() As String = row.ToString().Split("|"c)
                Dim sqlParams(27) As SqlClient.SqlParameter
                ' RecipientId is converted from Error again, the same way as entryNo.
                sqlParams(1) = New SqlClient.SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString())))
                sqlParams(2) = New SqlClient.SqlParameter("@AmtMortgageInterest", StringUtil.GetLeft(row("f1"), 14))
                sqlParams(3) = New SqlClient.SqlParameter("@AmtOutstanding", StringUtil.GetLeft(row("f2"), 14))
                sqlParams(4) = New SqlClient.SqlParameter("@AmtOverPaid", StringUtil.GetLeft(row("f4"), 14))
                sqlParams(5) = New SqlClient.SqlParameter("@AmtInsurance", StringUtil.GetLeft(row("f5"), 14))
                sqlParams(6) = New SqlClient.SqlParameter("@AmtPointPaid", StringUtil.GetLeft(row("f6"), 14))
                sqlParams(7) = New SqlClient.SqlParameter("@PropertyAddress1", StringUtil.GetLeft(row("f8_address_1"), 39))
                sqlParams(8) = New SqlClient.SqlParameter("@PropertyAddress2", StringUtil.GetLeft(row("f8_address_2"), 39))
                sqlParams(9) = New SqlClient.SqlParameter("@PropertyAddress3", StringUtil.GetLeft(row("f8_address_3"), 39))
                sqlParams(10) = New SqlClient.SqlParameter("@PropertyDesc1", StringUtil.GetLeft(row("f9_1"), 39))
                sqlParams(11) = New SqlClient.SqlParameter("@PropertyDesc2", StringUtil.GetLeft(row("f9_2"), 39))
                sqlParams(12) = New SqlClient.SqlParameter("@PropertyDesc3", StringUtil.GetLeft(row("f9_3"), 39))
                sqlParams(13) = New SqlClient.SqlParameter("@PropertyDesc4", StringUtil.GetLeft(row("f9_4"), 39))
                sqlParams(14) = New SqlClient.SqlParameter("@NumberOfMortgage", StringUtil.GetLeft(row("f10"), 4))
                sqlParams(15) = New SqlClient.SqlParameter("@Other1", StringUtil.GetLeft(row("f11a"), 20))
                sqlParams(16) = New SqlClient.SqlParameter("@Other2", StringUtil.GetLeft(row("f11b"), 20))
                ' IsSameAddress sends the upper-cased f7_bit text as ValidateExcelData left it, or
                ' "False" when it is empty, passed through GetLeft with width 5, which fits
                ' "FALSE".
                sqlParams(17) = New SqlClient.SqlParameter("@IsSameAddress", StringUtil.GetLeft(If(UCase(row("f7_bit").ToString()) = "", "False", UCase(row("f7_bit").ToString())), 5))
                sqlParams(18) = New SqlClient.SqlParameter("@IsVoid", "False")
                ' The origination date from f3 is sent as the text GetDateTimeStr builds, so a
                ' value that does not parse is passed on as typed.
                sqlParams(19) = New SqlClient.SqlParameter("@OriginationDate", GetDateTimeStr(row("f3").ToString()))
                sqlParams(20) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                sqlParams(21) = New SqlClient.SqlParameter("@IsPrinted", "False")
                sqlParams(22) = New SqlClient.SqlParameter("@ClientId", clientId)
                sqlParams(23) = New SqlClient.SqlParameter("@IsEFIle", "False")
                sqlParams(24) = New SqlClient.SqlParameter("@IsFinished", "True")
                sqlParams(25) = New SqlClient.SqlParameter("@IsCorrected", "False")
                sqlParams(26) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(row("raccountno"), 20))
                sqlParams(27) = New SqlClient.SqlParameter("@IsEdit", "False")
                ' One SaveForm1098 call is made for each row with a non-zero recipient id. The
                ' fixed flags mark every imported form as finished, unprinted, not e-filed, not
                ' voided and not corrected.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1098", sqlParams)
            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data")
        End Try
        Return retVal
    End Function

    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' Builds recipient and form view models from the raw row only to pass them to
        ' Form1098Validator.ValidImport. The returned keys must contain "|" followed by
        ' comma-separated column names, because that is how ValidateExcelData reads them.
        Dim currRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        With currRecipientVm
            .TaxId = drImportedExcel("rfin").ToString()
            .PersonNameFirst = drImportedExcel("rname1").ToString()
            .PersonNameMiddle = drImportedExcel("MiddleName").ToString()
            .PersonNameLast = drImportedExcel("LastName").ToString()
            .PersonNameSuffix = drImportedExcel("Suffix").ToString()

            .EntityName2 = drImportedExcel("CompanyName").ToString()
            ' A new AddressInfo is assigned before its fields are set. Modify and Update instead
            ' fill the EntityAddress that the RecipientVM already has.
            .EntityAddress = New AddressInfo()
            .EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString()
            .EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString()
            .EntityAddress.City = drImportedExcel("rcity").ToString()
            .EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString()
            .Phone.Number = drImportedExcel("rphone").ToString()
            ' UCase makes the US test ignore case, so validation makes the same choice between
            ' state or province and ZIP or postal code that Modify and Update make when saving.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString()
                .EntityAddress.PostalCode = drImportedExcel("rzip").ToString()
            Else
                .EntityAddress.StateOrProvince = drImportedExcel("Province").ToString()
                .EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString()
            End If

        End With
        Dim _1098 As New IrsForm1098VM(currRecipientVm)
        With _1098

            ' The widths here are 14 for amounts and the mortgage count, 41 for property lines and
            ' 21 for the other fields. UpdateTaxForm uses 14, 4, 39 and 20 for the same columns.
            .Mortage = StringUtil.GetLeft(drImportedExcel("f1").ToString(), 14)
            .OutStandingMor = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 14)
            .RefundOverpaid = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 14)
            .MortgageIns = StringUtil.GetLeft(drImportedExcel("f5").ToString(), 14)
            .PointPaid = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 14)
            .MortgagedNum = StringUtil.GetLeft(drImportedExcel("f10").ToString(), 14)

            .Origination = GetDateTimeStr(drImportedExcel("f3").ToString())
            ' BooleanCheck runs on the f7_bit value that ValidateExcelData has already converted.
            ' Boolean.Parse throws unless the result is "true" or "false" text in any case, and
            ' that exception reaches ValidateExcelData's catch.
            .HasSameAddress = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f7_bit").ToString.ToUpper()))
            .PropertyAddress1 = StringUtil.GetLeft(drImportedExcel("f8_address_1").ToString(), 41)
            .PropertyAddress2 = StringUtil.GetLeft(drImportedExcel("f8_address_2").ToString(), 41)
            .PropertyAddress3 = StringUtil.GetLeft(drImportedExcel("f8_address_3").ToString(), 41)
            .PropetyDescription1 = StringUtil.GetLeft(drImportedExcel("f9_1").ToString(), 41)
            .PropetyDescription2 = StringUtil.GetLeft(drImportedExcel("f9_2").ToString(), 41)
            .PropetyDescription3 = StringUtil.GetLeft(drImportedExcel("f9_3").ToString(), 41)
            .PropetyDescription4 = StringUtil.GetLeft(drImportedExcel("f9_4").ToString(), 41)

            .Other1 = StringUtil.GetLeft(drImportedExcel("f11a").ToString(), 21)
            .Other2 = StringUtil.GetLeft(drImportedExcel("f11b").ToString(), 21)
        End With
        Dim _1098Validator As New Form1098Validator

        Return _1098Validator.ValidImport(_1098)
    End Function
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        Dim DateConv As DateTime
        Dim retVal As String
        ' Numeric text is treated as an Excel date serial. CDbl and Fix drop any time fraction,
        ' the integer is turned back into text and implicitly converted to Double for FromOADate,
        ' and VB's Date-to-String conversion turns the resulting Date into text. For example,
        ' "45000.75" is read as day 45000.
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                retVal = DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                ' Other text is parsed with the current culture and written back in its short date
                ' pattern ("d"). Text that does not parse is returned unchanged, and an empty or
                ' Nothing input gives an empty string.
                If DateTime.TryParse(dtStr, DateConv) Then
                    retVal = DateConv.ToString("d")
                Else
                    retVal = dtStr
                End If
            End If
        Else
            retVal = String.Empty
        End If
        Return retVal
    End Function
End Class
