' Imports a 1099-MISC Excel template into a DataTable, validates each recipient row, and writes
' recipients and form records to the database through stored procedures and the entity context.
' GetExcelData copies the workbook to a Temp folder, checks the template title, reads a fixed cell
' range through OLE DB into DtImportedExcel, strips the instruction rows and adds bookkeeping
' columns. The "Error" column carries each row's stage. ValidateExcelData sets it to "Error |..."
' messages or "Blank". DeleteExcelErrorData drops every flagged row and marks the rest "1" or "2".
' Modify or Update then replaces "1" with a recipient Id, which UpdateTaxForm reads back as the
' form's RecipientId, so GetImportErrorData must run before DeleteExcelErrorData to capture the
' flagged rows.
Imports System.Data.OleDb
Imports System.CodeDom
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Interfaces
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

''' <summary>
''' Keeps no row data of its own; DtImportedExcel and DtError, which every import step reads or
''' rewrites, are not declared in this class.
''' </summary>
Public Class ExcelImport1099miscVM
    Inherits _BaseExcelImport
    Private _VM As FilerVm
    Private _CurrMdiHostVM As MdiHostVM
    Private _CurrRecipientVM As RecipientVM
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _VM = value
        End Set
    End Property
    ''' <summary>
    ''' Takes an Object but stores it in a MdiHostVM field, so the conversion happens at run time
    ''' and an object of another type fails here. This host is passed to every RecipientVM built in
    ''' ValidateFields, Modify and Update, so set it before calling them.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _CurrMdiHostVM = value
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _CurrRecipientVM = value
        End Set
    End Property

    Protected Overrides Property NameOfExcelWorksheet As Object
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    Protected Property StartCell As String
    Protected Property EndCell As String
    Public Shared Property message As String

    ''' <summary>
    ''' The template has 9 rows above the data (CountOfInstructionRows), and the read always starts
    ''' at A1. EndCell is left unset here because it depends on how many records the caller asks for
    ''' in GetExcelData.
    ''' </summary>
    Public Sub New(CurrentFilerVM As FilerVm)
        MyBase.New(CurrentFilerVM)
        NameOfExcelWorksheet = "1099MISC"
        CountOfInstructionRows = 9
        FirstRow = "A1:AN1"
        StartCell = "A1"
    End Sub

    ''' <summary>
    ''' Looks the code up in lkupCountries and returns the code itself when a name exists. If no row
    ''' matches, FirstOrDefault yields Nothing, ToString throws, and the Catch turns that into
    ''' String.Empty. For example, "US" stays "US" only when lkupCountries has a row with Code "US".
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim countryName As String = (From form In _Context.lkupCountries
                                         Where form.Code = CountryCode
                                         Select form.Name).FirstOrDefault.ToString()
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Returns String.Empty on success or a user-facing message on failure. On success,
    ''' ExcelDataTable receives the trimmed import table. Only OleDbException is caught at this
    ''' level; a failing FileCopy or Kill raises to the caller.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef ExcelDataTable As DataTable) As String
        Try
            Dim strSaveTo As String = "Temp"
            ' Works on a copy under the application's Temp folder, so the user's workbook is never
            ' opened for OLE DB and the same fixed file name is reused on every import.
            Dim FilePath As String = My.Application.Info.DirectoryPath & "\" & strSaveTo & "\"
            FileCopy(excelFileLocation, FilePath & "excel.xlsx")
            FilePath = FilePath & "excel.xlsx"
            Dim document As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Try
                ' Opened read-only only to read the package Title, which identifies the template;
                ' a file that is not a valid Open XML package ends the import here.
                document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(FilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            Dim data As String = document.PackageProperties.Title
            If data IsNot Nothing Then
                document.Close()

                ' The template year is recognised only by "2017" appearing in the title. EndCell
                ' then covers the header, instruction and data rows: for 50 records requested,
                ' "AN" plus 50 + 9 gives "AN59".
                If data.ToString().Contains("2017") Then
                    EndCell = "AN"
                    EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                document.Close()
                Return "Please get the template and try again."

            End If


            'Open the worksheet got Instructions and Header Columns
            Dim ExcelConnection As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", FilePath))

            ' Checked after EndCell is built. With zero records the range would end at row 9 and
            ' hold only instruction rows.
            If CountOfRecordsRequested = 0 Then
                Return "Please enter the total number of records that you want to import."
            End If
            'Workaround for OLE's heuristic algorithm when determining the nature of data in columns
            Dim sSelectString As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
            Try
                ' The range form [1099MISC$A1:AN59] limits OLE DB to the template's columns and
                ' requested rows. With HDR=YES, row 1 supplies the column names such as rfin and
                ' rname1 that the rest of the class indexes by.
                Dim ExcelDataAdapter As New OleDbDataAdapter(sSelectString, ExcelConnection)
                ' Clear removes rows but keeps columns, so a repeated import fills the same
                ' schema. This includes the columns added by CreateImportDataTableFields, which is
                ' why that method guards against adding them twice.
                DtImportedExcel.Clear()
                ExcelDataAdapter.Fill(DtImportedExcel)
            Catch ex As Exception
                Return "Please choose a " + NameOfExcelWorksheet + " template."
            End Try


            ' An empty result means the sheet exists but has no rows in the range, so nothing can
            ' be trimmed or validated.
            If DtImportedExcel.Rows.Count() = 0 Then
                Return "This Excel file is not a corrrect file."
            End If
            ' The order matters: the instruction rows are removed before the bookkeeping columns
            ' are added, and both happen before DeleteExtraNum copies the table out.
            RemoveImportInstructionRows()
            CreateImportDataTableFields()
            CreateImportDataErrors()

            'Eliminate rows with no data
            ExcelDataTable = DeleteExtraNum(DtImportedExcel)
            'Delete Temp file
            Kill(FilePath)
        Catch excelConnEx As OleDbException
            ' The code treats this OLE DB error code as the copied workbook being locked by
            ' another program. Any other OLE DB error is returned with its own message.
            If excelConnEx.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", excelConnEx.Message)
        End Try
        Return String.Empty
    End Function

    Protected Overrides Sub SetSettings()


    End Sub

    ''' <summary>
    ''' Requires at least CountOfInstructionRows (9) rows. It removes table indexes 7 down to 0,
    ''' which are 8 rows, because the ninth instruction row is the header and is already consumed by
    ''' HDR=YES. With range A1:AN59 the table starts with 58 rows, and 8 are removed, leaving
    ''' exactly the 50 requested. Removing from the highest index down keeps the lower indexes valid
    ''' while deleting.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String

        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                '0-based table, 1-based Excel Worksheet, But the last one is Excel header
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        End If
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else

            ' The presence of "Error" stands for the whole set, so all ten columns are added
            ' together or not at all. This avoids a duplicate-name exception when the table is
            ' reused. Error doubles as the per-row stage marker and later holds the recipient Id.
            If Not DtImportedExcel.Columns.Contains("Error") Then
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})

            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the layout of DtError with exactly the columns GetImportErrorData copies, and it uses
    ''' the same "Error" guard so repeated calls add nothing.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else

            If Not DtError.Columns.Contains("Error") Then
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
    ''' Removes the filer's forms from IrsFormData1099Misc. Any exception is passed on to the
    ''' caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            ' Two parameters are filled: the form table name and the current filer's Id are passed
            ' to the DeleteFormsByFiler procedure.
            Dim sqlParams(2) As SqlParameter
            sqlParams(0) = New SqlParameter("@FormTable", "IrsFormData1099Misc")
            sqlParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Works on DtImportedExcel in place; the ByRef table is not read or assigned. It returns
    ''' String.Empty on success or the exception text after marking the remaining rows.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef ExcelDataTable As DataTable) As String
        Dim strRFIN As String
        Dim dictionary As Dictionary(Of String, String)
        Dim count As Integer

        ' Declared outside the loop so the Catch block knows the index of the row being validated
        ' when the exception occurred.
        Dim i As Integer = 0
        Try
            count = DtImportedExcel.Rows.Count - 1
            For i = 0 To count
                StrErrorResult.Clear()
                ' Each row's message starts as "Error |". Column messages are appended with "|"
                ' separators, and GetImportErrorData later selects rows by this "Error" prefix.
                StrErrorResult.Append("Error |")
                'Country
                If DtImportedExcel.Rows(i)("CountryCode").ToString = String.Empty Then
                    ' A blank country becomes "US", which also decides, in ValidateFields, Modify
                    ' and Update, that rstate/rzip are used instead of Province/PostalCode.
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(i)("CountryCode") = GetCountry(DtImportedExcel.Rows(i)("CountryCode").ToString)
                End If

                'rfatca
                strRFIN = DtImportedExcel.Rows(i)("rfatca").ToString.ToUpper
                ' The three flag columns are normalised before ValidateFields runs, because
                ' ValidateFields parses f9_bit with Boolean.Parse and would throw on raw text.
                DtImportedExcel.Rows(i)("rfatca") = ExcelUtil.BooleanCheck(strRFIN)

                'r2notice
                strRFIN = DtImportedExcel.Rows(i)("r2notice").ToString.ToUpper
                DtImportedExcel.Rows(i)("r2notice") = ExcelUtil.BooleanCheck(strRFIN)

                strRFIN = DtImportedExcel.Rows(i)("f9_bit").ToString.ToUpper
                DtImportedExcel.Rows(i)("f9_bit") = ExcelUtil.BooleanCheck(strRFIN)

                dictionary = ValidateFields(DtImportedExcel.Rows(i))

                For Each kvp As KeyValuePair(Of String, String) In dictionary

                    ' The validator's keys carry the affected column names after a "|", separated
                    ' by commas. For a key "Tin|rfin", Columns becomes {"rfin"}. A message is
                    ' recorded only when at least one named column exists in the table.
                    Dim Columns() As String
                    'Get all the column names
                    Columns = kvp.Key.Split("|")(1).Split(",")
                    'Loop through all the columns
                    For Each Col As String In Columns
                        'Write error to any column names that exist in the DataTable
                        If DtImportedExcel.Columns.Contains(Col) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row with no first name, last name or company name, and no validation message,
                ' counts as an unused template row. It is tagged "Blank" so that the reverse loop
                ' below removes it rather than reporting it as an error.
                If DtImportedExcel.Rows(i)("rname1").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("LastName").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("CompanyName").ToString = String.Empty Then
                    If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                        DtImportedExcel.Rows(i)("Error") = "Blank"
                        DtImportedExcel.Rows(i)("rfin") = "Blank"
                        DtImportedExcel.Rows(i)("rname1") = "Name_Missing"
                        DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"
                    End If
                End If
            Next

            System.Threading.Thread.Sleep(100)
            For k As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1

                'Reverse order row delete
                If DtImportedExcel.Rows(k)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(k)
                End If
            Next
            ' Defaults are written only to rows that survive the Blank removal. DataRow lookup
            ' falls back to a case-insensitive match, so "IsVoid" reaches the "isVoid" column.
            ' ClientId "1" and FilerId are what Modify and Update later filter on.
            For m As Integer = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(m)("IsVoid") = "False"
                DtImportedExcel.Rows(m)("IsCorrected") = "False"
                DtImportedExcel.Rows(m)("TaxYear") = "2017"
                DtImportedExcel.Rows(m)("IsPrinted") = "False"
                DtImportedExcel.Rows(m)("ClientId") = "1"
                DtImportedExcel.Rows(m)("IsEfile") = "False"
                DtImportedExcel.Rows(m)("IsFinished") = "True"
                DtImportedExcel.Rows(m)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(m)("FileType") = NameOfExcelWorksheet
            Next
            ' Sorting applies to DefaultView only; DtImportedExcel.Rows keeps its original order,
            ' which every later loop here uses.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            System.Threading.Thread.Sleep(100)

            System.Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            'Display Error Message
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For row As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Always returns String.Empty; failures only show a message box. ExcelErrorTable is pointed at
    ''' the shared DtError, so later changes to DtError are visible through it.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef ExcelErrorTable As DataTable) As String

        Try
            DtError.Clear()
            Dim rowEr As DataRow = DtError.NewRow
            ' DtError is cleared first, so calling this again lists the error rows only once.
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim strError As String = String.Empty
                strError = DtImportedExcel.Rows(i)("Error").ToString()
                If strError.Length > 0 Then

                    ' Only rows whose marker begins with "Error" are copied. Validation failures
                    ' and the rows marked in the Catch of ValidateExcelData qualify, while "Blank"
                    ' rows never reach this point because they were already removed.
                    If strError.Substring(0, 5) = "Error" Then
                        rowEr = DtError.NewRow()
                        rowEr("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                        rowEr("rfin") = DtImportedExcel.Rows(i)("rfin").ToString()
                        rowEr("rname1") = DtImportedExcel.Rows(i)("rname1").ToString()
                        rowEr("LastName") = DtImportedExcel.Rows(i)("LastName").ToString()
                        rowEr("CompanyName") = DtImportedExcel.Rows(i)("CompanyName").ToString()
                        rowEr("raddress1") = DtImportedExcel.Rows(i)("raddress1").ToString()
                        rowEr("raddress2") = DtImportedExcel.Rows(i)("raddress2").ToString()
                        rowEr("rcity") = DtImportedExcel.Rows(i)("rcity").ToString()
                        rowEr("rstate") = DtImportedExcel.Rows(i)("rstate").ToString()
                        rowEr("rzip") = DtImportedExcel.Rows(i)("rzip").ToString()
                        rowEr("FileType") = DtImportedExcel.Rows(i)("FileType").ToString()
                        rowEr("Error") = DtImportedExcel.Rows(i)("Error").ToString()
                        DtError.Rows.Add(rowEr)
                    End If
                End If
            Next
            ExcelErrorTable = DtError
            System.Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Must run after GetImportErrorData has copied the failures, because it discards every row
    ''' with any marker. The survivors are then set to "1", and those that already match a recipient
    ''' for this filer are changed to "2". Modify and Update act only on "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef ExcelDataTable As DataTable) As String
        Dim TIN As String
        Dim FirstName As String
        Dim LastName As String
        Dim CompanyName As String
        Dim ErrorMessage As String

        For r As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            'Reverse order row delete
            If DtImportedExcel.Rows(r)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(r)
            End If
        Next
        ' Up to here every surviving row had an empty marker. Setting "1" is the state Modify and
        ' Update require before they create or update a recipient.
        For g As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(g)("Error") = "1"
        Next

        TIN = String.Empty
        FirstName = String.Empty
        LastName = String.Empty
        CompanyName = String.Empty
        ErrorMessage = String.Empty

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(i)("rfin").ToString
                FirstName = DtImportedExcel.Rows(i)("rname1").ToString
                LastName = DtImportedExcel.Rows(i)("LastName").ToString
                CompanyName = DtImportedExcel.Rows(i)("CompanyName").ToString
                ' The lookup key is TIN, first name, last name and company name joined by single
                ' spaces and trimmed at the ends only. For rfin "X", rname1 "", LastName "" and
                ' CompanyName "Acme", the key is "X   Acme", with three inner spaces.
                Dim strNumber As String = TIN + " " + FirstName + " " + LastName + " " + CompanyName
                strNumber = strNumber.Trim()
                Dim sqlParams(2) As SqlParameter
                sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlParameter("@Number", strNumber)
                Dim dsEntity As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                If dsEntity.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces this filer's rows in ErrorExcels with the current contents of DtError. It therefore
    ''' reflects the last GetImportErrorData call. Existing rows are removed and saved before any
    ''' new ones are added.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef ExcelDataTable As DataTable) As String
        'Delete all rows that match FilerId in the error table.
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()
        Try
            Dim tempErrorTable As DataTable = DtError
            Dim er As ErrorExcel
            Dim i As Integer = tempErrorTable.Rows.Count - 1
            Dim recordcountPerFiler As Integer = 0
            ' Walks DtError from its last row to its first, so RecordCountPerFiler numbers rows in
            ' reverse. With three error rows, the last row of DtError gets 1 and the first gets 3.
            ' Each row is saved as soon as it is added.
            For c As Integer = i To 0 Step -1
                recordcountPerFiler = recordcountPerFiler + 1
                er = New ErrorExcel()
                er.FilerId = CurrFilerVm.Id.ToString
                er.RecordCountPerFiler = recordcountPerFiler
                er.TaxId = tempErrorTable.Rows(c)("rfin").ToString
                er.FirstName = tempErrorTable.Rows(c)("rname1").ToString()
                er.LastName = tempErrorTable.Rows(c)("LastName").ToString()
                er.CompanyName = tempErrorTable.Rows(c)("CompanyName").ToString()
                er.Address1 = tempErrorTable.Rows(c)("raddress1").ToString()
                er.Address2 = tempErrorTable.Rows(c)("raddress2").ToString()
                er.City = tempErrorTable.Rows(c)("rcity").ToString()
                er.State = tempErrorTable.Rows(c)("rstate").ToString()
                er.Zip = tempErrorTable.Rows(c)("rzip").ToString()
                er.FileType = tempErrorTable.Rows(c)("FileType").ToString()
                er.ValidationError = tempErrorTable.Rows(c)("Error").ToString
                _Context.ErrorExcels.Add(er)
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on success, or a dictionary keyed "Save Recipient Records" with the
    ''' exception text. Rows marked "2" are left untouched. Each processed row's marker is
    ''' overwritten with the recipient Id that UpdateTaxForm later reads.
    ''' </summary>
    Public Overrides Function Modify(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrorMsg As New Dictionary(Of String, String)()
        Dim ModifiedMsg As New Dictionary(Of String, String)()
        Try
            Dim strTIN As String = String.Empty
            Dim strTIN_FN_LN_CN As String = String.Empty
            Dim dr As DataRow
            Dim MyRecipient As RecipientVM
            Dim count As Integer
            count = 0
            ' For Each gives no index, so count is advanced for every row, processed or not, to
            ' keep DtImportedExcel(count) on the same row as dr.
            For Each dr In DtImportedExcel.Rows
                Dim dsEntity As DataSet
                Dim dtEntity As DataTable
                Dim dr_ As String() = dr.ToString.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    ' The lookup key uses the first 11 characters of rfin, while TaxId below takes
                    ' 12, so the key and the stored TaxId can differ for longer values.
                    strTIN = StringUtil.GetLeft(dr("rfin"), 11)
                    MyRecipient = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
                    With MyRecipient
                        .EntityName2 = StringUtil.GetLeft(dr("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("CountryCode"), 3)
                        ' "US" in any case selects the US state and ZIP columns; any other code,
                        ' including an empty one, reads Province and PostalCode instead.
                        If (StringUtil.GetLeft(dr("CountryCode"), 4)).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(dr("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("Suffix"), 4)
                        strTIN_FN_LN_CN = strTIN + " " + StringUtil.GetLeft(dr("rname1"), 41) + " " + StringUtil.GetLeft(dr("LastName"), 41) + " " + StringUtil.GetLeft(dr("CompanyName"), 41)
                        .Description = strTIN_FN_LN_CN
                    End With
                    ' Rebuilt and trimmed so the key has the same form as the one
                    ' DeleteExcelErrorData used to find existing recipients.
                    strTIN_FN_LN_CN = strTIN + " " + StringUtil.GetLeft(dr("rname1"), 41) + " " + StringUtil.GetLeft(dr("LastName"), 41) + " " + StringUtil.GetLeft(dr("CompanyName"), 41)
                    strTIN_FN_LN_CN = strTIN_FN_LN_CN.Trim()
                    Dim sqlParams(2) As SqlParameter
                    sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams(1) = New SqlParameter("@Number", strTIN_FN_LN_CN)
                    dsEntity = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                    dtEntity = dsEntity.Tables(0)
                    ' If a recipient with this key already exists for the filer, its Id (column 0)
                    ' and BusinessEntityId (column 1) are copied onto the new view model so that
                    ' Update writes to that record.
                    If dtEntity.Rows.Count > 0 Then
                        DtImportedExcel(count)("Error") = dtEntity.Rows(0)(0)
                        MyRecipient.Id = dtEntity.Rows(0)(0)
                        MyRecipient.BusinessEntityId = dtEntity.Rows(0)(1)
                        MyRecipient.Update()
                    Else
                        Dim sqlRecipientParam(5) As SqlParameter
                        ' Otherwise a business entity is searched by encrypted TIN, names and
                        ' filer. If one is found, UpdateRecipient returns the recipient Id that
                        ' becomes the row's marker. When none is found, the marker stays "1" and
                        ' the view model keeps Id 0.
                        sqlRecipientParam(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strTIN))
                        sqlRecipientParam(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr("rname1"), 41))
                        sqlRecipientParam(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr("LastName"), 41))
                        sqlRecipientParam(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr("CompanyName"), 41))
                        sqlRecipientParam(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim ds As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlRecipientParam)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams_(2) As SqlParameter
                            sqlParams_(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams_(1) = New SqlParameter("@FullName", strTIN_FN_LN_CN)
                            Dim dsFromSp As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams_)
                            DtImportedExcel(count)("Error") = dsFromSp.Tables(0).Rows(0)(0)
                            MyRecipient.Id = dsFromSp.Tables(0).Rows(0)(0)
                            MyRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)
                        End If
                        MyRecipient.Update()
                    End If
                End If
                count += 1
            Next
            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ErrorMsg("Save Recipient Records") = ex.Message
        End Try
        If ErrorMsg.Count > 0 Then
            Return ErrorMsg
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the records in the Excel data table to see if they need to be written to the database as an "Update" / "Edit" or a completely new record. 
    ''' </summary>
    Public Overrides Function Update(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Dim ErrorMsg As New Dictionary(Of String, String)()
        Dim ModifiedMsg As New Dictionary(Of String, String)()
        Try
            Dim strTIN As String = String.Empty
            Dim strTIN_FN_LN_CN As String = String.Empty
            Dim dr As DataRow
            Dim MyRecipient As RecipientVM
            Dim count As Integer
            count = 0

            For Each dr In DtImportedExcel.Rows
                Dim dsEntity As DataSet
                Dim dtEntity As DataTable
                Dim dr_ As String() = dr.ToString.Split("|")
                ' The same filter as Modify applies: only rows that DeleteExcelErrorData left at
                ' "1" with the default ClientId "1" are processed.
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    strTIN = StringUtil.GetLeft(dr("rfin"), 11)
                    MyRecipient = New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)
                    With MyRecipient
                        .EntityName2 = StringUtil.GetLeft(dr("CompanyName"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("CountryCode"), 3)
                        If (StringUtil.GetLeft(dr("CountryCode"), 4)).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("PostalCode"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(dr("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(dr("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("Suffix"), 4)
                        strTIN_FN_LN_CN = strTIN + " " + StringUtil.GetLeft(dr("rname1"), 41) + " " + StringUtil.GetLeft(dr("LastName"), 41) + " " + StringUtil.GetLeft(dr("CompanyName"), 41)
                        .Description = strTIN_FN_LN_CN
                    End With
                    Dim sqlParams__(2) As SqlParameter
                    sqlParams__(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams__(1) = New SqlParameter("@Number", strTIN_FN_LN_CN)
                    ' The key passed here is the one built inside the With block above, without
                    ' Trim.
                    dsEntity = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams__)
                    dtEntity = dsEntity.Tables(0)
                    If dtEntity.Rows.Count > 0 Then
                        DtImportedExcel(count)("Error") = dtEntity.Rows(0)(0)
                        MyRecipient.Id = dtEntity.Rows(0)(0)
                        MyRecipient.BusinessEntityId = dtEntity.Rows(0)(1)
                        MyRecipient.Update()
                    Else
                        Dim sqlRecipientParam(5) As SqlParameter
                        sqlRecipientParam(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strTIN))
                        sqlRecipientParam(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr("rname1"), 41))
                        sqlRecipientParam(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr("LastName"), 41))
                        sqlRecipientParam(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr("CompanyName"), 41))
                        sqlRecipientParam(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim ds As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlRecipientParam)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim sqlParams_(2) As SqlParameter
                            sqlParams_(0) = New SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            sqlParams_(1) = New SqlParameter("@FullName", strTIN_FN_LN_CN)
                            Dim dsFromSp As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams_)
                            DtImportedExcel(count)("Error") = dsFromSp.Tables(0).Rows(0)(0)
                            MyRecipient.Id = dsFromSp.Tables(0).Rows(0)(0)
                            MyRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)

                        End If
                        MyRecipient.Update()
                    End If
                End If
                count += 1
            Next
            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As System.Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ErrorMsg("Save Recipient Records") = ex.Message
        End Try
        If ErrorMsg.Count > 0 Then
            Return ErrorMsg
        End If
        Return Nothing
    End Function

    Public Overrides Function SaveData(ByRef ExcelDataTable As DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Unlike DeleteExcelErrorData, this does not filter by marker or write "2". Every row whose
    ''' key matches an existing recipient gets that recipient's Id written into Error directly.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim TIN As String
            Dim FirstName As String
            Dim LastName As String
            Dim CompanyName As String

            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(i)("rfin").ToString
                FirstName = DtImportedExcel.Rows(i)("rname1").ToString
                LastName = DtImportedExcel.Rows(i)("LastName").ToString
                CompanyName = DtImportedExcel.Rows(i)("CompanyName").ToString
                Dim strNumber As String = TIN + " " + FirstName + " " + LastName + " " + CompanyName
                strNumber = strNumber.Trim()
                Dim sqlParams(2) As SqlParameter
                sqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlParameter("@Number", strNumber)
                Dim dsEntity As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)
                If dsEntity.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = dsEntity.Tables(0).Rows(0)(0)

                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Expects every remaining row's Error to hold a numeric recipient Id. A non-numeric marker
    ''' throws on conversion, and the message box then ends processing for that row and all later
    ''' ones. Rows before it are already saved.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef ExcelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each dr In DtImportedExcel.Rows
                Dim ft As Integer
                ft = Trim(dr("Error").ToString())
                ' Finds the highest existing ClientId for the recipient. Ordering by length first
                ' makes digit strings sort numerically: for "9" and "10", "10" comes first and the
                ' new form gets 11. With no earlier form, the result is Nothing and the form gets
                ' 1.
                Dim clientId = (From form In _Context.IrsFormData1099Misc
                                Where form.RecipientId = ft
                                Order By form.ClientId.Length Descending, form.ClientId Descending
                                Take 1
                                Select formClientId = form.ClientId).FirstOrDefault()
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(clientId) + 1
                End If

                Dim dr_ As String() = dr.ToString.Split("|")

                Dim sqlParams(34) As SqlParameter
                sqlParams(1) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(dr("raccountno"), 20))
                ' A blank flag is sent as "False". Otherwise the uppercased value from
                ' BooleanCheck, cut to 5 characters, is passed on.
                sqlParams(2) = New SqlParameter("@IsFATCA", StringUtil.GetLeft(If(UCase(dr("rfatca").ToString()) = "", "False", UCase(dr("rfatca").ToString())), 5))
                sqlParams(3) = New SqlParameter("@IsSecondTaxIdNoted", StringUtil.GetLeft(If(UCase(dr("r2notice").ToString()) = "", "False", UCase(dr("r2notice").ToString())), 5))
                sqlParams(4) = New SqlParameter("@AmtRent", StringUtil.GetLeft(dr("f1"), 14))
                sqlParams(5) = New SqlParameter("@AmtRoyalties", StringUtil.GetLeft(dr("f2"), 14))
                sqlParams(6) = New SqlParameter("@AmtOtherIncome", StringUtil.GetLeft(dr("f3"), 14))
                sqlParams(7) = New SqlParameter("@AmtFederalIncomeTaxWithheld", StringUtil.GetLeft(dr("f4"), 14))
                sqlParams(8) = New SqlParameter("@AmtFishingBoatProceeds", StringUtil.GetLeft(dr("f5"), 14))
                sqlParams(9) = New SqlParameter("@AmtMedicalPayments", StringUtil.GetLeft(dr("f6"), 14))
                sqlParams(10) = New SqlParameter("@AmtNonEeCompensation", StringUtil.GetLeft(dr("f7"), 14))
                sqlParams(11) = New SqlParameter("@AmtSubstitutePayInLieuDivOrInt", StringUtil.GetLeft(dr("f8"), 14))
                sqlParams(12) = New SqlParameter("@IsSoldResaleProducts5000Plus", StringUtil.GetLeft(If(UCase(dr("f9_bit").ToString()) = "", "False", UCase(dr("f9_bit").ToString())), 5))
                sqlParams(13) = New SqlParameter("@AmtCropInsuranceProceeds", StringUtil.GetLeft(dr("f10"), 14))
                sqlParams(14) = New SqlParameter("@AmtExcessGoldParachutePmt", StringUtil.GetLeft(dr("f13"), 14))
                sqlParams(15) = New SqlParameter("@AmtGrossProceedsPaidAttorney", StringUtil.GetLeft(dr("f14"), 14))
                sqlParams(16) = New SqlParameter("@AmtSection409ADeferrals", StringUtil.GetLeft(dr("f15a"), 14))
                sqlParams(17) = New SqlParameter("@AmtSection409AIncome", StringUtil.GetLeft(dr("f15b"), 14))
                sqlParams(18) = New SqlParameter("@AmtTaxWithheldState01", StringUtil.GetLeft(dr("f16a"), 14))
                sqlParams(19) = New SqlParameter("@AmtTaxWithheldState02", StringUtil.GetLeft(dr("f16b"), 14))
                sqlParams(20) = New SqlParameter("@StateCode01", StringUtil.GetLeft(dr("f17a"), 2))
                sqlParams(21) = New SqlParameter("@StateCode02", StringUtil.GetLeft(dr("f17b"), 2))
                sqlParams(22) = New SqlParameter("@PayerStateCode01", StringUtil.GetLeft(dr("f17aNum"), 15))
                sqlParams(23) = New SqlParameter("@PayerStateCode02", StringUtil.GetLeft(dr("f17bNum"), 15))
                sqlParams(24) = New SqlParameter("@AmtIncomeState01", StringUtil.GetLeft(dr("f18a"), 16))
                sqlParams(25) = New SqlParameter("@AmtIncomeState02", StringUtil.GetLeft(dr("f18b"), 16))
                sqlParams(26) = New SqlParameter("@IsCorrected", "False")
                ' The tax year comes from _BaseVM.SoftwareTaxYear, not from the TaxYear column
                ' that ValidateExcelData fills.
                sqlParams(27) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                sqlParams(28) = New SqlParameter("@IsFinished", "True")
                sqlParams(29) = New SqlParameter("@ClientId", clientId)
                sqlParams(30) = New SqlParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                sqlParams(31) = New SqlParameter("@IsVoid", "False")
                sqlParams(32) = New SqlParameter("@IsPrinted", "False")
                sqlParams(33) = New SqlParameter("@IsEFIle", "False")
                sqlParams(34) = New SqlParameter("@IsEdit", "False")
                Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099MISC", sqlParams)
            Next
        Catch ex As System.Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Copies one row into a throwaway RecipientVM and IrsForm1099miscVM and runs the 1099-MISC
    ''' import validator. The result is a dictionary whose keys list the affected column names after
    ''' a "|", which ValidateExcelData uses to write messages to the row.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipient As New RecipientVM(_CurrMdiHostVM, CurrFilerVm, 0)

        recipient.TaxId = drImportedExcel("rfin").ToString()
        recipient.PersonNameFirst = drImportedExcel("rname1").ToString()
        recipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString()
        recipient.PersonNameLast = drImportedExcel("LastName").ToString()
        recipient.PersonNameSuffix = drImportedExcel("Suffix").ToString()
        ' A fresh AddressInfo is assigned before the address fields are set, so the address
        ' checked comes from this row alone.
        recipient.EntityAddress = New AddressInfo()
        recipient.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString()
        recipient.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString()
        recipient.EntityAddress.City = drImportedExcel("rcity").ToString()
        recipient.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString()
        recipient.EntityName2 = drImportedExcel("CompanyName").ToString()
        recipient.Phone.Number = drImportedExcel("rphone").ToString()

        If UCase(recipient.EntityAddress.CountryCode) = "US" Then
            recipient.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString()
            recipient.EntityAddress.PostalCode = drImportedExcel("rzip").ToString()
        Else
            recipient.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString()
            recipient.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString()
        End If

        Dim myIrsForm As New IrsForm1099miscVM(recipient)

        ' Boolean.Parse accepts only true/false text, so an unexpected BooleanCheck result throws
        ' a FormatException. ValidateExcelData catches it and marks the remaining rows.
        myIrsForm.HasPayerMadeDirectSalesGt5000 = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("f9_bit").ToString.ToUpper))
        myIrsForm.CropInsuranceProceeds = StringUtil.GetLeft(drImportedExcel("f10").ToString(), 14)
        myIrsForm.FederalTaxWithheld = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 14)
        myIrsForm.FishingBoatProceeds = StringUtil.GetLeft(drImportedExcel("f5").ToString(), 14)
        myIrsForm.NonEmployeeCompensation = StringUtil.GetLeft(drImportedExcel("f7").ToString(), 14)
        myIrsForm.OtherIncome = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 14)
        myIrsForm.PmtExcessGoldenParachute = StringUtil.GetLeft(drImportedExcel("f13").ToString(), 14)
        myIrsForm.PmtGrossProceedsToAttorney = StringUtil.GetLeft(drImportedExcel("f14").ToString(), 14)
        myIrsForm.PmtMedicalAndHealthCare = StringUtil.GetLeft(drImportedExcel("f6").ToString(), 14)
        myIrsForm.PmtSubstituteInLieuOfDivOrInt = StringUtil.GetLeft(drImportedExcel("f8").ToString(), 14)
        myIrsForm.Rents = StringUtil.GetLeft(drImportedExcel("f1").ToString(), 14)
        myIrsForm.Royalties = StringUtil.GetLeft(drImportedExcel("f2").ToString(), 14)
        myIrsForm.Section409ADeferrals = StringUtil.GetLeft(drImportedExcel("f15a").ToString(), 14)
        myIrsForm.Section409AIncome = StringUtil.GetLeft(drImportedExcel("f15b").ToString(), 14)
        myIrsForm.StateCode1 = drImportedExcel("f17a").ToString()
        myIrsForm.StateCode2 = drImportedExcel("f17b").ToString()
        myIrsForm.StateId1 = drImportedExcel("f17aNum").ToString()
        myIrsForm.StateId2 = drImportedExcel("f17bNum").ToString()
        myIrsForm.StateIncome1 = StringUtil.GetLeft(drImportedExcel("f18a").ToString(), 16)
        myIrsForm.StateIncome2 = StringUtil.GetLeft(drImportedExcel("f18b").ToString(), 16)
        myIrsForm.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f16a").ToString(), 14)
        myIrsForm.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f16b").ToString(), 14)

        Dim validator As New Validation.FormValidation._1099MISCValidator
        Return validator.ValidImport(myIrsForm)
    End Function
End Class
