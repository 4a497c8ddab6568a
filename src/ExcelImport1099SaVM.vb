' Imports the rows of a 1099-SA Excel template into recipient and form records for the current
' filer. GetExcelData copies the workbook and checks its Title against the software tax year. It
' then reads a cell range over OLE DB into DtImportedExcel, which every later method reads and
' changes. Each row's Error column carries state between the steps: first validation text starting
' with "Error |", then "1" or "2" from DeleteExcelErrorData, then a recipient id or "0" from
' Modify, Update or PrepareData, which UpdateTaxForm finally reads. The code therefore needs its
' steps called in this order: read, validate, collect and save errors, drop failing rows, save
' recipients, prepare ids, save forms.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports LanraNix.Utilities.DBUtils

Public Class ExcelImport1099SaVM

    Inherits _BaseExcelImport

#Region " Declarations "
    Private _vm As FilerVm
    ''' <summary>
    ''' Passed to every RecipientVM built in ValidateFields, Modify and Update; it stays Nothing
    ''' until SetVmMdiHost is called.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM
    ''' <summary>
    ''' The sheet name used in the OLE DB query, and also the FileType value written to every kept
    ''' row and every error row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet
    ''' <summary>
    ''' Added to the requested record count to find the last sheet row to read, and used by
    ''' RemoveImportInstructionRows; it is declared without a type, so it is an Object.
    ''' </summary>
    Protected Property CountOfInstructionRows
    Protected Property FirstRow As String
    Protected Property StartCell As String
    ''' <summary>
    ''' Column letter plus row number, rebuilt on every GetExcelData call from the requested record
    ''' count.
    ''' </summary>
    Protected Property EndCell As String
    Public Shared Property Message As String

#End Region
#Region "Setters"
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' The setter takes an untyped value; CType throws if the value is not an MdiHostVM.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost
        Set(value)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The base class receives the filer; the lines below fix the sheet name, the instruction-row
    ''' count and the start cell for this template.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)

        NameOfExcelWorksheet = "1099Sa"
        CountOfInstructionRows = 1 ' this is specific to the base template for the filer
        FirstRow = "A1:W1"
        StartCell = "A1"

    End Sub

#End Region

    ''' <summary>
    ''' Left empty; this class sets its sheet settings in the constructor instead.
    ''' </summary>
    Protected Overrides Sub SetSettings()
    End Sub

#Region "Base Excel Methods - Populate Imported Data Table"

    ''' <summary>
    ''' Returns an empty string on success and user-facing message text on every handled failure, so
    ''' callers tell the two apart by emptiness. On success the filled table also goes back through
    ''' excelDataTable.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            ' The workbook is copied to a fixed name in a Temp folder under the application
            ' directory, so every import reuses that path. FileCopy fails if Temp does not exist,
            ' and that exception is not an OleDbException, so it is not caught here.
            Dim FolderPath = "Temp"
            Dim ExcelFilePath = My.Application.Info.DirectoryPath & "\" & FolderPath & "\"
            FileCopy(excelFileLocation, ExcelFilePath & "excel.xlsx")
            ExcelFilePath += "excel.xlsx"
            'Open the excel file as a spreadsheet document

            Dim doc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Try
                ' Opened read-only just to read its package properties; any open failure is
                ' reported as a wrong file.
                doc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(ExcelFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            'get the Title (version) property that we coded into the document properties title.
            Dim packageTitleName As String = doc.PackageProperties.Title
            'dispose and close the document
            doc.Close()
            ' A workbook with no Title at all cannot be the template, so the user is asked to get
            ' it again.
            If packageTitleName Is Nothing Then Return "Please get the template and try again."

            ' Only a workbook whose document Title contains the software tax year is read. Any other
            ' title gets the message in the Else branch.
            If packageTitleName.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                ' Example: 50 records requested plus 1 instruction row gives EndCell "W51".
                Me.EndCell = "W"
                Me.EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)

                'configure the OLEDB connection to make an array of data from the excel
                Dim MyExcelOleDbConn As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", ExcelFilePath))

                ' This check runs after EndCell is built but before any query, so a zero count
                ' never reaches the sheet.
                If CountOfRecordsRequested = 0 Then Return "Please enter the total number of records that you want to import."

                'configure the array of data from the DB by naming the worksheet and containing the columns for this file
                Dim TransactionSql = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)

                Try ' The Try Catch tracks the user error of choosing the wrong file.
                    'configure the data adapter with the sql command and the OLEDB connection
                    Dim myDataAdapter As New OleDbDataAdapter(TransactionSql, MyExcelOleDbConn)
                    'Clear the data table
                    DtImportedExcel.Clear()

                    'fill the dataTable with the results from the dataAdapter
                    myDataAdapter.Fill(DtImportedExcel)
                Catch ex As Exception
                    Return "Please choose a " + NameOfExcelWorksheet + " template."
                End Try


                ' An empty result means the range held no data rows, which is treated as a wrong
                ' file.
                If DtImportedExcel.Rows.Count = 0 Then Return "This Excel file is not a corrrect file."

                'remove instructional rows in imported excel file
                RemoveImportInstructionRows()

                'create columns for custom error messaging etc.
                CreateImportDataTableFields()
                CreateImportDataErrors()

                ' excelDataTable receives what DeleteExtraNum returns, while later steps keep
                ' working on DtImportedExcel itself.
                excelDataTable = DeleteExtraNum(DtImportedExcel)
                ' The temporary copy is deleted only on this success path; every earlier return
                ' leaves it in Temp.
                Kill(ExcelFilePath)
            Else
                Return "Please get the template and try again."

            End If



        Catch oledbExep As OleDbException
            ' One OLE DB error code gets the close-the-file message; any other OLE DB error comes
            ' back with this method's name and the provider message.
            If oledbExep.ErrorCode = -2147467259 Then 'file is probably open 
                Return "You must close the file before import."

            Else
                Return (String.Format("Error in {0} : {1})", "GetExcelData", oledbExep.Message))
            End If
        End Try

        Return String.Empty
    End Function

#End Region

#Region "Validate Excel Data"
    ''' <summary>
    ''' Returns the Code when lkupCountries has it. With no match, FirstOrDefault returns Nothing and
    ''' ToString throws, so the Catch returns an empty string; a failed query does the same.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Dim matchedCode As String = CountryCode
        Try
            matchedCode = (From form In _Context.lkupCountries _
                 Where form.Code = CountryCode _
                 Select form.Code).FirstOrDefault.ToString

        Catch ex As Exception
            Return String.Empty
        End Try
        Return matchedCode
    End Function
    ''' <summary>
    ''' Rows are removed at indexes CountOfInstructionRows - 2 down to 0, because HDR=YES has
    ''' already used the first sheet row as the header. With CountOfInstructionRows = 1 the range is
    ''' -1 down to 0, so no row is removed.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String

        ' The guard returns error text instead of throwing when the table is missing or shorter
        ' than the instruction-row count.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")

        ' The loop runs downward, so each RemoveAt leaves the lower indexes still to be removed
        ' unchanged.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the bookkeeping columns that validation and saving write into each imported row.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String

        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")

        ' The Error column serves as the marker that all these columns exist. This stops a second
        ' call from adding duplicate names, which DataColumnCollection.Add would reject.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(System.String)})
            ' FilerId is Int32, while the flag columns hold the strings "True" and "False".
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(System.Int32)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(System.String)})
        End If

        Return String.Empty

    End Function
    ''' <summary>
    ''' Builds DtError's columns, which match the fields GetImportErrorData copies and
    ''' SaveToErrorExcel stores.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")

        ' As above, the Error column marks that the columns were already added.
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "TIN", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FIRSTNAME", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LASTNAME", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "NAME2", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS1", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS2", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "CITY", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "STATE", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ZIP", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(System.String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Deletes this filer's existing 1099-SA forms through a stored procedure that takes the form
    ''' table name and the filer id.
    ''' </summary>
    Public Overrides Sub DeleteData()

        Try
            Dim param As SqlParameter() = New SqlParameter(2) {}
            param(0) = New SqlParameter("@FormTable", "IrsFormData1099SA")
            param(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", param)

        Catch ex As Exception
            ' Throw rethrows the same exception with its stack, so the caller handles the failure.
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' For each row this method normalises the country and runs the form validator. It writes
    ''' "Error |msg|msg|" into the Error cell, marks and removes rows with no names and no errors,
    ''' and fills the bookkeeping columns. Rows that pass keep an empty Error cell.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

        ' i is declared outside the loops so the Catch knows at which row the failure happened.
        Dim i As Integer = 0
        Try

            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The builder is reset for each row, so one row's messages never carry into the
                ' next.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' A blank country becomes "US". A non-empty one is replaced by the Code that
                ' lkupCountries holds for that Code, or by an empty string when GetCountry finds
                ' none.
                If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString() = String.Empty Then

                    DtImportedExcel.Rows(i)("COUNTRYCODE") = "US"

                Else

                    DtImportedExcel.Rows(i)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i)("COUNTRYCODE").ToString())

                End If

                ' ValidateFields builds the recipient and form view models from this row and
                ' returns the validator's result.
                Dim errorDic As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))

                For Each kvp As KeyValuePair(Of String, String) In errorDic
                    ' Each key holds a comma list of field names after its first "|". Example: a
                    ' key "x|TIN,ZIP" yields TIN and ZIP, and the message is appended once for
                    ' each of them that is a column here, so twice in that case.
                    Dim afields = kvp.Key.Split("|")(1).Split(",")
                    For Each field In afields
                        If DtImportedExcel.Columns.Contains(field) Then

                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The cell is rewritten after each append, so it always holds every
                            ' message gathered for the row so far.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult

                        End If

                    Next

                Next

                ' A row is blank only when FIRSTNAME, LASTNAME and NAME2 are all empty and it has
                ' no validation error. A nameless row that does have errors is kept so that it
                ' appears in the error list.
                If DtImportedExcel.Rows(i)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("NAME2").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("TIN") = "Blank"
                    DtImportedExcel.Rows(i)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(i)("NAME2") = "Name_Missing"


                End If
            Next
            Threading.Thread.Sleep(100)

            'Remove Blank rows of Excel
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then

                    DtImportedExcel.Rows.RemoveAt(i)

                End If

            Next


            'Fill the ClientID, IsVoid, isCorrected, tax year columns of the excel table
            For i = 0 To DtImportedExcel.Rows.Count - 1

                ' The table's column is named "isVoid"; DataRow lookup by name is case-insensitive
                ' when only one column matches, so "IsVoid" finds it.
                DtImportedExcel.Rows(i)("IsVoid") = "False"
                DtImportedExcel.Rows(i)("IsCorrected") = "False"
                DtImportedExcel.Rows(i)("TaxYear") = "2017"
                DtImportedExcel.Rows(i)("IsPrinted") = "False"
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = "False"
                DtImportedExcel.Rows(i)("IsFinished") = "True"
                ' FilerId is the current filer's id for every kept row, which GetImportErrorData
                ' later copies into the error rows.
                DtImportedExcel.Rows(i)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet

            Next

            'sort after assinging Client Id
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Threading.Thread.Sleep(100)

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", 64, 512, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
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
    ''' Copies every row whose Error text starts with "Error" into DtError and returns DtError
    ''' through excelErrorTable.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            ' Clearing first keeps error rows from an earlier call out of this result.
            DtError.Clear()
            Dim rowData As String = String.Empty
            Dim dr As DataRow = DtError.NewRow

            For i = 0 To DtImportedExcel.Rows.Count - 1
                rowData = String.Empty
                rowData = DtImportedExcel.Rows(i)("Error").ToString
                ' After ValidateExcelData, Error holds either an empty value or text starting with
                ' "Error |". A shorter non-empty value would make Substring throw and end in the
                ' Catch.
                If rowData.Length > 0 AndAlso rowData.Substring(0, 5) = "Error" Then

                    dr = DtError.NewRow()
                    dr("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    dr("TIN") = DtImportedExcel.Rows(i)("TIN").ToString
                    dr("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                    dr("NAME2") = DtImportedExcel.Rows(i)("NAME2").ToString
                    dr("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString
                    dr("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString
                    dr("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString
                    dr("CITY") = DtImportedExcel.Rows(i)("CITY").ToString
                    dr("STATE") = DtImportedExcel.Rows(i)("STATE").ToString
                    dr("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString
                    dr("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                    dr("Error") = DtImportedExcel.Rows(i)("Error").ToString
                    DtError.Rows.Add(dr)
                End If
            Next
            ' excelErrorTable is given DtError itself, so later changes to DtError show through
            ' the caller's reference.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' The failure is shown to the user, but the method still returns an empty string.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", 64, 512, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row that has any Error text, which after validation leaves only rows that
    ''' passed. It then marks each survivor "1", or "2" when a recipient with the same key already
    ''' exists for this filer.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1

            ' Any non-empty value counts, so a second call after the marking below would drop
            ' every row.
            If DtImportedExcel.Rows(i)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If


        Next
        For i = 0 To DtImportedExcel.Rows.Count - 1
            ' "1" is the mark that Modify and Update look for; rows changed to "2" below are
            ' skipped by them.
            DtImportedExcel.Rows(i)("Error") = "1"
        Next

        Dim tinvar As String
        tinvar = String.Empty
        Dim fnamevar As String
        fnamevar = String.Empty
        Dim lnamevar As String
        lnamevar = String.Empty
        Dim lname2var As String
        lname2var = String.Empty
        Dim fullnamevar As String
        fullnamevar = String.Empty

        Try

            For i = 0 To DtImportedExcel.Rows.Count - 1

                tinvar = DtImportedExcel.Rows(i)("TIN").ToString
                fnamevar = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                lnamevar = DtImportedExcel.Rows(i)("LASTNAME").ToString
                lname2var = DtImportedExcel.Rows(i)("NAME2").ToString
                ' The lookup key is TIN, first, last and NAME2 joined by single spaces and
                ' trimmed. Example: "X A B" for TIN X, names A and B and an empty NAME2; an empty
                ' middle part leaves a double space inside.
                fullnamevar = tinvar + " " + fnamevar + " " + lnamevar + " " + lname2var
                fullnamevar = fullnamevar.Trim
                Dim param0 As SqlParameter() = New SqlParameter(2) {}
                param0(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                param0(1) = New SqlParameter("@Number", fullnamevar)
                Dim RecipientIDDataTable1 = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param0)
                If (RecipientIDDataTable1.Tables(0).Rows.Count > 0) Then

                    ' "2" is written only when the stored procedure returns at least one row.
                    DtImportedExcel.Rows(i)("Error") = "2"

                End If

            Next


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Replaces this filer's stored error records with the rows now in DtError, so it must run
    ''' after GetImportErrorData.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String


        'Delete the earlier error records of this filer
        Dim recinfo = _Context.ErrorExcels

        ' Old records are removed and saved outside the Try, so a failure there reaches the caller
        ' rather than the message box.
        recinfo.RemoveRange(From x In _Context.ErrorExcels _
                                    Where x.FilerId = CurrFilerVm.Id)
        _Context.SaveChanges()
        Try
            Dim ErrorExcelVar As ErrorExcel
            Dim n = DtError.Rows.Count - 1
            Dim cnt As Integer = 0
            ' Rows are stored from last to first with a running count. Example: with 3 error rows,
            ' row 2 gets RecordCountPerFiler 1, row 1 gets 2 and row 0 gets 3.
            For i = n To 0 Step -1
                cnt = cnt + 1
                ErrorExcelVar = New ErrorExcel
                ErrorExcelVar.FilerId = CurrFilerVm.Id
                ErrorExcelVar.RecordCountPerFiler = cnt
                ErrorExcelVar.TaxId = DtError.Rows(i)("TIN").ToString
                ErrorExcelVar.FirstName = DtError.Rows(i)("FIRSTNAME").ToString
                ErrorExcelVar.LastName = DtError.Rows(i)("LASTNAME").ToString
                ErrorExcelVar.CompanyName = DtError.Rows(i)("NAME2").ToString
                ErrorExcelVar.Address1 = DtError.Rows(i)("ADDRESS1").ToString
                ErrorExcelVar.Address2 = DtError.Rows(i)("ADDRESS2").ToString
                ErrorExcelVar.City = DtError.Rows(i)("CITY").ToString
                ErrorExcelVar.State = DtError.Rows(i)("STATE").ToString
                ErrorExcelVar.Zip = DtError.Rows(i)("ZIP").ToString
                ErrorExcelVar.FileType = DtError.Rows(i)("FileType").ToString
                ErrorExcelVar.ValidationError = DtError.Rows(i)("Error").ToString
                _Context.ErrorExcels.Add(ErrorExcelVar)
                ' Each new entity is saved at once, so records already saved stay saved if a later
                ' row fails.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                Else
                    'entity object has not been modified and is geatting ignored by the context's SaveChanges method
                End If
            Next

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row marked "1", fills a RecipientVM from the row's cells cut to fixed lengths. It
    ''' then updates the recipient that has the same key, or resolves the recipient entity by
    ''' encrypted TIN, and writes the resulting recipient id into Error.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errorDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim modifiedDic As Dictionary(Of String, String) = New Dictionary(Of String, String)

        'Return NO Errors
        Try
            Dim firstName As String = String.Empty
            Dim lastName As String = String.Empty
            Dim Flag As Integer = 0
            For Each dr In DtImportedExcel.Rows
                Dim aFields = dr.ToString.Split("|")
                ' ClientId was set to "1" for every kept row by ValidateExcelData, so in practice
                ' the Error mark decides which rows are processed.
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    Flag = 0
                    ' Despite its name, firstName holds the first 11 characters of the TIN, which
                    ' start the lookup key and are the value encrypted for @TaxId.
                    firstName = StringUtil.GetLeft(dr("TIN"), 11)
                    Dim nextRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With nextRecipientVm
                        'Business Rules for each Column
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)
                        ' A US address takes STATE and ZIP; any other country takes PROVINCE and
                        ' POSTALCODE with longer limits.
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        ' Description gets the key before trimming, so it can keep a trailing
                        ' space when NAME2 is empty.
                        lastName = firstName & " " & StringUtil.GetLeft(dr("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(dr("LASTNAME"), 41) & " " & StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = lastName

                    End With
                    'Check if the record and TIN combination exists.Then update the record else add a new record
                    lastName = firstName & " " & StringUtil.GetLeft(dr("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(dr("LASTNAME"), 41) & " " & StringUtil.GetLeft(dr("NAME2"), 41)
                    ' The trimmed key is compared with stored recipient numbers by
                    ' GetRecipientIdByFilerAndNo.
                    lastName = lastName.Trim
                    Dim param As SqlParameter() = New SqlParameter(2) {}
                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlParameter("@Number", lastName)
                    Dim RecipientIDDataTable = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)
                    If (RecipientIDDataTable.Rows.Count > 0) Then
                        'Update
                        dr("Error") = RecipientIDDataTable.Rows(0)(0)
                        nextRecipientVm.Id = RecipientIDDataTable.Rows(0)(0)
                        ' Column 0 of the result is the recipient id and column 1 is its business
                        ' entity id.
                        nextRecipientVm.BusinessEntityId = RecipientIDDataTable.Rows(0)(1)
                        nextRecipientVm.Update()
                    Else
                        'Add
                        Dim param1 As SqlParameter() = New SqlParameter(5) {}
                        param1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(firstName))
                        param1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr("FIRSTNAME"), 41))
                        param1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr("LastName"), 41))
                        param1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr("NAME2"), 41))
                        param1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        ' No exact key match was found, so the recipient entity is looked up by
                        ' the encrypted 11-character TIN prefix together with the names and the
                        ' filer.
                        Dim RecipientEntityID = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", param1)
                        If (RecipientEntityID.Tables(0).Rows.Count > 0) Then
                            'Add/Update
                            Dim param2 As SqlParameter() = New SqlParameter(2) {}
                            param2(0) = New SqlParameter("@RecipientEntityId", RecipientEntityID.Tables(0).Rows(0)(0))
                            param2(1) = New SqlParameter("@FullName", lastName)
                            ' UpdateRecipient is given the entity id and the full key, and returns
                            ' the recipient id in its first cell.
                            Dim RecipientID = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", param2)
                            dr("Error") = RecipientID.Tables(0).Rows(0)(0)
                            nextRecipientVm.Id = RecipientID.Tables(0).Rows(0)(0)
                            nextRecipientVm.BusinessEntityId = RecipientEntityID.Tables(0).Rows(0)(0)
                        End If
                        ' When no entity is found, Update runs on a RecipientVM whose Id was not
                        ' set here, and Error stays "1".
                        nextRecipientVm.Update()
                    End If
                    Flag = Flag + 1
                End If
            Next
            ' Pending context changes are saved once after all rows.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", 64, 512, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            errorDic("Save Recipient Records") = ex.Message
        End Try

        ' A dictionary is returned only when the Catch ran; otherwise the function ends and
        ' returns Nothing.
        If errorDic.Count > 0 Then Return errorDic
    End Function
    ''' <summary>
    ''' Follows the same steps as Modify; the one difference is that the lookup key below is not
    ''' trimmed.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errorDic As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim modifiedDic As Dictionary(Of String, String) = New Dictionary(Of String, String)

        'Return NO Errors
        Try

            Dim firstName As String = String.Empty
            Dim lastName As String = String.Empty
            Dim Flag As Integer = 0
            For Each dr In DtImportedExcel.Rows
                Dim aFields = dr.ToString.Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    Flag = 0
                    firstName = StringUtil.GetLeft(dr("TIN"), 11)
                    Dim nextRecipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With nextRecipientVm
                        'Business Rules for each Column
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        lastName = firstName & " " & StringUtil.GetLeft(dr("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(dr("LASTNAME"), 41) & " " & StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = lastName

                    End With
                    'Check if the record and TIN combination exists.Then update the record else add a new record
                    Dim param As SqlParameter() = New SqlParameter(2) {}
                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    ' The key is the untrimmed text built in the With block, so an empty NAME2
                    ' leaves a trailing space in @Number.
                    param(1) = New SqlParameter("@Number", lastName)
                    Dim RecipientIDDataSet = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param)
                    Dim RecipientIDDataTable = RecipientIDDataSet.Tables(0)
                    If (RecipientIDDataTable.Rows.Count > 0) Then
                        'Update
                        dr("Error") = RecipientIDDataSet.Tables(0).Rows(0)(0)
                        nextRecipientVm.Id = RecipientIDDataTable.Rows(0)(0)
                        nextRecipientVm.BusinessEntityId = RecipientIDDataTable.Rows(0)(1)
                        nextRecipientVm.Update()
                    Else
                        'Add
                        Dim param1 As SqlParameter() = New SqlParameter(5) {}
                        param1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(firstName))
                        param1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(dr("FIRSTNAME"), 41))
                        param1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(dr("LastName"), 41))
                        param1(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(dr("NAME2"), 41))
                        param1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim RecipientEntityID = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", param1)
                        If (RecipientEntityID.Tables(0).Rows.Count > 0) Then
                            'Add/Update
                            Dim param2 As SqlParameter() = New SqlParameter(2) {}
                            param2(0) = New SqlParameter("@RecipientEntityId", RecipientEntityID.Tables(0).Rows(0)(0))
                            param2(1) = New SqlParameter("@FullName", lastName)
                            Dim RecipientID = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", param2)
                            dr("Error") = RecipientID.Tables(0).Rows(0)(0)

                            nextRecipientVm.Id = RecipientID.Tables(0).Rows(0)(0)
                            nextRecipientVm.BusinessEntityId = RecipientEntityID.Tables(0).Rows(0)(0)

                        End If
                        nextRecipientVm.Update()
                    End If
                    Flag = Flag + 1
                End If
            Next
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", 64, 512, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            errorDic("Save Recipient Records") = ex.Message
        End Try

        If errorDic.Count > 0 Then Return errorDic
    End Function

    ''' <summary>
    ''' Returns an empty string without saving anything; forms are written by UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String 'TaxForm with Payments and State

        Return String.Empty

    End Function

    ''' <summary>
    ''' Writes into Error the recipient id of every row whose key matches a stored recipient;
    ''' unmatched rows get 0, which UpdateTaxForm skips.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                Dim tinvar As String
                ' Unlike the key in DeleteExcelErrorData, the TIN part here is the encrypted full
                ' TIN, not the plain value.
                tinvar = DataEncryption.Encrypt(DtImportedExcel.Rows(i)("TIN").ToString)
                Dim fnamevar As String
                fnamevar = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                Dim lnamevar As String
                lnamevar = DtImportedExcel.Rows(i)("LASTNAME").ToString
                Dim lname2var As String
                lname2var = DtImportedExcel.Rows(i)("NAME2").ToString
                Dim fullnamevar As String
                fullnamevar = tinvar + " " + fnamevar + " " + lnamevar + " " + lname2var
                fullnamevar = fullnamevar.Trim

                'Check if the record and TIN combination exists
                Dim param As SqlParameter() = New SqlParameter(2) {}
                param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlParameter("@Number", fullnamevar)
                Dim RecipientIDDataTable = ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)
                If (RecipientIDDataTable.Rows.Count > 0) Then
                    'Update
                    DtImportedExcel.Rows(i)("Error") = RecipientIDDataTable.Rows(0)(0)

                Else
                    ' "0" makes UpdateTaxForm skip the row.
                    DtImportedExcel.Rows(i)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each row with a recipient id in Error, this method works out the next ClientId for that
    ''' recipient's 1099-SA forms and saves a new form through SaveForm1099Sa. Errors are shown in a
    ''' message box, and the method returns Nothing in every case.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        'Return NO Errors
        Dim errorDic As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Try

            For Each drImportedExcel In DtImportedExcel.Rows
                ' By now the Error cell must hold a recipient id, or 0 for a row whose recipient
                ' PrepareData did not find, which gets no form. Text that cannot convert to
                ' Integer throws, and the single Catch ends the whole loop, so later rows are not
                ' saved.
                Dim RecipientId As Integer = Trim(drImportedExcel("Error").ToString())
                If RecipientId = 0 Then Continue For
                Dim ClientID As String
                Dim HSA As Boolean = False
                Dim ArcherMSA As Boolean = False
                Dim MAMSA As Boolean = False
                ' Ordering by length and then by value makes the numerically largest digit string
                ' come first. Example: stored "9", "10" and "2" give "10", so the new ClientId is
                ' "11".
                ClientID = (From form In _Context.IrsFormData1099Sa _
                            Where form.RecipientId = RecipientId _
                            Order By form.ClientId.Length Descending, form.ClientId Descending _
                            Take 1 _
                            Select formClientId = form.ClientId).FirstOrDefault

                'Increment ClientId
                If String.IsNullOrWhiteSpace(ClientID) Then
                    ' ClientID is a String, so this stores "1"; the line below parses it and turns
                    ' the sum back into text.
                    ClientID = 1
                Else
                    ClientID = Integer.Parse(ClientID) + 1
                End If

                'Transactional Fields
                'write to database
                Dim fields = drImportedExcel.ToString.Split("|")

                Dim NewIrsForm1099Sa As SqlParameter() = New SqlParameter(22) {}
                ' Amounts pass through ExcelUtil.GetAmount and are cut to 13 characters; the
                ' distribution code is cut to 2.
                NewIrsForm1099Sa(0) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(drImportedExcel("ACCOUNT_NO"), 20))
                NewIrsForm1099Sa(1) = New SqlParameter("@AmtGrossDistribution", StringUtil.GetLeft(ExcelUtil.GetAmount(drImportedExcel("BOX1")), 13))
                NewIrsForm1099Sa(2) = New SqlParameter("@AmtEarnings", StringUtil.GetLeft(ExcelUtil.GetAmount(drImportedExcel("BOX2")), 13))
                NewIrsForm1099Sa(3) = New SqlParameter("@DistributionCode", StringUtil.GetLeft(drImportedExcel("BOX3"), 2))
                NewIrsForm1099Sa(4) = New SqlParameter("@AmtFairMaket", StringUtil.GetLeft(ExcelUtil.GetAmount(drImportedExcel("BOX4")), 13))


                ' A blank cell becomes "False". Otherwise the uppercased text, cut to 5
                ' characters, is converted to Boolean by VB, so "TRUE" gives True; text that does
                ' not convert throws and ends the whole loop.
                HSA = StringUtil.GetLeft((If(UCase(drImportedExcel("H#S#A#").ToString()) = "", "False", UCase(drImportedExcel("H#S#A#").ToString()))), 5)

                ' Only the first flag found True is read; the later ones keep False. Example: HSA
                ' TRUE saves Archer and MA as False whatever their cells hold.
                If HSA = False Then
                    ArcherMSA = StringUtil.GetLeft((If(UCase(drImportedExcel("Archer_MSA").ToString()) = "", "False", UCase(drImportedExcel("Archer_MSA").ToString()))), 5)
                    If ArcherMSA = False Then
                        MAMSA = StringUtil.GetLeft((If(UCase(drImportedExcel("MA_MSA").ToString()) = "", "False", UCase(drImportedExcel("MA_MSA").ToString()))), 5)
                    End If

                End If

                NewIrsForm1099Sa(5) = New SqlParameter("@IsHSA", HSA)
                NewIrsForm1099Sa(6) = New SqlParameter("@IsArcherHSA", ArcherMSA)
                NewIrsForm1099Sa(7) = New SqlParameter("@IsMaHSA", MAMSA)
                NewIrsForm1099Sa(8) = New SqlParameter("@IsEFIle", False)
                NewIrsForm1099Sa(9) = New SqlParameter("@IsCorrected", "False")
                ' @TaxYear comes from SoftwareTaxYear, not from the table's TaxYear column.
                NewIrsForm1099Sa(10) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                NewIrsForm1099Sa(11) = New SqlParameter("@IsFinished", "True")
                NewIrsForm1099Sa(12) = New SqlParameter("@ClientId", ClientID)
                ' The recipient id is read from Error a second time, as an Integer parameter.
                NewIrsForm1099Sa(13) = New SqlParameter("@RecipientId", CInt(Trim(drImportedExcel("Error").ToString())))
                NewIrsForm1099Sa(14) = New SqlParameter("@IsVoid", "False")
                NewIrsForm1099Sa(15) = New SqlParameter("@IsPrinted", "False")
                NewIrsForm1099Sa(16) = New SqlParameter("@IsEdit", "False")
                ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099Sa", NewIrsForm1099Sa)

            Next

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", 64, 512, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

    End Function

    ''' <summary>
    ''' Turns a spreadsheet date cell into short-date text. Numeric text is treated as an OLE
    ''' Automation date serial with its fraction dropped, other text that parses as a date is
    ''' reformatted, and anything else is returned unchanged.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                ' The integer part is formatted with "d", which for an Int32 is plain decimal
                ' digits, converted back to a Double for FromOADate, and the resulting Date is
                ' returned as text.
                GetDateTimeStr = DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim dt As Date
                If Date.TryParse(dtStr, dt) Then
                    GetDateTimeStr = dt.ToString("d")
                Else
                    GetDateTimeStr = dtStr

                End If
            End If
        Else
            ' Empty or Nothing input gives an empty string.
            GetDateTimeStr = String.Empty
        End If
    End Function

    ''' <summary>
    ''' Copies the row into a fresh RecipientVM and IrsForm1099SaVM and returns the dictionary from
    ''' the 1099-SA validator. ValidateExcelData splits each of its keys on "|" to find the field
    ''' names.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim oRecipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)  'recipient entity for validation
        oRecipientVm.TaxId = drImportedExcel("TIN").ToString

        oRecipientVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        oRecipientVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        oRecipientVm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        oRecipientVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        ' A new AddressInfo is assigned before the address fields are set on it.
        oRecipientVm.EntityAddress = New AddressInfo
        oRecipientVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        oRecipientVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        oRecipientVm.EntityAddress.City = drImportedExcel("CITY").ToString
        oRecipientVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        oRecipientVm.EntityName2 = drImportedExcel("NAME2").ToString
        oRecipientVm.Phone.Number = drImportedExcel("PHONE").ToString

        ' COUNTRYCODE has already been set to "US", a looked-up code or empty text by
        ' ValidateExcelData, so the choice of STATE/ZIP or PROVINCE/POSTALCODE follows that
        ' result.
        If UCase(oRecipientVm.EntityAddress.CountryCode) = "US" Then
            oRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            oRecipientVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            oRecipientVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            oRecipientVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        Dim oIrsFormVm = New IrsForm1099SaVM(oRecipientVm)
        oIrsFormVm.AccountNumber = drImportedExcel("ACCOUNT_NO").ToString
        ' Amounts are cut to 13 characters but not converted here; the distribution code is cut to
        ' 3 characters, while UpdateTaxForm saves 2.
        oIrsFormVm.AmtGrossDistribution = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 13)
        oIrsFormVm.AmtEarnings = StringUtil.GetLeft(drImportedExcel("BOX2").ToString, 13)
        oIrsFormVm.DistributionCode = StringUtil.GetLeft(drImportedExcel("BOX3").ToString, 3)
        oIrsFormVm.AmtFairMaket = StringUtil.GetLeft(drImportedExcel("BOX4").ToString, 13)
        ' Boolean.Parse accepts only true or false text, so a value that BooleanCheck does not
        ' turn into one throws into ValidateExcelData's Catch.
        oIrsFormVm.IsHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("H#S#A#").ToString.ToUpper))
        oIrsFormVm.IsArcherHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("Archer_MSA").ToString.ToUpper))
        oIrsFormVm.IsMaHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("MA_MSA").ToString.ToUpper))
        If (oIrsFormVm.IsHSA = False) Then
            oIrsFormVm.IsArcherHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("Archer_MSA").ToString.ToUpper))
            If (oIrsFormVm.IsArcherHSA = False) Then
                oIrsFormVm.IsMaHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("MA_MSA").ToString.ToUpper))
            End If
        End If
        Dim validator As New Validation.FormValidation._1099SaValidator


        Return validator.ValidImport(oIrsFormVm)
    End Function


#End Region

End Class
