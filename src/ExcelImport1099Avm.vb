' Imports 1099-A rows for one filer from an Excel workbook, validates them, reports the failures,
' and saves recipients and forms through stored procedures and the data context. GetExcelData
' copies the workbook into a Temp folder and checks its Title property for the tax year. It then
' reads the worksheet range into the shared DtImportedExcel table and prepares the working columns
' and the DtError layout. The Error column of that table carries each row's state from step to
' step: messages starting with "Error |" after validation, then "1" or "2" after
' DeleteExcelErrorData, then a recipient Id from Modify, Update or PrepareData, which
' UpdateTaxForm parses to attach the form. GetImportErrorData must copy the failing rows into
' DtError before DeleteExcelErrorData drops them, and SaveToErrorExcel then stores DtError in the
' ErrorExcels set.
Imports System.Data.OleDb

Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class ExcelImport1099Avm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Handed to each RecipientVM this class builds during validation and saving.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' Takes an Object and casts it with CType, so a value that is not an MdiHostVM throws
    ''' InvalidCastException when assigned.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property
    ''' <summary>
    ''' Sheet name used in the OLE DB select, in the template error message, and as the FileType
    ''' stamped on every imported row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099A"

    ''' <summary>
    ''' Counts only the header row. With HDR=YES that row becomes the column names, so the read
    ''' range ends CountOfRecordsRequested + 1 rows down and RemoveImportInstructionRows removes
    ''' nothing.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 1
    Protected Property FirstRow As String = "A1:W1"
    Protected Property StartCell As String = "A1"
    ''' <summary>
    ''' Rebuilt on each GetExcelData call from the column letter Z plus the last row number to read.
    ''' </summary>
    Protected Property EndCell As String

    Public Shared Property Message As String


    Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    Protected Overrides Sub SetSettings()
    End Sub
    ''' <summary>
    ''' Returns an empty string on success and a user-facing message otherwise. On success,
    ''' excelDataTable receives what DeleteExtraNum makes of the loaded table, while DtImportedExcel
    ''' stays the table that every later step works on.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim titleRange As String
            Dim tempDirectoryPath As String = "Temp"
            ' The copy is read instead of the user's file. The Temp folder must already exist, and
            ' a failed copy is not an OleDbException, so it leaves this method as an exception
            ' rather than a message.
            Dim tempDirectory = My.Application.Info.DirectoryPath + "\" + tempDirectoryPath + "\"
            FileCopy(excelFileLocation, tempDirectory + "excel.xlsx")
            tempDirectory = tempDirectory + "excel.xlsx"
            Dim mypackage As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

            ' The file is opened read-only, only to read the package Title. A file that OpenXml
            ' cannot open returns the "not a correct file" message.
            Try
                'Open the Excel file
                mypackage = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(tempDirectory, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            'Get the title of the Excel file
            titleRange = mypackage.PackageProperties.Title

            'Close the Excel package, and open it again after loading the title
            If titleRange Is Nothing Then
                mypackage.Close()
                Return "Please get the template and try again."
            End If

            mypackage.Close()
            ' The template is recognized only by its document Title property containing
            ' the software tax year; the sheet contents are not checked here.
            If titleRange.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                EndCell = "Z"
            Else
                Return "Please get the template and try again."
            End If

            ' With 50 records requested, EndCell becomes Z51, so the query reads A1:Z51: row 1 as
            ' headers and rows 2 to 51 as data.
            EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)
            ' HDR=YES turns the first row of the range into column names such as TIN, FIRSTNAME
            ' and BOX1. Every later method indexes cells by those names.
            Dim excelConnection As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", tempDirectory))

            ' This is checked after EndCell is built. With 0, the range would be A1:Z1, which is
            ' the header row alone.
            If CountOfRecordsRequested = 0 Then
                Return "Please enter the total number of records that you want to import."
            End If
            ' For the 1099A sheet and Z51, this gives SELECT * FROM [1099A$A1:Z51]. The $ after
            ' the sheet name is how the ACE provider addresses a range inside a worksheet.
            Dim selectExcelString As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
            Dim excel_oleDB_PortfolioAdapter As OleDbDataAdapter
            Try
                excel_oleDB_PortfolioAdapter = New OleDbDataAdapter(selectExcelString, excelConnection)

                ' Clear drops earlier rows but keeps the columns. Working columns added by an
                ' earlier import therefore stay, and CreateImportDataTableFields skips adding them
                ' again.
                DtImportedExcel.Clear()
                ' Fill opens and closes the connection by itself.
                excel_oleDB_PortfolioAdapter.Fill(DtImportedExcel)
            Catch ex As Exception
                Return "Please choose a " + NameOfExcelWorksheet + " template."
            End Try
            ' No rows means the range held nothing below the header row.
            If DtImportedExcel.Rows.Count = 0 Then
                Return "This Excel file is not a corrrect file."
            End If
            ' Order matters: the working columns must exist before ValidateExcelData writes Error
            ' and the fixed fields, and DtError needs its columns before GetImportErrorData fills
            ' it.
            RemoveImportInstructionRows()
            CreateImportDataTableFields()
            CreateImportDataErrors()
            excelDataTable = DeleteExtraNum(DtImportedExcel)

            ' Deletes the temporary copy once the data is held in memory.
            Kill(tempDirectory)
        Catch ex As OleDbException
            ' The code treats this one error code as the workbook still being open in another
            ' program. Any other OLE DB failure returns its own message.
            If (ex.ErrorCode = -2147467259) Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Returns CountryCode unchanged when lkupCountries has a row with that code, and an empty
    ''' string when it has none. In that case FirstOrDefault yields Nothing, ToString throws, and
    ''' the catch returns String.Empty. So a listed "CA" stays "CA", and an unlisted "XX" becomes
    ''' "".
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Dim Question = (From form In _Context.lkupCountries
                            Where form.Code = CountryCode
                            Select form.Name).FirstOrDefault().ToString()

            Return CountryCode

        Catch ex As Exception
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Deletes leading rows at indexes CountOfInstructionRows - 2 down to 0, counting down so each
    ''' RemoveAt leaves the lower indexes in place. The header row is already consumed by HDR=YES,
    ''' hence the - 2. With 3 instruction rows it removes rows 1 and 0; with the current 1, the loop
    ''' from -1 to 0 Step -1 never runs.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String

        ' Returns an error text instead of throwing, and GetExcelData does not read the return
        ' value.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        'remove the top rows except for those below the column headings
        For countOfInstructionsLeft As Integer = (CountOfInstructionRows - 2) To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(countOfInstructionsLeft)
        Next
        Return String.Empty

    End Function

    ''' <summary>
    ''' Appends the columns the later steps write: Error for validation messages and then the row
    ''' state, the fixed form flags, FilerId typed Integer, and FileType.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String

        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' Error stands in for the whole set, so a table that already went through this keeps its
        ' columns instead of throwing on a duplicate name.
        If DtImportedExcel.Columns.Contains("Error") = False Then
            'add a column to hold the formatted description of the error

            Dim myError As New DataColumn()
            myError.ColumnName = "Error"
            myError.DataType = GetType(String)
            DtImportedExcel.Columns.Add(myError)

            Dim myPackageId As New DataColumn()
            myPackageId.ColumnName = "ClientId"
            myPackageId.DataType = GetType(String)
            DtImportedExcel.Columns.Add(myPackageId)

            ' The column is named isVoid here, while ValidateExcelData writes IsVoid. DataTable
            ' column lookup ignores case when there is no exact match, so both names reach this
            ' column.
            Dim isVoid As New DataColumn()
            isVoid.ColumnName = "isVoid"
            isVoid.DataType = GetType(String)
            DtImportedExcel.Columns.Add(isVoid)

            Dim IsCorrected As New DataColumn()
            IsCorrected.ColumnName = "IsCorrected"
            IsCorrected.DataType = GetType(String)
            DtImportedExcel.Columns.Add(IsCorrected)

            Dim TaxYear As New DataColumn()
            TaxYear.ColumnName = "TaxYear"
            TaxYear.DataType = GetType(String)
            DtImportedExcel.Columns.Add(TaxYear)

            Dim IsPrinted As New DataColumn()
            IsPrinted.ColumnName = "IsPrinted"
            IsPrinted.DataType = GetType(String)
            DtImportedExcel.Columns.Add(IsPrinted)

            Dim IsEfile As New DataColumn()
            IsEfile.ColumnName = "IsEfile"
            IsEfile.DataType = GetType(String)
            DtImportedExcel.Columns.Add(IsEfile)

            Dim isFinished As New DataColumn()
            isFinished.ColumnName = "IsFinished"
            isFinished.DataType = GetType(String)
            DtImportedExcel.Columns.Add(isFinished)

            Dim filerID As New DataColumn()
            filerID.ColumnName = "FilerId"
            filerID.DataType = GetType(Integer)
            DtImportedExcel.Columns.Add(filerID)

            Dim fileType As New DataColumn()
            fileType.ColumnName = "FileType"
            fileType.DataType = GetType(String)
            DtImportedExcel.Columns.Add(fileType)
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds the layout of DtError, the error list that GetImportErrorData fills and
    ''' SaveToErrorExcel stores: FilerId, TIN, the name and address fields, FileType and Error.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' Adds the error-list columns once. GetImportErrorData clears the rows of earlier calls.
        If DtError.Columns.Contains("Error") = False Then
            Dim filerID As New DataColumn()
            filerID.ColumnName = "FilerId"
            filerID.DataType = GetType(String)
            DtError.Columns.Add(filerID)

            Dim myTin As New DataColumn()
            myTin.ColumnName = "TIN"
            myTin.DataType = GetType(String)
            DtError.Columns.Add(myTin)

            Dim firstName As New DataColumn()
            firstName.ColumnName = "FIRSTNAME"
            firstName.DataType = GetType(String)
            DtError.Columns.Add(firstName)

            Dim lastName As New DataColumn()
            lastName.ColumnName = "LASTNAME"
            lastName.DataType = GetType(String)
            DtError.Columns.Add(lastName)

            Dim name2 As New DataColumn()
            name2.ColumnName = "NAME2"
            name2.DataType = GetType(String)
            DtError.Columns.Add(name2)

            Dim address1 As New DataColumn()
            address1.ColumnName = "ADDRESS1"
            address1.DataType = GetType(String)
            DtError.Columns.Add(address1)

            Dim address2 As New DataColumn()
            address2.ColumnName = "ADDRESS2"
            address2.DataType = GetType(String)
            DtError.Columns.Add(address2)

            Dim city As New DataColumn()
            city.ColumnName = "CITY"
            city.DataType = GetType(String)
            DtError.Columns.Add(city)

            Dim state As New DataColumn()
            state.ColumnName = "STATE"
            state.DataType = GetType(String)
            DtError.Columns.Add(state)

            Dim zip As New DataColumn()
            zip.ColumnName = "ZIP"
            zip.DataType = GetType(String)
            DtError.Columns.Add(zip)

            Dim myFile As New DataColumn()
            myFile.ColumnName = "FileType"
            myFile.DataType = GetType(String)
            DtError.Columns.Add(myFile)

            Dim myError As New DataColumn()
            myError.ColumnName = "Error"
            myError.DataType = GetType(String)
            DtError.Columns.Add(myError)
        End If

        Return String.Empty
    End Function


    Public Overrides Sub DeleteData()
        Try
            ' Populate the SqlParameter array
            Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
            ' Deletes every 1099-A form of the current filer. Any exception is passed on to
            ' the caller.
            params(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099A")
            params(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString,
                                    CommandType.StoredProcedure,
                                    "DeleteFormsByFiler",
                                    params)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Validates each imported row and writes its messages into Error, removes rows that have no
    ''' names and no errors, and stamps the fixed form fields on the rest. The outcome reaches the
    ''' caller through DtImportedExcel, not excelDataTable, and with no Return statement the
    ''' function yields Nothing.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside Try so the catch knows the index at which processing stopped.
        Dim row As Integer = 0
        Try

            Dim outputText As String

            For row = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared by all rows, so it is reset for each row and given the
                ' "Error |" prefix that GetImportErrorData tests for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                'Set default country code to US
                If DtImportedExcel.Rows(row)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(row)("COUNTRYCODE") = Me.GetCountry(DtImportedExcel.Rows(row)("COUNTRYCODE").ToString)
                End If
                ' BOX5 is upper-cased before ExcelUtil.BooleanCheck, and the result replaces the
                ' cell that ValidateFields and UpdateTaxForm read later.
                outputText = DtImportedExcel.Rows(row)("BOX5").ToString.ToUpper
                DtImportedExcel.Rows(row)("BOX5") = ExcelUtil.BooleanCheck(outputText)

                ' Each key carries, after its "|", a comma-separated list of column names. A
                ' message is recorded only if a listed column exists in DtImportedExcel, and it is
                ' appended once for each such column. One failing field with message m leaves
                ' Error as "Error |m|".
                Dim errorMessageList As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(row))
                For Each pair As KeyValuePair(Of String, String) In errorMessageList
                    'The DtImportedExcel has one more [Error] column than the validation result, so it need to create a column array for the foreach loop.
                    Dim columnList As String() = pair.Key.Split("|")(1).Split(",")
                    For Each column As String In columnList
                        If DtImportedExcel.Columns.Contains(column) Then
                            StrValidationResult = pair.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The cell is rewritten with the full accumulated text each time, so
                            ' it ends up holding every message recorded for the row.
                            DtImportedExcel.Rows(row)("Error") = StrErrorResult
                        End If
                    Next
                Next

                'Skip Error Blank rows here

                If DtImportedExcel.Rows(row)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("NAME2").ToString = String.Empty AndAlso DtImportedExcel.Rows(row)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(row)("Error") = "Blank"
                    DtImportedExcel.Rows(row)("TIN") = "Blank"
                    DtImportedExcel.Rows(row)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(row)("NAME2") = "Name_Missing"
                End If

            Next

            Threading.Thread.Sleep(100)

            'Skip Error Blank rows here
            For row = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(row)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(row)
                End If
            Next


            ' ClientId "1" is what Modify and Update filter on, and FilerId and FileType are
            ' copied into DtError. UpdateTaxForm sends its own constant flags and SoftwareTaxYear
            ' rather than these cells.
            For row = 0 To DtImportedExcel.Rows.Count - 1

                'Hard code the required missing fields

                DtImportedExcel.Rows(row)("IsVoid") = "False"
                DtImportedExcel.Rows(row)("IsCorrected") = "False"
                DtImportedExcel.Rows(row)("TaxYear") = "2017"
                DtImportedExcel.Rows(row)("IsPrinted") = "False"
                DtImportedExcel.Rows(row)("ClientId") = "1"
                DtImportedExcel.Rows(row)("IsEfile") = "False"
                DtImportedExcel.Rows(row)("IsFinished") = "True"
                DtImportedExcel.Rows(row)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(row)("FileType") = NameOfExcelWorksheet

            Next

            'Sort the DtImportedExcel
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Threading.Thread.Sleep(100)

            Threading.Thread.Sleep(100)



        Catch ex As Exception
            ' The message box shows the exception text. At this point, row is the index reached in
            ' whichever of the three loops was running.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbApplicationModal, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = row To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds DtError from the rows whose Error starts with "Error", and gives the caller the
    ''' same table object through excelErrorTable. Run it after ValidateExcelData and before
    ''' DeleteExcelErrorData, which removes these rows and sets the rest to "1". A value shorter
    ''' than five characters makes Substring throw, and the catch reports it.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim sMsg As String
            Dim row As DataRow
            row = DtError.NewRow

            For rowVariable = 0 To DtImportedExcel.Rows.Count - 1
                'Can not use the DataTable.select because the error column has maximum 256 length
                sMsg = String.Empty
                sMsg = DtImportedExcel.Rows(rowVariable)("Error").ToString
                ' An empty Error means the row passed validation. A value such as "Error |m|"
                ' passes the five-character test below.
                If sMsg.Length > 0 Then
                    If sMsg.Substring(0, 5) = "Error" Then
                        row = DtError.NewRow
                        row("FilerId") = DtImportedExcel.Rows(rowVariable)("FilerId")
                        row("TIN") = DtImportedExcel.Rows(rowVariable)("TIN").ToString
                        row("FIRSTNAME") = DtImportedExcel.Rows(rowVariable)("FIRSTNAME").ToString
                        row("LASTNAME") = DtImportedExcel.Rows(rowVariable)("LASTNAME").ToString
                        row("NAME2") = DtImportedExcel.Rows(rowVariable)("NAME2").ToString
                        row("ADDRESS1") = DtImportedExcel.Rows(rowVariable)("ADDRESS1").ToString
                        row("ADDRESS2") = DtImportedExcel.Rows(rowVariable)("ADDRESS2").ToString
                        row("CITY") = DtImportedExcel.Rows(rowVariable)("CITY").ToString
                        row("STATE") = DtImportedExcel.Rows(rowVariable)("STATE").ToString
                        row("ZIP") = DtImportedExcel.Rows(rowVariable)("ZIP").ToString
                        row("FileType") = DtImportedExcel.Rows(rowVariable)("FileType").ToString
                        row("Error") = DtImportedExcel.Rows(rowVariable)("Error").ToString
                        DtError.Rows.Add(row)
                    End If
                End If
            Next

            ' excelErrorTable now refers to DtError itself, so later changes to DtError also
            ' appear in the caller's table.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)

        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbApplicationModal, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row with any Error text, marks the survivors "1", and changes the mark to "2"
    ''' where a recipient with the same description already exists for the filer. Modify and Update
    ''' act only on "1" rows, and PrepareData later replaces every mark with a recipient Id.
    ''' Failures show a message box, and the function yields Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Counting down keeps the indexes of rows not yet checked stable.
        For rowVariable = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(rowVariable)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(rowVariable)
            End If
        Next

        For rowVariable = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(rowVariable)("Error") = "1"
        Next

        Dim TaxId As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim name2 As String = String.Empty
        Dim Description As String = String.Empty
        Try

            For rowVariable = 0 To DtImportedExcel.Rows.Count - 1
                TaxId = DtImportedExcel.Rows(rowVariable)("TIN").ToString
                firstName = DtImportedExcel.Rows(rowVariable)("FIRSTNAME").ToString
                lastName = DtImportedExcel.Rows(rowVariable)("LASTNAME").ToString
                name2 = DtImportedExcel.Rows(rowVariable)("NAME2").ToString
                ' TIN 111, FIRSTNAME Ann, LASTNAME Lee and an empty NAME2 give "111 Ann Lee ",
                ' which is trimmed to "111 Ann Lee". An empty FIRSTNAME leaves a double space
                ' inside: "111  Lee". The TIN is used as typed here, while PrepareData encrypts it
                ' first.
                Description = TaxId + " " + firstName + " " + lastName + " " + name2
                Description = Description.Trim

                ' Populate the SqlParameter array
                Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                params(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                params(1) = New SqlClient.SqlParameter("@Number", Description)

                If DBUtils.ExecuteDataset(DBConnString,
                                          CommandType.StoredProcedure,
                                          "GetRecipientIdByFilerAndNo",
                                          params).Tables(0).Rows.Count > 0 Then

                    ' Rows found here keep "2" and are skipped by the "1" filter in Modify and
                    ' Update.
                    DtImportedExcel.Rows(rowVariable)("Error") = "2"

                End If


            Next
        Catch ex As Exception
            ' A failure ends the loop, and the rows after it keep the "1" mark.
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces the filer's stored error list with the current contents of DtError. The delete and
    ''' its SaveChanges run outside Try, so a failure there reaches the caller. A failure while
    ''' adding shows a message box and leaves the records saved before it.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange((From x In _Context.ErrorExcels
                                         Where x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()

        Try
            Dim errorExcel As ErrorExcel

            Dim count As Integer = 0
            ' Walks DtError from its last row, so RecordCountPerFiler 1 goes to the last error
            ' row. With three errors, rows 2, 1 and 0 get 1, 2 and 3.
            For rowVariable = DtError.Rows.Count - 1 To 0 Step -1
                count = count + 1

                errorExcel = New ErrorExcel
                errorExcel.FilerId = CurrFilerVm.Id.ToString
                errorExcel.RecordCountPerFiler = count
                errorExcel.TaxId = DtError.Rows(rowVariable)("TIN").ToString
                errorExcel.FirstName = DtError.Rows(rowVariable)("FIRSTNAME").ToString
                errorExcel.LastName = DtError.Rows(rowVariable)("LASTNAME").ToString
                errorExcel.Address1 = DtError.Rows(rowVariable)("ADDRESS1").ToString
                errorExcel.Address2 = DtError.Rows(rowVariable)("ADDRESS2").ToString
                errorExcel.CompanyName = DtError.Rows(rowVariable)("NAME2").ToString
                errorExcel.City = DtError.Rows(rowVariable)("CITY").ToString
                errorExcel.State = DtError.Rows(rowVariable)("STATE").ToString
                errorExcel.Zip = DtError.Rows(rowVariable)("ZIP").ToString
                errorExcel.FileType = DtError.Rows(rowVariable)("FileType").ToString
                errorExcel.ValidationError = DtError.Rows(rowVariable)("Error").ToString

                _Context.ErrorExcels.Add(errorExcel)

                ' After Add, the tracker reports a pending change, so each record is saved on its
                ' own.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If


            Next

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' For each row marked "1" with ClientId "1", fills a RecipientVM from the row and saves it. It
    ''' saves either over an existing recipient found by filer and key, or over the recipient that
    ''' UpdateRecipient returns for an entity found by tax Id. The recipient Id obtained is written
    ''' into Error for UpdateTaxForm.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errorMessageDict As New Dictionary(Of String, String)
        Dim myError As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Try

            Dim taxId As String = String.Empty
            Dim recKey As String = String.Empty
            Dim count As Integer = 0
            ' row is typed Object here, so the cell reads and the "1" comparisons below are late
            ' bound.
            For Each row In DtImportedExcel.Rows
                Dim split As String() = row.ToString.Split("|")
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    count = 0
                    'update recipient
                    taxId = StringUtil.GetLeft(row("TIN"), 11)

                    Dim tRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With tRecipient
                        .EntityName2 = StringUtil.GetLeft(row("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)

                        ' Only a US code uses STATE and ZIP. Any other code, including the empty
                        ' one GetCountry gives for an unknown code, uses PROVINCE and POSTALCODE.
                        If StringUtil.GetLeft(row("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(row("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(row("POSTALCODE"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(row("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(row("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 4)

                        ' recKey has the same form as the description DeleteExcelErrorData
                        ' searches for, for example "111 Ann Lee" after the Trim below.
                        ' Description keeps the untrimmed text.
                        recKey = taxId & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)
                        .Description = taxId & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)
                    End With
                    recKey = recKey.Trim
                    Dim paramsExist As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    paramsExist(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    paramsExist(1) = New SqlClient.SqlParameter("@Number", recKey)
                    Dim dtExist As DataTable = DBUtils.ExecuteDataset(DBConnString,
                                     CommandType.StoredProcedure,
                                     "GetRecipientIdByFilerAndNo",
                                     paramsExist).Tables(0)
                    ' A match returns the recipient Id in column 0 and its business entity Id in
                    ' column 1. Both go onto the view model, so Update saves over that recipient.
                    If (dtExist.Rows.Count > 0) Then

                        row("Error") = dtExist.Rows(0)(0)
                        tRecipient.Id = dtExist.Rows(0)(0)
                        tRecipient.BusinessEntityId = dtExist.Rows(0)(1)

                        tRecipient.Update()
                    Else

                        ' Populate the SqlParameter array
                        Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(5) {}
                        ' The TIN is encrypted before it is matched by tax Id and names.
                        params(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        params(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                        params(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LASTNAME"), 41))
                        params(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("NAME2"), 41))
                        params(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim ds As DataSet
                        ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", params)
                        ' On a match, UpdateRecipient receives the entity Id and the key as
                        ' FullName, and returns the recipient Id in its first cell.
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim paramsInsert As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                            paramsInsert(0) = New SqlClient.SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            paramsInsert(1) = New SqlClient.SqlParameter("@FullName", recKey)

                            Dim dsRecipient As DataSet
                            dsRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramsInsert)
                            row("Error") = dsRecipient.Tables(0).Rows(0)(0)
                            tRecipient.Id = dsRecipient.Tables(0).Rows(0)(0)
                            tRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)

                        End If
                        ' This runs even when no entity was found. In that case the view model
                        ' keeps its existing Id, and Error stays "1".
                        tRecipient.Update()


                    End If


                    count = count + 1

                End If
            Next
            ' Commits whatever the shared context is tracking once the loop ends.
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' A failure ends the loop. Rows handled before it keep their saved recipients and the
            ' Ids in Error.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbApplicationModal, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If myError.Count > 0 Then
            Return myError
        End If
    End Function

    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errorMessageDict As New Dictionary(Of String, String)
        Dim myError As Dictionary(Of String, String) = New Dictionary(Of String, String)()
        Try

            Dim taxId As String = String.Empty
            Dim recKey As String = String.Empty
            Dim count As Integer = 0
            For Each row In DtImportedExcel.Rows
                Dim split As String() = row.ToString.Split("|")
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then
                    count = 0
                    'update recipient
                    taxId = StringUtil.GetLeft(row("TIN"), 11)

                    Dim tRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With tRecipient
                        .EntityName2 = StringUtil.GetLeft(row("NAME2"), 41)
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
                        .TaxId = StringUtil.GetLeft(row("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(row("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(row("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(row("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(row("SUFFIX"), 4)

                        recKey = taxId & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41) & " " & StringUtil.GetLeft(row("NAME2"), 41)
                        .Description = recKey
                    End With
                    Dim paramsExist As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    paramsExist(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    ' Because the key is untrimmed, it can differ from the trimmed description
                    ' that DeleteExcelErrorData and Modify use for the same row.
                    paramsExist(1) = New SqlClient.SqlParameter("@Number", recKey)
                    Dim dsExist As DataSet
                    dsExist = DBUtils.ExecuteDataset(DBConnString,
                                     CommandType.StoredProcedure,
                                     "GetRecipientIdByFilerAndNo",
                                     paramsExist)
                    Dim dtExist As DataTable = dsExist.Tables(0)
                    If (dtExist.Rows.Count > 0) Then

                        row("Error") = dsExist.Tables(0).Rows(0)(0)
                        tRecipient.Id = dtExist.Rows(0)(0)
                        tRecipient.BusinessEntityId = dtExist.Rows(0)(1)

                        tRecipient.Update()
                    Else

                        ' Populate the SqlParameter array
                        Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(5) {}
                        params(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(taxId))
                        ' FirstName, LastName and Name2 reach the FIRSTNAME, LASTNAME and NAME2
                        ' columns because column lookup ignores case.
                        params(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(row("FirstName"), 41))
                        params(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        params(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(row("Name2"), 41))
                        params(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim ds As DataSet
                        ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", params)
                        If ds.Tables(0).Rows.Count > 0 Then
                            Dim paramsInsert As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                            paramsInsert(0) = New SqlClient.SqlParameter("@RecipientEntityId", ds.Tables(0).Rows(0)(0))
                            paramsInsert(1) = New SqlClient.SqlParameter("@FullName", recKey)

                            Dim dsRecipient As DataSet
                            dsRecipient = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramsInsert)
                            row("Error") = dsRecipient.Tables(0).Rows(0)(0)
                            tRecipient.Id = dsRecipient.Tables(0).Rows(0)(0)
                            tRecipient.BusinessEntityId = ds.Tables(0).Rows(0)(0)
                        End If
                        ' As in Modify, this runs whether or not an entity was found.
                        tRecipient.Update()


                    End If


                    count = count + 1

                End If
            Next
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbApplicationModal, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If myError.Count > 0 Then
            Return myError
        End If
    End Function

    ''' <summary>
    ''' Returns an empty string and saves nothing. Saving happens in Modify, Update and
    ''' UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    Public Overrides Sub PrepareData()
        Try

            Dim TaxId As String
            Dim firstName As String
            Dim lastName As String
            Dim name2 As String
            Dim Description As String

            ' Resolves the recipient Id for each remaining row by the key the recipient is
            ' stored under (encrypted TIN and names). Rows whose key is not found get 0, which
            ' UpdateTaxForm skips.
            For rowVariable = 0 To DtImportedExcel.Rows.Count - 1
                TaxId = DataEncryption.Encrypt(DtImportedExcel.Rows(rowVariable)("TIN").ToString)
                firstName = DtImportedExcel.Rows(rowVariable)("FIRSTNAME").ToString
                lastName = DtImportedExcel.Rows(rowVariable)("LASTNAME").ToString
                name2 = DtImportedExcel.Rows(rowVariable)("NAME2").ToString
                ' The key starts with the encrypted TIN, followed by the names, as in "<encrypted>
                ' Ann Lee". The Trim below removes the trailing space left by an empty NAME2.
                Description = TaxId + " " + firstName + " " + lastName + " " + name2

                Description = Description.Trim

                ' Populate the SqlParameter array
                Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                params(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                params(1) = New SqlClient.SqlParameter("@Number", Description)

                Dim dtRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString,
                                          CommandType.StoredProcedure,
                                          "GetRecipientIdByFilerAndNo",
                                          params).Tables(0)
                If dtRecipient.Rows.Count > 0 Then


                    ' Error takes the Id cell as returned. UpdateTaxForm reads it back through
                    ' ToString and Integer.Parse.
                    DtImportedExcel.Rows(rowVariable)("Error") = dtRecipient.Rows(0)(0)


                Else
                    DtImportedExcel.Rows(rowVariable)("Error") = "0"
                End If


            Next
        Catch ex As Exception
            ' A failure stops the loop, so later rows keep their earlier Error values.
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Saves one 1099-A form per row through SaveForm1099a, for the recipient whose Id Error holds.
    ''' The form's ClientId is the next number after the highest one already stored for that
    ''' recipient. Failures show a message box, and the function yields Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            Dim count As Integer = 0
            For Each row In DtImportedExcel.Rows
                ' Error must hold the recipient Id by now. Modify writes it for the rows it
                ' processes, and PrepareData for every row whose key is already stored, or 0,
                ' which is skipped, for a row whose key is not. A non-numeric value throws, and
                ' the catch stops the remaining rows, while forms saved before stay saved.
                Dim sequenceId As Integer = Integer.Parse(Trim(row("Error").ToString))
                If sequenceId = 0 Then Continue For
                ' Ordering by length first and then by value picks the numeric maximum of text
                ' ClientIds. Among "1", "2" and "10" it takes "10", where plain text order would
                ' take "2".
                Dim ClientId = (From form In _Context.IrsFormData1099A
                                Where form.RecipientId = sequenceId
                                Order By form.ClientId.Length Descending, form.ClientId Descending
                                Select formClientId = form.ClientId).Take(1).FirstOrDefault
                ' ClientId is a String from the query, so 1 becomes "1", and "10" parsed and
                ' incremented becomes "11".
                If String.IsNullOrWhiteSpace(ClientId) Then
                    ClientId = 1
                Else
                    ClientId = Integer.Parse(ClientId) + 1
                End If

                Dim split As String() = row.ToString.Split("|")
                Dim prms As SqlClient.SqlParameter() = New SqlClient.SqlParameter(19) {}
                prms(0) = New SqlClient.SqlParameter("@IsEFIle", "False")
                prms(1) = New SqlClient.SqlParameter("@RecipientId", Integer.Parse(Trim(row("Error").ToString)))

                ' The date goes through GetDateTimeStr, and amounts and descriptions through
                ' GetLeft with 14 and 39. ValidateFields checked the descriptions with 41.
                prms(2) = New SqlClient.SqlParameter("@AcquisitionDate", GetDateTimeStr(row("BOX1").ToString))
                prms(3) = New SqlClient.SqlParameter("@AmtBalance", StringUtil.GetLeft(row("BOX2"), 14))
                prms(4) = New SqlClient.SqlParameter("@AmtFairMarket", StringUtil.GetLeft(row("BOX4"), 14))
                ' An empty BOX5 is sent as "False".
                prms(5) = New SqlClient.SqlParameter("@IsLiabilities", StringUtil.GetLeft(If(UCase(row("BOX5").ToString) = "", "False", UCase(row("BOX5").ToString)), 5))
                prms(6) = New SqlClient.SqlParameter("@Desc1", StringUtil.GetLeft(row("BOX6_1"), 39))
                prms(7) = New SqlClient.SqlParameter("@Desc2", StringUtil.GetLeft(row("BOX6_2"), 39))
                prms(8) = New SqlClient.SqlParameter("@Desc3", StringUtil.GetLeft(row("BOX6_3"), 39))
                ' The tax year comes from SoftwareTaxYear, not from the TaxYear cell that
                ' ValidateExcelData wrote.
                prms(12) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
                prms(13) = New SqlClient.SqlParameter("@IsFinished", "True")
                prms(14) = New SqlClient.SqlParameter("@ClientId", ClientId)
                prms(15) = New SqlClient.SqlParameter("@IsVoid", "False")
                prms(16) = New SqlClient.SqlParameter("@IsPrinted", "False")
                prms(17) = New SqlClient.SqlParameter("@IsCorrected", "False")
                prms(18) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20))
                prms(19) = New SqlClient.SqlParameter("@IsEdit", "False")


                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099a", prms)

                count = count + 1

            Next

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.vbOKOnly + MyMsg.FlagType.vbInformation, MyMsg.DefaultButton.vbApplicationModal, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        End Try
    End Function


    ''' <summary>
    ''' Turns an Excel cell value into a date string. A number is read as an Excel serial date
    ''' through FromOADate, and Fix drops its time fraction. Text that does not parse is returned
    ''' unchanged, so the validator reports it, and an empty or blank cell gives an empty string.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrWhiteSpace(dtStr) Then
            If IsNumeric(dtStr) Then
                ' The "d" here formats the Integer, which FromOADate reads back as a number. The
                ' resulting DateTime becomes the String result through VB conversion, which writes
                ' a midnight value as a short date, so 43101.75 and 43101 give the same text.
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim dtDate As DateTime
                If DateTime.TryParse(dtStr, dtDate) Then
                    Return dtDate.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Maps one row onto a throwaway RecipientVM and IrsForm1099AVM and returns the messages from
    ''' Form1099AValidator.ValidImport. ValidateExcelData splits each key at "|" and reads the
    ''' column names after it, so a key without "|" throws there.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        'Validate Recipient
        Dim iRecipient = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        iRecipient.TaxId = drImportedExcel("TIN").ToString()
        iRecipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
        iRecipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
        iRecipient.PersonNameLast = drImportedExcel("LASTNAME").ToString()
        iRecipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
        iRecipient.EntityAddress = New AddressInfo()
        iRecipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
        iRecipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
        iRecipient.EntityAddress.City = drImportedExcel("CITY").ToString()
        iRecipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
        iRecipient.EntityName2 = drImportedExcel("NAME2").ToString()
        iRecipient.Phone.Number = drImportedExcel("PHONE").ToString()
        ' The same country rule as in Modify and Update: US reads STATE and ZIP, and every other
        ' value reads PROVINCE and POSTALCODE.
        If UCase(iRecipient.EntityAddress.CountryCode) = "US" Then
            iRecipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            iRecipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
        Else
            iRecipient.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            iRecipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        End If

        ' The date passes through GetDateTimeStr, so unparseable text reaches the validator as
        ' typed.
        Dim iForm = New IrsForm1099AVM(iRecipient) With {
          .AcquisitionDate = GetDateTimeStr(drImportedExcel("BOX1").ToString()),
          .AmtBalance = StringUtil.GetLeft(drImportedExcel("BOX2"), 14),
          .AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX4"), 14),
          .IsLiabilities = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX5").ToString) = "", "False", UCase(drImportedExcel("BOX5").ToString)), 5),
          .Desc1 = StringUtil.GetLeft(drImportedExcel("BOX6_1"), 41),
          .Desc2 = StringUtil.GetLeft(drImportedExcel("BOX6_2"), 41),
          .Desc3 = StringUtil.GetLeft(drImportedExcel("BOX6_3"), 41)
        }

        Dim validator As New Form1099AValidator

        Return validator.ValidImport(iForm)
    End Function

End Class
