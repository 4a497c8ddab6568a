' Imports the rows of a Form 3921 spreadsheet template into the SQLite tax database for one filer.
' GetExcelData copies the workbook to the temp folder, checks its package title, reads it into the
' shared DtImportedExcel table and adds bookkeeping columns. ValidateExcelData then normalises and
' validates each row, and error rows are copied into DtError and saved as ErrorExcel records. The
' Error column of DtImportedExcel carries state between the steps: first validation messages, then
' the status "1" or "2", then the recipient id that UpdateTaxForm uses as the form's RecipientId.
' Modify and Update match each row to a stored recipient and pass it to RecipientVm.Update before
' UpdateTaxForm inserts one form per row.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Model.Forms
Imports LanraNix.Utilities

''' <summary>
''' Overrides the import steps of BaseExcelImport for the 3921 sheet layout; the tables, context,
''' connection string and helpers used here without a declaration are not declared in this class.
''' </summary>
Public Class ExcelImport3921Vm
    Inherits BaseExcelImport

#Region "Constructors"

    ''' <summary>
    ''' Constructor for a Filer.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        ' The three settings describe the template: the worksheet named "3921", two instruction
        ' rows ahead of the data, and 24 columns. GetExcelData adds the instruction rows to the
        ' record count, so a request for 50 records reads 52 rows.
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "3921"
        CountOfInstructionRows = 2
        TotalColumns = 24
    End Sub

#End Region

#Region "Shared str names and validations"
    ''' <summary>
    ''' Holds the string "3921", which is joined into messages with + and written into every row's
    ''' FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Declared as Object, so the arithmetic on it in GetExcelData and RemoveImportInstructionRows
    ''' is late-bound and relies on it holding a number.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object

    Private _TotalColumns As Integer
    ''' <summary>
    ''' Passed to ReadExcelFile together with TotalRows to bound the block of cells read.
    ''' </summary>
    Protected Property TotalColumns As Integer
        Get
            Return _TotalColumns
        End Get
        Set(ByVal value As Integer)
            _TotalColumns = value
        End Set
    End Property

    Public Shared Property Message As String
#End Region
#Region "Current record on MDI"
    Private _CurrMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Every RecipientVm built in Modify, Update and ValidateFields receives this host; it stays
    ''' Nothing until a caller sets it.
    ''' </summary>
    Public Property CurrMdiHostVm() As MdiHostVm
        Set(ByVal value As MdiHostVm)
            _CurrMdiHostVm = value
        End Set
        Get
            Return _CurrMdiHostVm
        End Get
    End Property

#End Region
    ''' <summary>
    ''' Nothing is configured here; the constructor sets the worksheet name, instruction rows and
    ''' column count.
    ''' </summary>
    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Looks the code up in lkupCountries. A code with a matching name is returned upper-cased, so
    ''' "ca" comes back as "CA". Any failure inside the Try, including a failed lookup, returns
    ''' "UN".
    ''' </summary>
    Public Function GetCountry(countryCode As String) As String
        Try
            If (From form In Context.lkupCountries
                    Where form.Code = countryCode
                    Select form.Name).FirstOrDefault.ToString IsNot Nothing Then

                Return countryCode.ToUpper
            Else
                Return "UN"
            End If
        Catch ex As Exception
            Return "UN"
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success and a message otherwise. excelDataTable is only assigned
    ''' when every step succeeds. The original workbook is never opened; all reading goes through
    ''' the temp copy.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim strTempFilePath As String = String.Empty
        Try
            ' Copy file to application
            If File.Exists(BaseVm.TempFolderPath + "excel.xlsx") Then
                File.Delete(BaseVm.TempFolderPath + "excel.xlsx")
            End If
            FileCopy(excelFileLocation, BaseVm.TempFolderPath + "excel.xlsx")
            strTempFilePath = BaseVm.TempFolderPath + "excel.xlsx"
            ' Check the file is an excel file or not
            Dim xlSDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Try
                ' Opening read-only through Open XML works as a format check: a file that is not a
                ' spreadsheet package fails here and gets the message below. Only the Title
                ' property is used.
                xlSDoc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(strTempFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            Dim strTitle As String = xlSDoc.PackageProperties.Title
            ' A workbook without a title cannot be the template, so it is closed and refused
            ' before any rows are read.
            If strTitle Is Nothing Then
                xlSDoc.Close()
                Return "Please get the template and try again."
            End If
            xlSDoc.Close()
            ' 1. Check the title
            ' 2. Remove there instruction
            ' 3. Delete the extra 0
            If strTitle.ToString.Contains(CStr(BaseVm.SoftwareTaxYear)) Then
                'Save data to datatable
                TotalRows = countOfRecords + CountOfInstructionRows
                ' Reached only when the title text contains SoftwareTaxYear, so a template for
                ' another tax year is refused with the "get the template" message.
                Try
                    ' Clear removes the rows from an earlier import but keeps its columns, which
                    ' is why the column builders below test for an existing "Error" column.
                    DtImportedExcel.Clear()
                    ReadExcelFile(strTempFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                Catch ex As Exception
                    Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                End Try
                ' Zero rows means the sheet is empty or is not the template. After this check the
                ' instruction rows are removed, the extra columns and the error table are built,
                ' and DeleteExtraNum's result is handed back through excelDataTable.
                If (DtImportedExcel.Rows.Count = 0) Then
                    Return "This Excel file is not a correct file."
                End If
                ' Remove instruction Rows
                RemoveImportInstructionRows()
                ' Create datatable with additional columns
                CreateImportDataTableFields()
                ' Create the error datatable for the users
                CreateImportDataErrors()
                ' Delete the extra nums
                excelDataTable = DeleteExtraNum(DtImportedExcel)
            Else
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            ' On an unexpected error the temp copy is deleted and the message is shown. The
            ' function returns the message, so the caller does not treat it as success.
            Try
                Kill(strTempFilePath)
            Catch
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Flush unused memory
            MyMsg.FlushMemory()
        End Try
        ' On success the temp copy stays in place until the next import replaces it.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs right after ReadExcelFile, while the instruction rows are still at the top of
    ''' DtImportedExcel. Any exception inside is swallowed, and the function returns an empty string
    ''' in that case too.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' A table with fewer rows than CountOfInstructionRows cannot hold the instructions, so
            ' the message is returned and nothing is removed.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If
            ' The start index is CountOfInstructionRows minus 2. With the value 2 set in the
            ' constructor this is 0, so the loop runs once and removes only the row at index 0.
            Dim countOfDatatableRow As Integer = CountOfInstructionRows - 2
            ' Removing from the highest index down keeps the lower indexes valid while rows are
            ' deleted.
            For iLoop As Integer = countOfDatatableRow To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(iLoop)
            Next
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds ten columns that are not in the sheet: Error for messages and status, and the fixed
    ''' values that ValidateExcelData fills in. FilerId is the only Integer column; the others hold
    ''' text, so the 0 and 1 written later are stored as "0" and "1".
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' The table keeps its columns between imports, so the whole set is added only once;
        ' "Error" serves as the marker for all ten.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            Dim errColumn = New DataColumn()
            errColumn.ColumnName = "Error"
            errColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(errColumn)

            Dim addColumn = New DataColumn()
            addColumn.ColumnName = "ClientId"
            addColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(addColumn)

            Dim VoidColumn = New DataColumn()
            VoidColumn.ColumnName = "isVoid"
            VoidColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(VoidColumn)

            Dim CorrectColumn = New DataColumn()
            CorrectColumn.ColumnName = "IsCorrected"
            CorrectColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(CorrectColumn)

            Dim TaxYearColumn = New DataColumn()
            TaxYearColumn.ColumnName = "TaxYear"
            TaxYearColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(TaxYearColumn)

            Dim PrintedColumn = New DataColumn()
            PrintedColumn.ColumnName = "IsPrinted"
            PrintedColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(PrintedColumn)

            Dim EfileColumn = New DataColumn()
            EfileColumn.ColumnName = "IsEfile"
            EfileColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(EfileColumn)

            Dim FinishedColumn = New DataColumn()
            FinishedColumn.ColumnName = "IsFinished"
            FinishedColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(FinishedColumn)

            Dim FilerIdColumn = New DataColumn()
            FilerIdColumn.ColumnName = "FilerId"
            ' Integer so the filer id written by ValidateExcelData keeps its type when
            ' DeleteExcelErrorData passes it as a query parameter.
            FilerIdColumn.DataType = GetType(Integer)
            DtImportedExcel.Columns.Add(FilerIdColumn)

            Dim FileTypeColumn = New DataColumn()
            FileTypeColumn.ColumnName = "FileType"
            FileTypeColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(FileTypeColumn)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the columns of DtError to match the fields that GetImportErrorData copies from each
    ''' failed row. The null check tests DtImportedExcel, while the columns go to DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' As with the import table, DtError keeps its columns after Clear, so they are added only
        ' when "Error" is absent.
        If Not DtError.Columns.Contains("Error") Then

            Dim FilerIdColumn = New DataColumn()
            FilerIdColumn.ColumnName = "FilerId"
            FilerIdColumn.DataType = GetType(String)
            DtError.Columns.Add(FilerIdColumn)

            Dim TINColumn = New DataColumn()
            TINColumn.ColumnName = "TIN"
            TINColumn.DataType = GetType(String)
            DtError.Columns.Add(TINColumn)

            Dim FIRSTNAMEColumn = New DataColumn()
            FIRSTNAMEColumn.ColumnName = "FIRSTNAME"
            FIRSTNAMEColumn.DataType = GetType(String)
            DtError.Columns.Add(FIRSTNAMEColumn)

            Dim LASTNAMEColumn = New DataColumn()
            LASTNAMEColumn.ColumnName = "LASTNAME"
            LASTNAMEColumn.DataType = GetType(String)
            DtError.Columns.Add(LASTNAMEColumn)

            Dim ADDRESS1Column = New DataColumn()
            ADDRESS1Column.ColumnName = "ADDRESS1"
            ADDRESS1Column.DataType = GetType(String)
            DtError.Columns.Add(ADDRESS1Column)

            Dim ADDRESS2Column = New DataColumn()
            ADDRESS2Column.ColumnName = "ADDRESS2"
            ADDRESS2Column.DataType = GetType(String)
            DtError.Columns.Add(ADDRESS2Column)

            Dim CITYColumn = New DataColumn()
            CITYColumn.ColumnName = "CITY"
            CITYColumn.DataType = GetType(String)
            DtError.Columns.Add(CITYColumn)

            Dim STATEColumn = New DataColumn()
            STATEColumn.ColumnName = "STATE"
            STATEColumn.DataType = GetType(String)
            DtError.Columns.Add(STATEColumn)

            Dim ZIPColumn = New DataColumn()
            ZIPColumn.ColumnName = "ZIP"
            ZIPColumn.DataType = GetType(String)
            DtError.Columns.Add(ZIPColumn)

            Dim FileTypeColumn = New DataColumn()
            FileTypeColumn.ColumnName = "FileType"
            FileTypeColumn.DataType = GetType(String)
            DtError.Columns.Add(FileTypeColumn)

            Dim ErrorColumn = New DataColumn()
            ErrorColumn.ColumnName = "Error"
            ErrorColumn.DataType = GetType(String)
            DtError.Columns.Add(ErrorColumn)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes this filer's stored 3921 data through the Delete3921ByFiler query. The catch only
    ''' rethrows, so the caller sees any database error unchanged.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParameters(2) As SQLiteParameter
            ' Runs Delete3921ByFiler for the current filer's Id. A failure reaches the caller.
            sqlParameters(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Delete3921ByFiler, sqlParameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normalises country, state and account number, writes validation messages into Error,
    ''' drops blank rows and fills the fixed columns. An error is shown in a message box and
    ''' its message returned; success returns an empty string.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the loop so that the catch knows which row failed and can mark that row
        ' and the rows after it.
        Dim i As Integer
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' Each row starts from the "Error |" prefix; GetImportErrorData recognises error
                ' rows by this leading word, and a row with no messages never has its Error cell
                ' written here.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                'For Country
                If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i)("COUNTRYCODE").ToString)
                End If
                'For State
                Dim stateStr = DtImportedExcel.Rows(i)("STATE").ToString.ToUpper()
                ' State is upper-cased in place so the US checks and the error table see the same
                ' text.
                DtImportedExcel.Rows(i)("STATE") = stateStr
                'For AccountNumber
                Dim accountStr = DtImportedExcel.Rows(i)("ACCOUNT_NO").ToString.ToUpper()
                ' The account number is upper-cased and reduced by AlphaNumericOnly before
                ' validation and before UpdateTaxForm stores it.
                DtImportedExcel.Rows(i)("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(accountStr)
                ' The validator's keys carry a list of column names after a "|"; a key without "|"
                ' makes the index below fail and lands in the catch.
                Dim errors As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each e In errors
                    ' For a key such as "K|TIN,ZIP" this gives the columns TIN and ZIP.
                    Dim columns = e.Key.Split("|")(1).Split(",")
                    For Each c In columns
                        ' The message is appended once for each listed column that exists, so a
                        ' key naming two existing columns adds its message twice. Error is
                        ' rewritten from the whole builder each time, so it ends as "Error
                        ' |msg1|msg2|" with every message for the row.
                        If DtImportedExcel.Columns.Contains(c) Then
                            StrValidationResult = e.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row with no first and no last name and no validation errors is taken as an
                ' empty sheet line: it is marked "Blank" and removed below. A nameless row that
                ' has errors keeps its messages and is reported.
                If DtImportedExcel.Rows(i)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(i)("LASTNAME").ToString = String.Empty Then
                    If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                        DtImportedExcel.Rows(i)("Error") = "Blank"
                        DtImportedExcel.Rows(i)("TIN") = "Blank"
                        DtImportedExcel.Rows(i)("FIRSTNAME") = "Name_Missing"
                    End If
                End If
                MyMsg.FlushMemory()
            Next
            ' Runs from the end so removals do not shift the rows still to be checked.
            For iLoop As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(iLoop)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(iLoop)
                End If
            Next
            ' Every row that survives validation gets the same fixed values. ClientId "1" marks a
            ' row that reached this point; Modify, Update and UpdateTaxForm handle only rows
            ' carrying it.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i)("IsVoid") = 0
                DtImportedExcel.Rows(i)("IsCorrected") = 0
                DtImportedExcel.Rows(i)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(i)("IsPrinted") = 0
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = 0
                DtImportedExcel.Rows(i)("IsFinished") = 1
                DtImportedExcel.Rows(i)("FilerId") = FilerId
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next
            ' The sort applies only to the default view; the Rows collection keeps sheet order,
            ' which the index-based loops in the later steps use.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies every row whose Error begins with "Error" into DtError; rows with an empty Error are
    ''' skipped, and the length test keeps Substring from running on an empty value. A failure is
    ''' shown in a message box, and the function still returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim errorRow As DataRow
            Dim strError As String
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strError = DtImportedExcel.Rows(i)("Error").ToString
                If strError.Length > 0 AndAlso strError.Substring(0, 5) = "Error" Then
                    errorRow = DtError.NewRow
                    errorRow("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    errorRow("TIN") = DtImportedExcel.Rows(i)("TIN").ToString
                    errorRow("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                    errorRow("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString
                    errorRow("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString
                    errorRow("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString
                    errorRow("CITY") = DtImportedExcel.Rows(i)("CITY").ToString
                    ' The error table has a single STATE and ZIP pair, so non-US rows fill it from
                    ' PROVINCE and POSTALCODE.
                    If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString = "US" Then
                        errorRow("STATE") = DtImportedExcel.Rows(i)("STATE").ToString
                        errorRow("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString
                    Else
                        errorRow("STATE") = DtImportedExcel.Rows(i)("PROVINCE").ToString
                        errorRow("ZIP") = DtImportedExcel.Rows(i)("POSTALCODE").ToString
                    End If

                    errorRow("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                    errorRow("Error") = DtImportedExcel.Rows(i)("Error").ToString
                    DtError.Rows.Add(errorRow)
                End If
            Next
            ' The caller receives DtError itself, the same table that SaveToErrorExcel reads.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Leaves only rows without any Error value and sets each one's status: "1" for a recipient not
    ''' found under this filer, "2" for one already stored. The removal runs outside the Try, so a
    ''' failure there reaches the caller.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Delete all the error status records
        For iLoop As Integer = (DtImportedExcel.Rows.Count - 1) To 0 Step -1
            If DtImportedExcel.Rows(iLoop).Item("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(iLoop)
            End If
        Next

        'Check if the data has already been entered before so that we can update.
        For iLoop As Integer = 0 To (DtImportedExcel.Rows.Count - 1)
            ' Every remaining row starts as "1"; the lookup below raises matches to "2".
            DtImportedExcel.Rows(iLoop).Item("Error") = "1"
        Next

        Try
            Dim strTIN As String
            Dim strFIRSTNAME As String
            Dim strLASTNAME As String
            For iLoop As Integer = 0 To (DtImportedExcel.Rows.Count - 1)
                strTIN = DtImportedExcel.Rows(iLoop).Item("TIN").ToString
                strFIRSTNAME = DtImportedExcel.Rows(iLoop).Item("FIRSTNAME").ToString
                strLASTNAME = DtImportedExcel.Rows(iLoop).Item("LASTNAME").ToString
                ' The key joins TIN, first name and last name with single spaces and trims only
                ' the ends. TIN "T", first "Ann" and last "Lee" give "T Ann Lee"; with an empty
                ' first name the key is "T  Lee", keeping both inner spaces.
                Dim recipientKey = strTIN + " " + strFIRSTNAME + " " + strLASTNAME
                recipientKey = recipientKey.Trim()

                Dim sqlParameters(2) As SQLiteParameter
                ' The filer id comes from the row, where ValidateExcelData wrote FilerId.
                sqlParameters(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(iLoop).Item("FilerId").ToString)
                sqlParameters(1) = New SQLiteParameter("@Number", recipientKey)
                Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParameters)

                ' Any row returned means a recipient with this key already exists for the filer.
                If ds.Tables(0).Rows.Count > 0 Then
                    ' Update
                    DtImportedExcel.Rows(iLoop).Item("Error") = "2"
                End If

            Next

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces the filer's stored error list with the rows now in DtError. The earlier records are
    ''' removed and saved first, outside the Try, so a failure there reaches the caller before
    ''' anything new is written.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Context.ErrorExcels.RemoveRange(From x In Context.ErrorExcels Where x.FilerId = FilerId)
        Context.SaveChanges()
        Try
            Dim newErrorExcel As ErrorExcel
            Dim i As Integer = 0
            ' Walks DtError from the end, so RecordCountPerFiler 1 goes to the last error row.
            ' With three rows, index 2 gets 1, index 1 gets 2 and index 0 gets 3.
            For iLoop As Integer = DtError.Rows.Count - 1 To 0 Step -1
                i += 1
                newErrorExcel = New ErrorExcel
                newErrorExcel.FilerId = CurrFilerVm.Id.ToString
                newErrorExcel.RecordCountPerFiler = i
                newErrorExcel.TaxId = DtError.Rows(iLoop).Item("TIN").ToString
                newErrorExcel.FirstName = DtError.Rows(iLoop).Item("FIRSTNAME").ToString
                newErrorExcel.LastName = DtError.Rows(iLoop).Item("LASTNAME").ToString
                newErrorExcel.Address1 = DtError.Rows(iLoop).Item("ADDRESS1").ToString
                newErrorExcel.Address2 = DtError.Rows(iLoop).Item("ADDRESS2").ToString
                newErrorExcel.City = DtError.Rows(iLoop).Item("CITY").ToString
                newErrorExcel.State = DtError.Rows(iLoop).Item("STATE").ToString
                newErrorExcel.Zip = DtError.Rows(iLoop).Item("ZIP").ToString
                newErrorExcel.FileType = DtError.Rows(iLoop).Item("FileType").ToString
                newErrorExcel.ValidationError = DtError.Rows(iLoop).Item("Error").ToString

                ' Each record is added and saved in its own short-lived context, so a failure on
                ' one row leaves the rows saved before it in place.
                Using dbContext As New TaxSoftwareDBModelContainer()
                    dbContext.ErrorExcels.Add(newErrorExcel)
                    If (dbContext.ChangeTracker.HasChanges()) Then
                        dbContext.SaveChanges()
                    End If
                End Using
            Next

            MyMsg.FlushMemory()
            DtError.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row with status "1" and ClientId "1", builds a RecipientVm from the cells, finds
    ''' the stored recipient by key or by tax id and name, and calls Update on it. The recipient id
    ''' found is written into Error for UpdateTaxForm. The dictionary returned holds only the result
    ''' of the last Update call, or Nothing when that result is empty.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim resultDictionary As New Dictionary(Of String, String)
        Dim strProvince As String
        Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo

        Try
            Dim rowIndex As Integer = 0

            For Each row In DtImportedExcel.Rows
                Dim strTaxId As String
                Dim currRecipientVm As RecipientVm
                Dim recipientKey As String
                ' Rows with status "2" and rows that did not finish validation fall outside this
                ' test and are passed by.
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    ' The TIN is cut to 11 characters here and in the key, so the key matches the
                    ' TaxId stored on the VM.
                    strTaxId = StringUtil.GetLeft(row("TIN"), 11).Trim
                    currRecipientVm = New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
                    With currRecipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(row("COUNTRYCODE"), 2)).Trim
                        ' US addresses keep a two-letter state and a ZIP of up to 10 characters;
                        ' other countries use the province and a postal code of up to 15.
                        If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(row("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 10).Trim
                        Else
                            ' The province is cut to 25 characters, lower-cased and trimmed, then
                            ' title-cased before GetProvince gets it with the country code: "NEW
                            ' BRUNSWICK " becomes "New Brunswick".
                            strProvince = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim()
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, myTI.ToTitleCase(strProvince))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 15).Trim
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(row("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 3).Trim

                        ' Description uses the same form of key as the lookup below and
                        ' DeleteExcelErrorData, so a later import can find this recipient again.
                        recipientKey = strTaxId + " " + StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(row("LASTNAME"), 40).Trim
                        .Description = recipientKey.Trim()
                    End With

                    ' Check duplication records
                    recipientKey = strTaxId + " " + StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(row("LASTNAME"), 40).Trim
                    recipientKey = recipientKey.Trim()

                    Dim sqlParameters(2) As SQLiteParameter
                    sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters(1) = New SQLiteParameter("@Number", recipientKey)
                    ' The first column of the result is the recipient id and the second the
                    ' business entity id.
                    Dim ds As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParameters).Tables(0)

                    If ds.Rows.Count > 0 Then
                        ' Error now holds the recipient id in place of the status.
                        DtImportedExcel(rowIndex)("Error") = ds.Rows(0)(0)
                        currRecipientVm.Id = ds.Rows(0)(0)
                        currRecipientVm.BusinessEntityId = ds.Rows(0)(1)
                        resultDictionary = currRecipientVm.Update()
                        ds.Dispose()
                    Else

                        Dim sqlParametersTaxIdChk(5) As SQLiteParameter
                        ' Second lookup: the stored TaxId is matched against
                        ' DataEncryption.Encrypt of the trimmed TIN, together with the names and
                        ' the filer id.
                        sqlParametersTaxIdChk(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(strTaxId))
                        sqlParametersTaxIdChk(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim)
                        sqlParametersTaxIdChk(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(row("LASTNAME"), 40).Trim)
                        sqlParametersTaxIdChk(3) = New SQLiteParameter("@FilerId", currRecipientVm.ParentFilerVm.Id)
                        Dim ds1 As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlParametersTaxIdChk)

                        If ds1.Tables(0).Rows.Count > 0 Then
                            Dim sqlParametersFullNameChk(2) As SQLiteParameter
                            sqlParametersFullNameChk(0) = New SQLiteParameter("@RecipientEntityId", ds1.Tables(0).Rows(0)(0))
                            sqlParametersFullNameChk(1) = New SQLiteParameter("@FullName", recipientKey)
                            ' UpdateRecipient is run as a dataset query with the entity id and the
                            ' new full name; the first cell it returns is taken as the recipient
                            ' id.
                            Dim ds3 As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, sqlParametersFullNameChk)
                            DtImportedExcel(rowIndex)("Error") = ds3.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = ds3.Tables(0).Rows(0)(0)
                            currRecipientVm.BusinessEntityId = ds1.Tables(0).Rows(0)(0)
                            ds1.Tables(0).Dispose()
                            ds3.Tables(0).Dispose()
                        End If
                        ' Update is called whether or not the second lookup matched; without a
                        ' match the VM keeps the ids set by its constructor and Error keeps "1".
                        resultDictionary = currRecipientVm.Update()
                    End If
                    MyMsg.FlushMemory()
                End If
                ' Advances for every row, including rows passed by, so the index always names the
                ' row the loop is on.
                rowIndex += 1
            Next
            Using dbContext As New TaxSoftwareDBModelContainer()
                dbContext.SaveChanges()
            End Using
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        ' Callers must handle Nothing, which comes back both when no row was handled and when the
        ' last Update returned an empty dictionary.
        If resultDictionary.Count > 0 Then
            Return resultDictionary
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as Modify, row for row: the same filter, the same two lookups, Error
    ''' set to the recipient id, and only the last Update result returned.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim resultDictionary As New Dictionary(Of String, String)
        Dim strProvince As String
        Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo
        Try
            Dim rowIndex As Integer = 0
            For Each row In DtImportedExcel.Rows
                Dim strTaxId As String
                Dim currRecipientVm As RecipientVm
                Dim recipientKey As String
                ' Like Modify, only rows with status "1" that finished validation are handled.
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    strTaxId = StringUtil.GetLeft(row("TIN"), 11).Trim
                    currRecipientVm = New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
                    With currRecipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(row("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(row("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 10).Trim
                        Else
                            strProvince = StringUtil.GetLeft(row("Province"), 25).ToLower.Trim()
                            ' Non-US provinces are title-cased and passed to GetProvince with the
                            ' upper-cased country code.
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(row("CountryCode"), 2).ToUpper, myTI.ToTitleCase(strProvince))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 15).Trim
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(row("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 3).Trim

                        recipientKey = strTaxId + " " + StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(row("LASTNAME"), 40).Trim
                        .Description = recipientKey.Trim()
                    End With
                    ' The key is trimmed again; its inner spacing is the same as in
                    ' DeleteExcelErrorData.
                    recipientKey = recipientKey.Trim()

                    Dim sqlParameters(2) As SQLiteParameter
                    sqlParameters(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters(1) = New SQLiteParameter("@Number", recipientKey)
                    Dim ds = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParameters)
                    Dim dt As DataTable = ds.Tables(0)
                    ' When found, the recipient id replaces the status in Error, and both ids go
                    ' onto the VM before Update.
                    If dt.Rows.Count > 0 Then
                        DtImportedExcel(rowIndex)("Error") = ds.Tables(0).Rows(0)(0)
                        currRecipientVm.Id = dt.Rows(0)(0)
                        currRecipientVm.BusinessEntityId = dt.Rows(0)(1)
                        resultDictionary = currRecipientVm.Update()
                        dt.Dispose()
                    Else
                        Dim sqlParametersTaxIdChk(5) As SQLiteParameter
                        sqlParametersTaxIdChk(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(strTaxId))
                        sqlParametersTaxIdChk(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 40).Trim)
                        sqlParametersTaxIdChk(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(row("LASTNAME"), 40).Trim)
                        sqlParametersTaxIdChk(3) = New SQLiteParameter("@FilerId", currRecipientVm.ParentFilerVm.Id)
                        Dim ds1 As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlParametersTaxIdChk)
                        If ds1.Tables(0).Rows.Count > 0 Then
                            Dim sqlParametersFullNameChk(2) As SQLiteParameter
                            sqlParametersFullNameChk(0) = New SQLiteParameter("@RecipientEntityId", ds1.Tables(0).Rows(0)(0))
                            sqlParametersFullNameChk(1) = New SQLiteParameter("@FullName", recipientKey)
                            Dim ds3 As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, sqlParametersFullNameChk)
                            DtImportedExcel(rowIndex)("Error") = ds3.Tables(0).Rows(0)(0)
                            currRecipientVm.Id = ds3.Tables(0).Rows(0)(0)
                            currRecipientVm.BusinessEntityId = ds1.Tables(0).Rows(0)(0)
                            ds1.Tables(0).Dispose()
                            ds3.Tables(0).Dispose()
                        End If
                        ' Reached with or without a match from the tax id lookup.
                        resultDictionary = currRecipientVm.Update()
                    End If
                    MyMsg.FlushMemory()
                End If
                rowIndex += 1
            Next
            Using dbContext As New TaxSoftwareDBModelContainer()
                dbContext.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If resultDictionary.Count > 0 Then
            Return resultDictionary
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Writes the stored recipient id into Error for each row whose key is found under FilerId;
    ''' rows without a match keep their Error value. Unlike DeleteExcelErrorData, each part is
    ''' trimmed before joining, so cells with spaces at the ends still give a key such as "T Ann
    ''' Lee".
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim strTaxId As String
        Dim strFirstName As String
        Dim strLastName As String
        Try
            For iLoop As Integer = 0 To (DtImportedExcel.Rows.Count - 1)
                strTaxId = DtImportedExcel.Rows(iLoop).Item("TIN").ToString.Trim
                strFirstName = DtImportedExcel.Rows(iLoop).Item("FIRSTNAME").ToString.Trim
                strLastName = DtImportedExcel.Rows(iLoop).Item("LASTNAME").ToString.Trim
                Dim recipientKey = strTaxId + " " + strFirstName + " " + strLastName
                recipientKey = recipientKey.Trim()

                Dim sqlParameters(2) As SQLiteParameter
                sqlParameters(0) = New SQLiteParameter("@FilerId", FilerId)
                sqlParameters(1) = New SQLiteParameter("@Number", recipientKey)
                Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParameters).Tables(0)
                If dt.Rows.Count > 0 Then
                    DtImportedExcel.Rows(iLoop).Item("Error") = dt.Rows(0)(0)
                    dt.Dispose()
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one Form 3921 record per validated row, using the recipient id that an earlier step
    ''' left in Error. An exception ends the loop for the remaining rows; rows inserted before it
    ''' are not undone here. The function always returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows
                Dim RecipientId As Integer
                ' A row whose validation did not finish has no ClientId "1", so Modify and
                ' Update passed it by and its Error still holds the status "1" or "2", not a
                ' recipient id: it gets no form.
                If row("ClientId").ToString <> "1" Then Continue For
                ' The text in Error is converted to an Integer; a non-numeric value throws and
                ' stops the loop through the catch.
                RecipientId = Trim(row("Error").ToString)
                '' '[RecipientId], [Box1],[Box2],[Box3],[Box4],[Box5],[Box6_1],[Box6_2],[Box6_3],[Box6_4]

                Dim clientId As String

                ' Takes the ClientId of the recipient's most recent form, the highest Id, to
                ' number the new one.
                Dim taxform As String = (From form In Context.IrsFormData3921
                                         Where form.RecipientId = RecipientId
                                         Order By form.Id Descending
                                         Select formClientId = form.ClientId).Take(1).FirstOrDefault()
                ' A recipient with no earlier form gets ClientId 1; one whose latest form has
                ' ClientId "3" gets 4.
                If String.IsNullOrWhiteSpace(taxform) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(taxform) + 1
                End If

                Dim sqlParameters(22) As SQLiteParameter
                sqlParameters(0) = New SQLiteParameter("@IsEFIle", 0)
                sqlParameters(1) = New SQLiteParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                ' Box 1 and Box 2 go through GetDateTimeStr, as ValidateFields did, so the stored
                ' dates match the validated ones.
                sqlParameters(2) = New SQLiteParameter("@Dategranted", BaseExcelImport.GetDateTimeStr(row("BOX1").ToString))
                sqlParameters(3) = New SQLiteParameter("@DateExercised", BaseExcelImport.GetDateTimeStr(row("BOX2").ToString))
                ' Amounts are cut to the 16 characters ValidateFields checks. Shares are cut
                ' to 8 here, while ValidateFields checks up to 9, so validation sees a longer
                ' text than the one stored.
                sqlParameters(4) = New SQLiteParameter("@AmtExercisePrice", CheckImportAmt(StringUtil.GetLeft(row("BOX3"), 16)))
                sqlParameters(5) = New SQLiteParameter("@AmtFairMarket", CheckImportAmt(StringUtil.GetLeft(row("BOX4"), 16)))
                sqlParameters(6) = New SQLiteParameter("@NumberOfShares", StringUtil.GetLeft(row("BOX5"), 8).Trim)
                sqlParameters(7) = New SQLiteParameter("@PropertyDesc1", StringUtil.GetLeft(row("BOX6_1"), 39).Trim)
                sqlParameters(8) = New SQLiteParameter("@PropertyDesc2", StringUtil.GetLeft(row("BOX6_2"), 39).Trim)
                sqlParameters(9) = New SQLiteParameter("@PropertyDesc3", StringUtil.GetLeft(row("BOX6_3"), 39).Trim)
                sqlParameters(10) = New SQLiteParameter("@PropertyDesc4", StringUtil.GetLeft(row("BOX6_4"), 39).Trim)
                ' These fixed values match the ones ValidateExcelData wrote into the table:
                ' finished, not void, not printed, not corrected, not e-filed, for the software's
                ' tax year.
                sqlParameters(12) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                sqlParameters(13) = New SQLiteParameter("@IsFinished", 1)
                sqlParameters(14) = New SQLiteParameter("@ClientId", clientId)
                sqlParameters(15) = New SQLiteParameter("@IsVoid", 0)
                sqlParameters(16) = New SQLiteParameter("@IsPrinted", 0)
                sqlParameters(17) = New SQLiteParameter("@IsCorrected", 0)
                ' The account number was already upper-cased and reduced by ValidateExcelData;
                ' here it is cut to 20 characters.
                sqlParameters(18) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20).Trim)
                sqlParameters(19) = New SQLiteParameter("@FilerId", FilerId)
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm3921, sqlParameters)
                MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a RecipientVm and an IrsForm3921Vm from one row and returns
    ''' Validator3921.ValidImport's dictionary, whose keys ValidateExcelData splits into column
    ''' names. Recipient fields are only trimmed, not cut to length as Modify does, so the validator
    ''' sees the full cell text.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim myRecipient As New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        Dim strProvince As String
        Dim myTI As TextInfo = New CultureInfo("en-US", False).TextInfo
        myRecipient.TaxId = drImportedExcel("TIN").ToString.Trim
        myRecipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString.Trim
        myRecipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString.Trim
        myRecipient.PersonNameLast = drImportedExcel("LASTNAME").ToString.Trim
        myRecipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString.Trim
        ' A fresh AddressInfo is set before any address field is written.
        myRecipient.EntityAddress = New AddressInfo()
        myRecipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString.Trim
        myRecipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString.Trim
        myRecipient.EntityAddress.City = drImportedExcel("CITY").ToString.Trim
        myRecipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim
        myRecipient.Phone.Number = drImportedExcel("PHONE").ToString.Trim
        ' The country was already replaced by ValidateExcelData, so this test sees "US", a known
        ' code or "UN".
        If UCase(myRecipient.EntityAddress.CountryCode) = "US" Then
            myRecipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim
            myRecipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim
        Else
            strProvince = drImportedExcel("PROVINCE").ToString.ToLower.Trim()
            ' The province is lower-cased and title-cased as in Modify but is not passed through
            ' GetProvince.
            myRecipient.EntityAddress.StateOrProvince = myTI.ToTitleCase(strProvince)
            myRecipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim
        End If

        Dim m_Form3921VM As New IrsForm3921Vm(myRecipient)
        ' The same conversions and lengths used when the form is stored, apart from the share
        ' count noted in UpdateTaxForm.
        m_Form3921VM.Dategranted = GetDateTimeStr(drImportedExcel("BOX1").ToString)
        m_Form3921VM.DateExercised = GetDateTimeStr(drImportedExcel("BOX2").ToString)
        m_Form3921VM.AmtExercisePrice = StringUtil.GetLeft(drImportedExcel("BOX3"), 16)
        m_Form3921VM.AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX4"), 16)
        m_Form3921VM.NumberOfShares = StringUtil.GetLeft(drImportedExcel("BOX5"), 9).Trim
        m_Form3921VM.PropertyDesc1 = StringUtil.GetLeft(drImportedExcel("BOX6_1"), 39).Trim
        m_Form3921VM.PropertyDesc2 = StringUtil.GetLeft(drImportedExcel("BOX6_2"), 39).Trim
        m_Form3921VM.PropertyDesc3 = StringUtil.GetLeft(drImportedExcel("BOX6_3"), 39).Trim
        m_Form3921VM.PropertyDesc4 = StringUtil.GetLeft(drImportedExcel("BOX6_4"), 39).Trim

        MyMsg.FlushMemory()
        Dim validator = New Validator3921()
        Return validator.ValidImport(m_Form3921VM)
    End Function

End Class
