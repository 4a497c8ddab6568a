' Imports a 1099-Q worksheet from a user's Excel workbook into the tax database, in stages that
' pass one DataTable, DtImportedExcel, between them. GetExcelData copies the workbook to a Temp
' folder, checks the package Title for the tax year and reads the "1099Q" sheet through the ACE
' OLE DB provider. ValidateExcelData then normalizes and checks each row, with ValidateFields
' comparing it against stored recipients and forms. The "Error" column also serves as a status
' cell: "Error |..." texts feed GetImportErrorData and SaveToErrorExcel, DeleteExcelErrorData
' keeps clean rows as "1" or "2", Modify or Update save recipients, and PrepareData writes a
' recipient id that UpdateTaxForm uses to save each form. Each stage reads the values the previous
' stage left in that cell.
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.OleDb
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.ComponentModel
Imports System.Data.Entity


Public Class ExcelImport1099Qvm
    Inherits _BaseExcelImport


    Private _vm As FilerVm
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            Me._vm = value
        End Set
    End Property
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' Typed Object, the value is converted to MdiHostVM on assignment, so a value of another type
    ''' fails here rather than where it is used. The stored host is passed to each RecipientVM built
    ''' in Modify, Update and ValidateFields.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)

            Me._currMdiHostVm = value
        End Set
    End Property
    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            Me._currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Set to "1099Q" by the constructor. It names the sheet in the OLE DB query, appears in the
    ''' wrong-template message and is written to each row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Number of rows above the data, the header row included. It pads the last row of the query
    ''' range and sets where RemoveImportInstructionRows starts removing.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property FirstRow As String
    ''' <summary>
    ''' Top-left of the range that is read. With HDR=YES, the first row of that range supplies the
    ''' column names.
    ''' </summary>
    Protected Property StartCell As String
    ''' <summary>
    ''' Built by GetExcelData as column Z followed by the last sheet row to read.
    ''' </summary>
    Protected Property EndCell As String
    Public Shared Property Message As String

    ''' <summary>
    ''' Fixes the settings for the 1099-Q sheet. The host view-model used by the recipient stages is
    ''' supplied later through SetVmMdiHost.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099Q"
        CountOfInstructionRows = 1
        FirstRow = "A1:W1"
        StartCell = "A1"
    End Sub

    ''' <summary>
    ''' Empty override: all settings for this sheet are assigned in the constructor.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' Returns String.Empty on success and otherwise a message for the user. The prepared table
    ''' comes back through excelDataTable. Only OleDbException is caught at this level, so an
    ''' exception from the file copy reaches the caller.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As System.Data.DataTable) As String
        Try

            ' Prepare the excel file from the OLEDB driver as needed
            Dim sedFilesSubPathName As String = "Temp"
            ' Every import reuses the single path Temp\excel.xlsx under the application folder,
            ' and FileCopy overwrites it. All later reads go to this copy, not to the user's file.
            Dim sedFilesDirectoryLocation As String = My.Application.Info.DirectoryPath & "\" & sedFilesSubPathName & "\"
            Dim FileName As String = sedFilesDirectoryLocation & "excel.xlsx"

            'local file Name
            Dim localFile As String = sedFilesDirectoryLocation & "excel.xlsx"

            ' Copy the Import Excel file to a local file directory "Temp", the current working location the program will be processing it.
            FileCopy(excelFileLocation, localFile)
            localFile = sedFilesDirectoryLocation & "excel.xlsx"

            Dim objSDoc As SpreadsheetDocument
            Try
                ' Opened read-only just to read the package properties. If the file cannot be
                ' parsed as an OpenXML package, as with an older .xls workbook, the import ends
                ' with the not-correct-file message.
                objSDoc = SpreadsheetDocument.Open(localFile, False)

            Catch exObj As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            Dim packageTitle As String = objSDoc.PackageProperties.Title
            If packageTitle IsNot Nothing Then
                ' Closed before the OLE DB connection reads the same copy, so the package's file
                ' handle is released first.
                objSDoc.Close()
                ' Only workbooks whose package Title contains the software tax year are accepted. A
                ' workbook with no Title is rejected at the Else below.
                If packageTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' Example: 50 records requested with one instruction row gives "Z51". The
                    ' range A1:Z51 then covers the header in row 1 and data in rows 2 to 51.
                    EndCell = "Z"
                    EndCell &= CountOfRecordsRequested + CountOfInstructionRows


                    ' HDR=YES turns the first row of the range into column names. That is why
                    ' later code addresses cells by names such as TIN, FIRSTNAME and BOX1.
                    Dim connection As New OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", localFile))

                    ' Checked after EndCell is built but before any query. A count of zero would
                    ' otherwise request A1:Z1, which holds only the header.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' Produces, for example, SELECT * FROM [1099Q$A1:Z51], where the $ suffix
                    ' addresses the worksheet by name inside the workbook.
                    Dim fromExcel As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)

                    Try
                        ' Fill opens and closes the connection itself. A missing sheet or range
                        ' makes it throw, which is reported to the user as a wrong template.
                        Dim adapter As New OleDbDataAdapter(fromExcel, connection)

                        'clear old data
                        DtImportedExcel.Clear()
                        adapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try

                    ' Zero rows means the range held a header row but no data.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    ' Clean-up any Excel Instruction rows 
                    RemoveImportInstructionRows()

                    ' Fix up Excel column name
                    CreateImportDataTableFields()

                    ' Create Error fields
                    CreateImportDataErrors()

                    ' The caller receives the table DeleteExtraNum returns, built from
                    ' DtImportedExcel after the three in-place steps above.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                    'Cleanup the temporary file.
                    Kill(FileName)

                Else
                    ' The package has a Title, but it does not contain the tax year.
                    Return "Please get the template and try again."
                End If
            Else
                objSDoc.Close()
                Return "Please get the template and try again."
            End If

        Catch ex As OleDbException

            ' This provider error code is mapped to the close-file message. Any other OLE DB error
            ' returns its own text.
            If (ex.ErrorCode = -2147467259) Then
                Return "You must close the file before import."
            Else
                Return $"Error in {NameOf(GetExcelData)} : {ex.Message})"
            End If
        End Try
        ' Reached only when the import succeeded.
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns the code itself when lkupCountries holds it, so the result only confirms that the
    ''' code exists. With no match, FirstOrDefault yields Nothing, the ToString call throws, and the
    ''' Catch turns that into String.Empty.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Return _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Code).FirstOrDefault().ToString

        Catch
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' It's possible that the user might have entered instructions at the top of the excel worksheet, as an accommodation
    ''' we need to remove those instruction rows programatically so as not to make any changes to the user supplied file.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Function RemoveImportInstructionRows() As String
        ' CountOfInstructionRows is 1 here, so the guard fails only for a missing table or one
        ' with no rows.
        If (DtImportedExcel Is Nothing) OrElse ((DtImportedExcel.Rows.Count < CountOfInstructionRows)) Then
            Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
        End If

        'the integer is the count of the number of instruction rows that we need to eliminate
        For rowIndex As Integer = CountOfInstructionRows - 2 To 0 Step -1
            ' The loop runs from CountOfInstructionRows - 2 down to 0, because HDR=YES already
            ' used the first instruction row as column names. With the value 1 it runs from -1 to
            ' 0 with Step -1 and removes nothing. With 3 it would remove rows 1 and then 0, the
            ' two rows below the header; going downward keeps the lower index valid.
            DtImportedExcel.Rows.RemoveAt(rowIndex)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Appends the ten status columns that ValidateExcelData fills and the save stages read. Only
    ''' the Error column is tested, so the columns are added all together or not at all, and a sheet
    ''' that brings its own Error column gets none of the other nine. The later lookup of "IsVoid"
    ''' finds the "isVoid" column because DataTable column lookup falls back to a case-insensitive
    ''' match.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If

        ' If the Excel file does not already have a result field added then
        ' create it for derived classes to use for recording validation results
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
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds DtError with the twelve columns that GetImportErrorData copies into and
    ''' SaveToErrorExcel reads from. The null guard checks DtImportedExcel, while the Error-column
    ''' test on DtError stops repeated calls from adding the columns twice.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If

        ' If the Excel file does not already have a result field added then
        ' create it for derived classes to use for recording validation results
        If Not DtError.Columns.Contains("Error") Then

            DtError.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "TIN", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "NAME2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn With {.ColumnName = "CITY", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "STATE", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn With {.ColumnName = "ZIP", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes this filer's stored 1099-Q forms through the DeleteFormsByFiler procedure, naming
    ''' IrsFormData1099Q as the form table. Exceptions are rethrown unchanged, so the caller decides
    ''' whether the import continues.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            ' Delete Before Import.

            Dim param(2) As SqlParameter
            param(0) = New SqlParameter("@FormTable", "IrsFormData1099Q")

            param(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)


            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", param)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs three passes over DtImportedExcel: per-row normalization and validation, removal of
    ''' rows marked Blank, then stamping of the status columns. When a pass throws, the exception
    ''' text is returned.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

        Dim rowIndex As Integer = 0
        Try
            ' RowCount is fixed before the loop. This pass neither adds nor removes rows, so the
            ' bound stays correct.
            Dim RowCount As Integer = DtImportedExcel.Rows.Count - 1

            'loop data from data table
            Dim strCOuntryCode As String

            While rowIndex <= RowCount
                ' StrErrorResult is reused for each row and restarted with the "Error |" prefix
                ' that GetImportErrorData looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                If DtImportedExcel.Rows(rowIndex)("COUNTRYCODE").ToString() = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("COUNTRYCODE") = "US"
                Else
                    ' A blank country defaults to "US". Otherwise the cell is overwritten with the
                    ' looked-up code, or with an empty string for an unknown code.
                    DtImportedExcel.Rows(rowIndex)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(rowIndex)("COUNTRYCODE").ToString())
                End If


                ' strCOuntryCode is only a scratch variable here. Each Yes/No box value is
                ' upper-cased and replaced by the result of ExcelUtil.BooleanCheck, and
                ' ValidateFields and UpdateTaxForm later read these replaced values.
                strCOuntryCode = DtImportedExcel.Rows(rowIndex)("BOX4").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX4") = ExcelUtil.BooleanCheck(strCOuntryCode)

                strCOuntryCode = DtImportedExcel.Rows(rowIndex)("BOX5_PRIVATE").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX5_PRIVATE") = ExcelUtil.BooleanCheck(strCOuntryCode)

                strCOuntryCode = DtImportedExcel.Rows(rowIndex)("BOX5_STATE").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX5_STATE") = ExcelUtil.BooleanCheck(strCOuntryCode)

                strCOuntryCode = DtImportedExcel.Rows(rowIndex)("BOX5_COVERDELL").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX5_COVERDELL") = ExcelUtil.BooleanCheck(strCOuntryCode)

                strCOuntryCode = DtImportedExcel.Rows(rowIndex)("BOX6").ToString.ToUpper()
                DtImportedExcel.Rows(rowIndex)("BOX6") = ExcelUtil.BooleanCheck(strCOuntryCode)

                Dim strCurrent As String = String.Empty

                Dim countResult As Integer = 0
                ' The duplicate key joins the TIN and the first 41 characters of each name with
                ' spaces, then trims. For example, TIN 123 with names ANN and LEE and an empty
                ' NAME2 gives "123 ANN LEE".
                strCurrent = DtImportedExcel.Rows(rowIndex)("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(rowIndex)("NAME2").ToString(), 41)
                strCurrent = strCurrent.Trim()

                ' countResult counts the earlier rows that share this key, so three identical rows
                ' get 0, 1 and 2, and the first of them is never counted as a repeat. Each earlier
                ' key is rebuilt for every row, so this pass grows with the square of the row
                ' count.
                If (rowIndex > 0) Then
                    For previousIndex As Integer = 0 To rowIndex - 1
                        Dim strCompare As String = String.Empty
                        strCompare = DtImportedExcel.Rows(previousIndex)("TIN").ToString() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(previousIndex)("FIRSTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(previousIndex)("LASTNAME").ToString(), 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(previousIndex)("NAME2").ToString(), 41)
                        strCompare = strCompare.Trim()

                        If (strCurrent = strCompare) Then
                            countResult = countResult + 1
                        End If

                    Next
                End If
                ' ValidateFields returns one entry per failed rule. Each key holds, after its
                ' first '|', a comma-separated list of column names such as "R1|TIN,FIRSTNAME".
                ' The message is appended once for every listed column the table has, and the
                ' Error cell is rewritten with the growing text, ending as "Error |msg1|msg2|".
                Dim errors As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(rowIndex), countResult)
                For Each error1 In errors
                    Dim fieldList() As String
                    fieldList = error1.Key.Split("|")(1).Split(",")
                    For Each field In fieldList
                        If DtImportedExcel.Columns.Contains(field) Then
                            StrValidationResult = error1.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(rowIndex)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row with no first, last or company name and no validation error is treated as
                ' an empty sheet row. It is marked Blank with placeholder TIN and names, and the
                ' second pass deletes it. A nameless row that failed validation keeps its messages
                ' and goes to the error list.
                If DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString() = String.Empty AndAlso
                DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString() = String.Empty AndAlso
                DtImportedExcel.Rows(rowIndex)("NAME2").ToString() = String.Empty AndAlso DtImportedExcel.Rows(rowIndex)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("TIN") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(rowIndex)("NAME2") = "Name_Missing"
                End If

                rowIndex = rowIndex + 1
            End While

            Threading.Thread.Sleep(100)

            rowIndex = DtImportedExcel.Rows.Count - 1
            ' Walking from the end keeps the indexes of unvisited rows valid while RemoveAt shifts
            ' the later rows up.
            While rowIndex >= 0
                If (DtImportedExcel.Rows(rowIndex)("Error").ToString() = "Blank") Then
                    DtImportedExcel.Rows.RemoveAt(rowIndex)
                End If
                rowIndex = rowIndex - 1
            End While

            rowIndex = 0
            ' Every remaining row, valid or not, gets the same status values. ClientId "1" is the
            ' value Modify and Update select on, and FilerId ties the row to the current filer in
            ' the error table.
            While rowIndex <= DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(rowIndex)("IsVoid") = "False"
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = "False"
                DtImportedExcel.Rows(rowIndex)("TaxYear") = "2017"
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = "False"
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = "False"
                DtImportedExcel.Rows(rowIndex)("IsFinished") = "True"
                DtImportedExcel.Rows(rowIndex)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet

                rowIndex = rowIndex + 1
            End While

            ' DefaultView.Sort orders only views bound to the table. DtImportedExcel.Rows, which
            ' all later stages loop over, keep the sheet's order.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

            Threading.Thread.Sleep(100)


            Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = rowIndex To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds DtError from the rows whose Error text starts with "Error", the prefix
    ''' ValidateExcelData writes for failed rows, and returns it through excelErrorTable. Clear
    ''' drops rows from an earlier run. An exception is shown in a message box and the method still
    ''' returns String.Empty.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()

            Dim varError As String
            Dim drErrorInfo As DataRow
            drErrorInfo = DtError.NewRow()

            Dim ImportCount As Integer = DtImportedExcel.Rows.Count - 1
            Dim rowIndex As Integer = 0

            While rowIndex <= ImportCount
                varError = String.Empty

                varError = DtImportedExcel.Rows(rowIndex)("Error").ToString

                ' Substring(0, 5) needs at least five characters in any non-empty cell. A shorter
                ' value, such as the "1" or "2" that DeleteExcelErrorData writes, throws and ends
                ' the scan in the Catch.
                If varError.Length > 0 AndAlso varError.Substring(0, 5) = "Error" Then
                    drErrorInfo = DtError.NewRow()
                    drErrorInfo("FilerId") = DtImportedExcel.Rows(rowIndex)("FilerId")
                    drErrorInfo("TIN") = DtImportedExcel.Rows(rowIndex)("TIN").ToString
                    drErrorInfo("FIRSTNAME") = DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString
                    drErrorInfo("LASTNAME") = DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString
                    drErrorInfo("NAME2") = DtImportedExcel.Rows(rowIndex)("NAME2").ToString
                    drErrorInfo("ADDRESS1") = DtImportedExcel.Rows(rowIndex)("ADDRESS1").ToString
                    drErrorInfo("ADDRESS2") = DtImportedExcel.Rows(rowIndex)("ADDRESS2").ToString
                    drErrorInfo("CITY") = DtImportedExcel.Rows(rowIndex)("CITY").ToString
                    drErrorInfo("STATE") = DtImportedExcel.Rows(rowIndex)("STATE").ToString
                    drErrorInfo("ZIP") = DtImportedExcel.Rows(rowIndex)("ZIP").ToString

                    drErrorInfo("FileType") = DtImportedExcel.Rows(rowIndex)("FileType").ToString

                    drErrorInfo("Error") = DtImportedExcel.Rows(rowIndex)("Error").ToString
                    DtError.Rows.Add(drErrorInfo)
                End If

                rowIndex = rowIndex + 1
            End While

            ' The caller receives DtError itself, not a copy, so later changes to DtError show in
            ' the caller's table.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception

            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Narrows DtImportedExcel to rows that passed validation: each row with any Error text is
    ''' removed, and the survivors get "1". Survivors whose key already names a stored recipient of
    ''' this filer then become "2". Modify and Update act only on "1" rows, so this split decides
    ''' which rows go on to the recipient save.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim Rowid As Integer = DtImportedExcel.Rows.Count - 1
        Dim rowIndex As Integer = 0

        While Rowid >= 0
            If DtImportedExcel.Rows(Rowid)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(Rowid)
            End If
            Rowid = Rowid - 1
        End While
        rowIndex = 0
        While rowIndex <= DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(rowIndex)("Error") = "1"
            rowIndex = rowIndex + 1
        End While

        Dim varSSN As String = String.Empty
        Dim varFirstName As String = String.Empty
        Dim varLastName As String = String.Empty
        Dim varNameAddress As String = String.Empty
        Dim varName2 As String = String.Empty
        Try
            For rowIndex = 0 To DtImportedExcel.Rows.Count - 1
                varSSN = DtImportedExcel.Rows(rowIndex)("TIN").ToString
                varFirstName = DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString
                varLastName = DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString
                varName2 = DtImportedExcel.Rows(rowIndex)("NAME2").ToString

                ' This key uses the plain TIN and the full name values without the 41-character
                ' cut. Trim removes the trailing space left by an empty NAME2, e.g. "123 ANN LEE".
                Dim strCurrent As String = varSSN + " " + varFirstName + " " + varLastName + " " + varName2
                strCurrent = strCurrent.Trim()

                Dim param(2) As SqlParameter

                param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlParameter("@Number", strCurrent)

                Dim CountRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)
                ' Only the row count of the result is used here; any returned row means the
                ' recipient exists.
                If CountRecipient.Rows.Count > 0 Then
                    DtImportedExcel.Rows(rowIndex)("Error") = "2"
                End If

            Next
        Catch ex As Exception
            ' A database failure shows a message and leaves the rows after the failing one at "1".
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces this filer's ErrorExcels rows with the current contents of DtError. The old rows
    ''' are removed and saved before the Try, so a failure there reaches the caller. A failure while
    ''' adding shows a message and keeps the rows already saved.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()
        Try

            Dim ImportCount As Integer = DtError.Rows.Count - 1

            Dim ErrorRecord As ErrorExcel
            Dim CountError As Integer = 0

            ' Rows are read from last to first while CountError rises from 1. With three error
            ' rows, the last gets RecordCountPerFiler 1 and the first gets 3. SaveChanges runs
            ' after each Add, so each record is written on its own.
            For rowIndex = ImportCount To 0 Step -1
                CountError = CountError + 1
                ErrorRecord = New ErrorExcel()
                ErrorRecord.FilerId = CurrFilerVm.Id.ToString()
                ErrorRecord.RecordCountPerFiler = CountError
                ErrorRecord.TaxId = DtError.Rows(rowIndex)("TIN").ToString
                ErrorRecord.FirstName = DtError.Rows(rowIndex)("FIRSTNAME").ToString
                ErrorRecord.LastName = DtError.Rows(rowIndex)("LASTNAME").ToString
                ErrorRecord.Address1 = DtError.Rows(rowIndex)("ADDRESS1").ToString
                ErrorRecord.Address2 = DtError.Rows(rowIndex)("ADDRESS2").ToString
                ErrorRecord.CompanyName = DtError.Rows(rowIndex)("NAME2").ToString
                ErrorRecord.City = DtError.Rows(rowIndex)("CITY").ToString
                ErrorRecord.State = DtError.Rows(rowIndex)("STATE").ToString
                ErrorRecord.Zip = DtError.Rows(rowIndex)("ZIP").ToString
                ErrorRecord.FileType = DtError.Rows(rowIndex)("FileType").ToString
                ErrorRecord.ValidationError = DtError.Rows(rowIndex)("Error").ToString

                _Context.ErrorExcels.Add(ErrorRecord)
                If _Context.ChangeTracker.HasChanges() Then _Context.SaveChanges()

            Next

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' For each row marked "1" with ClientId "1", builds a RecipientVM from the row and calls its
    ''' Update. When GetRecipientIdByFilerAndNo finds the key, the stored id and business entity id
    ''' are set first, so Update changes that recipient, and the Error cell takes the recipient id.
    ''' Otherwise item.Update runs without an id taken from the database. A failure is returned
    ''' under "Save Recipient Records".
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)()

        Dim lstErrors As New Dictionary(Of String, String)
        Try
            Dim taxId As String = String.Empty
            Dim varNameAddress As String = String.Empty
            Dim rowIndex As Integer = 0

            For Each rw As Object In DtImportedExcel.Rows
                Dim fields() As String = rw.ToString.Split("|")
                ' rw is typed Object, so these cell comparisons are late-bound. Rows marked "2",
                ' or already holding a recipient id, are skipped.
                If rw("Error") = "1" AndAlso rw("ClientId") = "1" Then
                    rowIndex = 0 '' Reset Index for each recipient
                    taxId = StringUtil.GetLeft(rw("TIN"), 11)
                    Dim item As RecipientVM
                    item = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

                    With item
                        .EntityName2 = StringUtil.GetLeft(rw("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rw("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rw("ADDRESS2"), 41)


                        .EntityAddress.City = StringUtil.GetLeft(rw("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rw("COUNTRYCODE"), 2)
                        ' The country chooses the address source. "US" rows take STATE (3
                        ' characters) and ZIP (11); all others take PROVINCE (21) and POSTALCODE
                        ' (16). ValidateExcelData has already turned a blank country into "US".
                        If StringUtil.GetLeft(rw("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rw("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rw("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rw("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rw("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rw("PHONE"), 16)


                        .TaxId = StringUtil.GetLeft(rw("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rw("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rw("FIRSTNAME"), 41)

                        .PersonNameMiddle = StringUtil.GetLeft(rw("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rw("SUFFIX"), 4)

                        varNameAddress = taxId & " " & StringUtil.GetLeft(rw("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rw("LASTNAME"), 41) & " " & StringUtil.GetLeft(rw("NAME2"), 41)

                        .Description = varNameAddress
                    End With

                    ' The lookup key is rebuilt and trimmed here. Description keeps the untrimmed
                    ' form, which ends in a space when NAME2 is empty.
                    varNameAddress = taxId & " " & StringUtil.GetLeft(rw("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rw("LASTNAME"), 41) & " " & StringUtil.GetLeft(rw("NAME2"), 41)
                    varNameAddress = varNameAddress.Trim()

                    Dim param(2) As SqlParameter

                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlParameter("@Number", varNameAddress)
                    Dim dtRecipientsResult As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)

                    If (dtRecipientsResult.Rows.Count > 0) Then
                        rw("Error") = dtRecipientsResult.Rows(0).Item(0)
                        item.Id = dtRecipientsResult.Rows(0).Item(0)
                        item.BusinessEntityId = dtRecipientsResult.Rows(0).Item(1)

                        item.Update()
                    Else
                        item.Update()
                    End If
                    rowIndex = rowIndex + 1

                End If

            Next
            ' Saves any changes _Context tracked during the loop.
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            errors("Save Recipient Records") = ex.Message
        End Try

        If errors.Count > 0 Then
            Return errors
        End If
    End Function
    ''' <summary>
    ''' Performs the same steps as Modify, row for row, under the Update override.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)()

        Dim lstErrors As New Dictionary(Of String, String)
        Try
            Dim taxId As String = String.Empty
            Dim varNameAddress As String = String.Empty
            Dim rowIndex As Integer = 0

            For Each rw As Object In DtImportedExcel.Rows
                Dim fields() As String = rw.ToString.Split("|")
                If rw("Error") = "1" AndAlso rw("ClientId") = "1" Then
                    rowIndex = 0 '' Reset Index for each recipient
                    taxId = StringUtil.GetLeft(rw("TIN"), 11)
                    Dim item As RecipientVM
                    item = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

                    With item
                        .EntityName2 = StringUtil.GetLeft(rw("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rw("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rw("ADDRESS2"), 41)


                        .EntityAddress.City = StringUtil.GetLeft(rw("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rw("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(rw("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rw("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rw("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rw("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rw("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rw("PHONE"), 16)


                        .TaxId = StringUtil.GetLeft(rw("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rw("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rw("FIRSTNAME"), 41)

                        .PersonNameMiddle = StringUtil.GetLeft(rw("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rw("SUFFIX"), 4)

                        varNameAddress = taxId & " " & StringUtil.GetLeft(rw("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rw("LASTNAME"), 41) & " " & StringUtil.GetLeft(rw("NAME2"), 41)

                        .Description = varNameAddress
                    End With

                    varNameAddress = taxId & " " & StringUtil.GetLeft(rw("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rw("LASTNAME"), 41) & " " & StringUtil.GetLeft(rw("NAME2"), 41)
                    varNameAddress = varNameAddress.Trim()

                    Dim param(2) As SqlParameter

                    param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    param(1) = New SqlParameter("@Number", varNameAddress)
                    Dim dtRecipientsResult As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)

                    If (dtRecipientsResult.Rows.Count > 0) Then
                        rw("Error") = dtRecipientsResult.Rows(0).Item(0)
                        item.Id = dtRecipientsResult.Rows(0).Item(0)
                        item.BusinessEntityId = dtRecipientsResult.Rows(0).Item(1)

                        item.Update()
                    Else
                        item.Update()
                    End If
                    rowIndex = rowIndex + 1

                End If

            Next
            _Context.SaveChanges()

            Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            errors("Save Recipient Records") = ex.Message
        End Try

        If errors.Count > 0 Then
            Return errors
        End If
    End Function
    ''' <summary>
    ''' Empty override: form rows are written by UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function
    Public Overrides Sub PrepareData()

        Try
            Dim taxId As String = String.Empty
            ' Writes the recipient id into the Error cell of every row whose key matches a stored
            ' recipient. UpdateTaxForm later reads that cell as the RecipientId. Rows with no
            ' match get 0, which UpdateTaxForm skips.
            Dim fName As String = String.Empty
            Dim lName As String = String.Empty
            Dim coName As String = String.Empty
            Dim Name As String = String.Empty
            ' Runs over every remaining row and overwrites whatever Error value Modify or Update
            ' left there.
            For rowIndex = 0 To DtImportedExcel.Rows.Count - 1
                ' The TIN is encrypted before joining, so this key matches recipients whose stored
                ' number uses the encrypted TIN, unlike the plain-TIN keys in DeleteExcelErrorData
                ' and Modify.
                taxId = DataEncryption.Encrypt(DtImportedExcel.Rows(rowIndex)("TIN").ToString)
                fName = DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString
                lName = DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString
                coName = DtImportedExcel.Rows(rowIndex)("NAME2").ToString
                Name = taxId & " " & fName & " " & lName & " " & coName

                Name = Name.Trim()

                Dim param(2) As SqlParameter

                param(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                param(1) = New SqlParameter("@Number", Name)
                Dim dtRecipientsResult As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", param).Tables(0)
                If dtRecipientsResult.Rows.Count > 0 Then
                    DtImportedExcel.Rows(rowIndex)("Error") = dtRecipientsResult.Rows(0).Item(0)
                Else
                    DtImportedExcel.Rows(rowIndex)("Error") = "0"
                End If

            Next
        Catch ex As Exception
            ' On failure, the rows after the failing one keep their earlier Error values.
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Saves one 1099-Q form per row through SaveForm1099q, using the recipient id in the Error
    ''' cell. A failure shows a message and ends the loop, and forms already saved stay in place.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each rw As Object In DtImportedExcel.Rows

                ' The Error cell must hold a recipient id by now, which PrepareData or
                ' Modify/Update write, or 0 for a row whose recipient PrepareData did not find,
                ' which gets no form. Text that is not numeric throws, the Catch shows the
                ' message, and the remaining rows are not saved.
                Dim RecipientId As Integer = Trim(rw("Error").ToString)
                If RecipientId = 0 Then Continue For



                ' Ordering by length and then by value picks the numerically largest ClientId
                ' among digit strings. With "9" and "10" stored, plain descending text order would
                ' pick "9"; this picks "10", so the new id becomes 11. A recipient with no form
                ' yet gets 1.
                Dim newClientId As String = (From form In _Context.IrsFormData1099Q Where form.RecipientId = RecipientId Order By form.ClientId.Length Descending, form.ClientId Descending Take 1 Select form.ClientId).FirstOrDefault()
                If String.IsNullOrWhiteSpace(newClientId) Then
                    newClientId = 1
                Else
                    newClientId = Integer.Parse(newClientId) + 1
                End If

                Dim fields() As String = rw.ToString.Split("|")

                '' Setup parameter  
                Dim params(19) As SqlParameter

                ' params has 20 slots, indexes 0 to 19, and each is filled below.
                params(0) = New SqlParameter("@IsEFIle", "False")

                ' The id is passed again as the Error text, not as the parsed RecipientId.
                params(1) = New SqlParameter("@RecipientId", Trim(rw("Error").ToString))
                ' Amounts are passed as text cut to 14 characters.
                params(2) = New SqlParameter("@AmtGrossDistribution", StringUtil.GetLeft(rw("BOX1"), 14))
                params(3) = New SqlParameter("@AmtEarnings", StringUtil.GetLeft(rw("BOX2"), 14))
                params(4) = New SqlParameter("@AmtBasis", StringUtil.GetLeft(rw("BOX3"), 14))

                ' Each check box is sent as "False" when blank, otherwise upper-cased and cut to
                ' five characters, so "FALSE" fits exactly.
                params(5) = New SqlParameter("@IsTrustee", StringUtil.GetLeft(If(UCase(rw("BOX4").ToString()) = "", "False", UCase(rw("BOX4").ToString())), 5))

                params(6) = New SqlParameter("@IsPrivate", StringUtil.GetLeft(If(UCase(rw("BOX5_PRIVATE").ToString()) = "", "False", UCase(rw("BOX5_PRIVATE").ToString())), 5))
                params(7) = New SqlParameter("@IsState", StringUtil.GetLeft(If(UCase(rw("BOX5_STATE").ToString()) = "", "False", UCase(rw("BOX5_STATE").ToString())), 5))
                params(8) = New SqlParameter("@IsCoverdell", StringUtil.GetLeft(If(UCase(rw("BOX5_COVERDELL").ToString()) = "", "False", UCase(rw("BOX5_COVERDELL").ToString())), 5))

                params(9) = New SqlParameter("@IsBeneficiary", StringUtil.GetLeft(If(UCase(rw("BOX6").ToString()) = "", "False", UCase(rw("BOX6").ToString())), 5))
                params(10) = New SqlParameter("@AmtFair", StringUtil.GetLeft(rw("FMV"), 14))
                params(11) = New SqlParameter("@DistributionCode", StringUtil.GetLeft(rw("DISTRIBUTION_CODE"), 2))



                params(12) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                params(13) = New SqlParameter("@IsFinished", "True")

                ' newClientId from the query above numbers this recipient's 1099-Q forms.
                params(14) = New SqlParameter("@ClientId", newClientId)
                params(15) = New SqlParameter("@IsVoid", "False")
                params(16) = New SqlParameter("@IsPrinted", "False")
                params(17) = New SqlParameter("@IsCorrected", "False")
                params(18) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(rw("ACCOUNT_NO"), 20))
                params(19) = New SqlParameter("@IsEdit", "False")
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099q", params)

            Next

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.DefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

    End Function

#Region "Private Method"
    ''' <summary>
    ''' Prepare validation values when passing back and forth from the edit screen to the excel datagrid.
    ''' </summary>
    ''' <param name="dtStr"></param>
    ''' <returns></returns>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrWhiteSpace(dtStr) Then
            If IsNumeric(dtStr) = True Then
                '' If dtStr is a digit - convert.
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim dt As DateTime
                '' if dtStr is a date
                If DateTime.TryParse(dtStr, dt) Then
                    Return dt.ToString("d")
                Else
                    Return DateTime.Parse("2020-1-1")
                End If
            End If
        Else
            '' It's an empty
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Checks one row by building in-memory recipient and 1099-Q view models and running
    ''' _1099QValidator.ValidImport, whose dictionary ValidateExcelData turns into the row's error
    ''' text. First it finds how many 1099-Q forms the matching recipient already has. That count is
    ''' passed as ExsitingCount, together with the in-sheet repeat count RowinExcelCount.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As System.Data.DataRow, RowinExcelCount As Integer) As Dictionary(Of String, String)

        Dim varNameAddress As String = String.Empty
        Dim lstErrors As New Dictionary(Of String, String)

        Dim recipient = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        recipient.TaxId = drImportedExcel("TIN").ToString
        recipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        recipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        recipient.PersonNameLast = drImportedExcel("LASTNAME").ToString
        recipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString

        ' A new AddressInfo replaces the constructor's address before its fields are filled.
        recipient.EntityAddress = New AddressInfo
        recipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        recipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        recipient.EntityAddress.City = drImportedExcel("CITY").ToString
        recipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        recipient.EntityName2 = drImportedExcel("NAME2").ToString
        recipient.Phone.Number = drImportedExcel("PHONE").ToString


        ' UCase makes this test case-insensitive, so "us" also picks STATE and ZIP.
        If (UCase(recipient.EntityAddress.CountryCode) = "US") Then
            recipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            recipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            recipient.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            recipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        ' Same key as the duplicate check in ValidateExcelData: the plain TIN plus names cut to 41
        ' characters, trimmed.
        varNameAddress = drImportedExcel("TIN").ToString & " " & StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("NAME2").ToString(), 41)
        varNameAddress = varNameAddress.Trim()


        Dim params(2) As SqlParameter

        params(0) = New SqlParameter("@FilerId", recipient.ParentFilerVm.Id)
        params(1) = New SqlParameter("@Number", varNameAddress)
        Dim dtRecipientsResult As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", params)

        ' Count starts as the number of recipients found by key. In the found branch it is
        ' replaced by the number of 1099-Q rows GetFormTypeByRecipient returns for that recipient.
        ' When neither lookup yields a recipient, it stays 0.
        Dim Count As Integer = dtRecipientsResult.Tables(0).Rows.Count
        If Count > 0 Then
            Dim recipientid As String = String.Empty
            ' The id is read here by the column name "id". Elsewhere, the first column of the same
            ' procedure's result is used as the id.
            recipientid = dtRecipientsResult.Tables(0).Rows(0)("id").ToString
            'check 1099-Q form's status 
            Dim params1(2) As SqlParameter
            params1(0) = New SqlParameter("@RecipientId", recipientid)
            params1(1) = New SqlParameter("@FormType", "1099-Q")
            Count = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", params1).Tables(0).Rows.Count
        Else
            Dim params2(5) As SqlParameter
            ' For a row not found by key, looks for a recipient entity of this filer by encrypted
            ' TIN and names cut to 41 characters.
            params2(0) = New SqlParameter("@TaxId", Utilities.DataEncryption.Encrypt(drImportedExcel("TIN").ToString()))
            params2(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41))

            params2(2) = New SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41))
            params2(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel("NAME2").ToString(), 41))

            params2(4) = New SqlParameter("@FilerId", recipient.ParentFilerVm.Id)
            Dim dtRecipientEntity As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", params2)

            ' This branch writes to the database during validation. When a recipient entity
            ' matches the TIN and names, its full name is set to the key PrepareData finds it by
            ' (encrypted TIN and names). The form count is then taken for that recipient.
            If (dtRecipientEntity.Tables(0).Rows.Count > 0) Then
                'update reicipient 
                Dim params3(2) As SqlParameter
                params3(0) = New SqlParameter("@RecipientEntityId", dtRecipientEntity.Tables(0).Rows(0).Item(0))
                params3(1) = New SqlParameter("@FullName", (Utilities.DataEncryption.Encrypt(drImportedExcel("TIN").ToString()) & " " & StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString(), 41) & " " & StringUtil.GetLeft(drImportedExcel("NAME2").ToString(), 41)).Trim())
                Dim dtRecipientsRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", params3).Tables(0)
                If dtRecipientsRecipient.Rows.Count > 0 Then
                    Dim params1(2) As SqlParameter
                    params1(0) = New SqlParameter("@RecipientId", dtRecipientsRecipient.Rows(0).Item(0))
                    params1(1) = New SqlParameter("@FormType", "1099-Q")
                    Count = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", params1).Tables(0).Rows.Count
                End If
            End If
        End If

        ' Amounts and codes get the same cuts UpdateTaxForm applies when saving: 14 characters for
        ' amounts, 5 for check boxes and 2 for the distribution code. Validation therefore sees
        ' the values that would be stored.
        Dim item As New IrsForm1099QVM(recipient)


        item.AmtGrossDistribution = StringUtil.GetLeft(drImportedExcel("BOX1"), 14)
        item.AmtEarnings = StringUtil.GetLeft(drImportedExcel("BOX2"), 14)
        item.AmtBasis = StringUtil.GetLeft(drImportedExcel("BOX3"), 14)
        item.AmtFair = StringUtil.GetLeft(drImportedExcel("FMV"), 14)
        item.IsTrustee = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX4").ToString()) = "", "False", UCase(drImportedExcel("BOX4").ToString())), 5)

        item.IsPrivate = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX5_PRIVATE").ToString()) = "", "False", UCase(drImportedExcel("BOX5_PRIVATE").ToString())), 5)
        item.IsState = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX5_STATE").ToString()) = "", "False", UCase(drImportedExcel("BOX5_STATE").ToString())), 5)
        item.IsCoverdell = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX5_COVERDELL").ToString()) = "", "False", UCase(drImportedExcel("BOX5_COVERDELL").ToString())), 5)

        item.IsBeneficiary = StringUtil.GetLeft(If(UCase(drImportedExcel("BOX6").ToString()) = "", "False", UCase(drImportedExcel("BOX6").ToString())), 5)
        item.DistributionCode = StringUtil.GetLeft(drImportedExcel("DISTRIBUTION_CODE"), 2)
        ' Both counts go to the validator with the fields. At this point Count is 0 when no
        ' recipient was found, and RowinExcelCount is 0 for the first row with a given key.
        item.ExsitingCount = Count
        item.RowinExcelCount = RowinExcelCount

        Dim validator As New Validation.FormValidation._1099QValidator
        ' Each returned key carries a '|' followed by column names, since ValidateExcelData splits
        ' the keys that way to find the affected columns.
        Return validator.ValidImport(item)

    End Function

#End Region

End Class
