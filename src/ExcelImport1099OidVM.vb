' Imports one worksheet of 1099-OID rows from an Excel workbook, checks each row, matches or
' creates recipients and saves the forms through stored procedures. GetExcelData copies the chosen
' file into a Temp folder and checks the package title. It then reads a fixed cell range through
' OLE DB into the inherited DtImportedExcel table and adds bookkeeping columns. ValidateExcelData
' writes per-row messages into the Error column, and later steps reuse that column as a state flag
' ("1" or "2") and then as the recipient id that UpdateTaxForm parses. Failed rows are copied out
' through DtError by GetImportErrorData and SaveToErrorExcel, while Modify or Update, PrepareData
' and UpdateTaxForm write recipients and forms.
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.ViewModel.Validation.FormValidation
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports System.Threading
Public Class ExcelImport1099OidVM
    Inherits _BaseExcelImport
    Private _vm As FilerVm
    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' CType throws InvalidCastException for any value that is not an MdiHostVM. The stored host is
    ''' passed to every RecipientVM built in ValidateFields, Modify and Update, so it should be set
    ''' before those run.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property
    Private _currRecipientVm As RecipientVM
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Serves both as the sheet name inside the OLE DB range, as in SELECT * FROM
    ''' [1099Oid$A1:AJ51], and as the text written into each row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099Oid"

    ''' <summary>
    ''' Declared As Object, so the additions that use it are late-bound. Its value of 1 accounts for
    ''' the header row that HDR=YES consumes when the end row is computed.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 1
    Protected Property FirstRow As String = "A1:AK1"
    Protected Property StartCell As String = "A1"
    Protected Property EndCell As String
    Public Shared Property Message As String

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub
    Protected Overrides Sub SetSettings()
    End Sub
    ''' <summary>
    ''' Returns an empty string on success and a user-facing message otherwise. The filled table is
    ''' handed back through excelDataTable only on the success path.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim strDestinationFolder = "Temp"
            ' The copy always goes to Temp\excel.xlsx under the application folder, so each import
            ' overwrites the previous copy. FileCopy throws if the Temp folder does not exist, and
            ' that exception is not an OleDbException, so it leaves this method, although the
            ' Finally block still runs.
            Dim tempfile = My.Application.Info.DirectoryPath & "\" & strDestinationFolder & "\"
            FileCopy(excelFileLocation, tempfile & "excel.xlsx")
            tempfile = tempfile & "excel.xlsx"
            Dim xdoc As SpreadsheetDocument
            Try
                ' Opened read-only and only to read the package Title. A file that is not a valid
                ' package ends here with the "not a correct file" message, and the Finally block
                ' still deletes the copy.
                xdoc = SpreadsheetDocument.Open(tempfile, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            ' The workbook is accepted only when its Title property is set and contains "2017". A
            ' missing title and any other title both lead to the template message.
            Dim strTempateName As String = xdoc.PackageProperties.Title
            If (Not strTempateName Is Nothing) Then
                ' The OpenXML handle is closed before OLE DB reads the same copied file.
                xdoc.Close()
                If strTempateName.ToString().Contains("2017") Then
                    EndCell = "AJ"
                    ' The end row counts the header row plus the requested records. For example,
                    ' 50 requested records give 50 + 1 = 51, so the range read is A1:AJ51.
                    EndCell = EndCell + CStr(CountOfRecordsRequested + CountOfInstructionRows)
                    ' HDR=YES turns the first sheet row into column names such as TIN, FIRSTNAME
                    ' and COUNTRYCODE, which the rest of the class reads by name. The connection
                    ' is never opened here; OleDbDataAdapter.Fill opens and closes it itself.
                    Dim dbConn As New System.Data.OleDb.OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", tempfile))
                    ' A zero count is rejected only after EndCell has been computed. No query runs
                    ' in that case.
                    If (CountOfRecordsRequested = 0) Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    Dim sql As String = String.Format("SELECT * FROM [{0}${1}:{2}]",
                                     NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim dAdapter As New System.Data.OleDb.OleDbDataAdapter(sql, dbConn)
                        ' DataTable.Clear removes rows but keeps columns, so on a repeated import
                        ' the table keeps the columns added last time, including Error.
                        DtImportedExcel.Clear()
                        dAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any Fill failure, such as a workbook without a "1099Oid" sheet, is
                        ' reported as a wrong template.
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try
                    If (DtImportedExcel.Rows.Count = 0) Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' The string results of these three setup calls are ignored. They must run
                    ' before validation, because ValidateExcelData writes into the Error, FilerId
                    ' and default columns that CreateImportDataTableFields adds.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The copy is deleted on success here. The Finally block covers every early
                    ' return and exception.
                    Kill(tempfile)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                xdoc.Close()
                Return "Please get the template and try again."
            End If
        Catch ex As OleDb.OleDbException

            ' Only this one error code is turned into the "close the file" message; other OLE DB
            ' errors are reported with their own text.
            If (ex.ErrorCode = -2147467259) Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
            End If
        Finally
            'deleting the Temp file created
            Dim tempCopy As String = My.Application.Info.DirectoryPath & "\Temp\excel.xlsx"
            If System.IO.File.Exists(tempCopy) Then
                Kill(tempCopy)
            End If
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks the code up in lkupCountries and returns the same code when a row matches. When none
    ''' matches, FirstOrDefault yields Nothing, ToString throws, and the catch returns an empty
    ''' string. An unknown code such as "XX" therefore ends up as a blank COUNTRYCODE.
    ''' </summary>
    Public Function GetCountry(ByVal CountryCode As String) As String
        Try
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode Select form.Code).FirstOrDefault().ToString()
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Protected Overrides Function RemoveImportInstructionRows() As String
        ' The guard needs at least CountOfInstructionRows rows to be present.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        Else

            ' With CountOfInstructionRows = 1 the loop runs from -1 down to 0 and removes no row.
            ' The header row has already been consumed as column names by HDR=YES.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        End If
        Return String.Empty
    End Function

    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            ' Checking only for "Error" keeps the ten columns from being added twice when the same
            ' table is reused, since a duplicate column name would throw.
            If Not DtImportedExcel.Columns.Contains("Error") Then
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
                ' This column is named "isVoid", while ValidateExcelData writes "IsVoid".
                ' DataColumnCollection falls back to a case-insensitive match, so both names reach
                ' this column.
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                ' FilerId is the only typed column here. The rest are strings, which is why flags
                ' are stored as "True" and "False" text.
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})

            End If
            Return String.Empty
        End If
    End Function
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            ' Same guard as for the import table: the twelve columns of DtError are added once and
            ' kept across imports.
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
        End If
    End Function
    ''' <summary>
    ''' Removes every 1099-OID form of the current filer through a stored procedure. A failure is
    ''' passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
            ' The stored procedure is told by name which form table to clear, together with the
            ' filer id.
            sqlParams(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1099OID")
            sqlParams(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Runs per row: it normalizes the country and flags, validates the row, then drops blank rows
    ''' and fills defaults. Success leaves the function without a Return, so it yields Nothing. A
    ''' failure returns the exception text after flagging the remaining rows.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim strResult As String
        ' The same i serves all three loops below, so in the catch it points into whichever loop
        ' threw.
        Dim i As Integer = 0
        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The builder is shared across rows and reset for each one. Every message is
                ' appended after the "Error |" prefix that GetImportErrorData later looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' A blank country defaults to "US". Any other code goes through GetCountry, which
                ' blanks codes that lkupCountries does not know.
                If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString())
                End If
                ' BooleanCheck's output is written back, so ValidateFields and UpdateTaxForm later
                ' read the normalized flag text rather than the raw cell.
                strResult = DtImportedExcel.Rows(i).Item("FATCA").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("FATCA") = ExcelUtil.BooleanCheck(strResult)
                strResult = DtImportedExcel.Rows(i).Item("TIN_2").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("TIN_2") = ExcelUtil.BooleanCheck(strResult)
                ' Each key has the form property|column,column, as described on ValidateFields. A
                ' key without a "|" makes Split(...)(1) throw, which sends control to the catch.
                Dim result As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each kvp As KeyValuePair(Of String, String) In result
                    ' The message is appended once for every listed column that exists in the
                    ' table. A key that names two existing columns therefore adds its message
                    ' twice.
                    For Each strField As String In kvp.Key.Split("|")(1).Split(",") 'columnName
                        If DtImportedExcel.Columns.Contains(strField) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is written only when at least one listed column matches, so a
                            ' row whose keys name no table column keeps an empty Error and counts
                            ' as valid.
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If
                    Next strField
                Next kvp
                ' Only a row with no first name, last name or NAME2 and no validation message is
                ' marked "Blank". Such rows are typically the unused lines inside the fixed A1:AJn
                ' range.
                If DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString() = String.Empty AndAlso
                     DtImportedExcel.Rows(i).Item("LASTNAME").ToString() = String.Empty AndAlso
                     DtImportedExcel.Rows(i).Item("NAME2").ToString() = String.Empty AndAlso
                     DtImportedExcel.Rows(i).Item("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("TIN") = "Blank"
                    DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(i).Item("NAME2") = "Name_Missing"
                End If

            Next i


            Thread.Sleep(100)

            ' Rows are removed from the end backwards, so RemoveAt never shifts a row that has not
            ' been visited yet.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i).Item("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next i


            'Setting some default values/fields which are not present in Excel
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' The defaults are applied only to rows that remain after blank removal, and rows
                ' with errors get them too.
                DtImportedExcel.Rows(i).Item("IsVoid") = "False"
                DtImportedExcel.Rows(i).Item("IsCorrected") = "False"
                ' The year is fixed as text here, while UpdateTaxForm sends SoftwareTaxYear to the
                ' database instead of this column.
                DtImportedExcel.Rows(i).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(i).Item("IsPrinted") = "False"
                ' Setting ClientId to "1" on every row is what lets Modify and Update pick these
                ' rows up, since both require ClientId = "1".
                DtImportedExcel.Rows(i).Item("ClientId") = "1"
                DtImportedExcel.Rows(i).Item("IsEfile") = "False"
                DtImportedExcel.Rows(i).Item("IsFinished") = "True"
                DtImportedExcel.Rows(i).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i).Item("FileType") = NameOfExcelWorksheet
            Next i

            ' Only DefaultView is sorted. Rows keeps its original order, which is the order every
            ' later loop in this class walks.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Thread.Sleep(100)
            Thread.Sleep(100)
        Catch ex As Exception
            ' The message box is shown before the remaining rows are flagged, and the method
            ' returns the same exception text to its caller.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.CriticalMessage, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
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
    ''' Copies every row whose Error begins with "Error" into DtError and hands DtError itself back
    ''' through excelErrorTable. Any exception shows a message box, and the method still returns an
    ''' empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Only rows are cleared; the columns from CreateImportDataErrors stay.
            DtError.Clear()
            Dim strErr As String
            Dim drError = DtError.NewRow()
            With DtImportedExcel
                For rowindex As Integer = 0 To DtImportedExcel.Rows.Count - 1
                    strErr = String.Empty
                    strErr = DtImportedExcel.Rows(rowindex)("Error").ToString()

                    ' A non-empty Error shorter than five characters, such as the "1" or "2" that
                    ' DeleteExcelErrorData writes, makes Substring throw into the catch. Rows are
                    ' therefore copied only while Error still holds validation text.
                    If strErr.Length > 0 AndAlso strErr.Substring(0, 5) = "Error" Then
                        drError = DtError.NewRow()
                        drError("FilerId") = DtImportedExcel.Rows(rowindex)("FilerId")

                        drError("TIN") = DtImportedExcel.Rows(rowindex)("TIN").ToString()


                        drError("FIRSTNAME") = DtImportedExcel.Rows(rowindex)("FIRSTNAME").ToString()
                        drError("NAME2") = DtImportedExcel.Rows(rowindex)("NAME2").ToString()
                        drError("LASTNAME") = DtImportedExcel.Rows(rowindex)("LASTNAME").ToString()
                        drError("ADDRESS1") = DtImportedExcel.Rows(rowindex)("ADDRESS1").ToString()
                        drError("ADDRESS2") = DtImportedExcel.Rows(rowindex)("ADDRESS2").ToString()
                        drError("CITY") = DtImportedExcel.Rows(rowindex)("CITY").ToString()
                        drError("STATE") = DtImportedExcel.Rows(rowindex)("STATE").ToString()
                        drError("ZIP") = DtImportedExcel.Rows(rowindex)("ZIP").ToString()
                        drError("FileType") = DtImportedExcel.Rows(rowindex)("FileType").ToString()
                        drError("Error") = DtImportedExcel.Rows(rowindex)("Error").ToString()
                        DtError.Rows.Add(drError)
                    End If
                Next
            End With
            ' The caller receives the same DtError object rather than a copy, so a later Clear
            ' here also empties the caller's table.
            excelErrorTable = DtError
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.CriticalMessage, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row that has any Error text, then marks the survivors "1". A survivor becomes
    ''' "2" when GetRecipientIdByFilerAndNo already finds its recipient for this filer. Exceptions
    ''' are shown in a box and not returned.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next i
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' From here on, Error holds state codes instead of messages: "1" means no matching
            ' recipient was found and "2" means one exists.
            DtImportedExcel.Rows(i)("Error") = "1"
        Next
        Dim uniqueTIN As String
        Dim uniqueFirstName As String
        Dim uniqueLastName As String
        Dim uniqueNAME2 As String = String.Empty
        Dim uniquerecipientName As String = String.Empty

        uniqueTIN = String.Empty
        uniqueFirstName = String.Empty
        uniqueLastName = String.Empty
        uniqueNAME2 = String.Empty
        uniquerecipientName = String.Empty

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                uniqueTIN = DtImportedExcel.Rows(i)("TIN").ToString
                uniqueFirstName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                uniqueLastName = DtImportedExcel.Rows(i)("LASTNAME").ToString
                uniqueNAME2 = DtImportedExcel.Rows(i)("NAME2").ToString
                ' The key is TIN, first name, last name and NAME2 joined by spaces, trimmed only
                ' at the ends. For example, TIN "123456789" with only a last name "Doe" gives
                ' "123456789  Doe", keeping the inner double space.
                uniquerecipientName = uniqueTIN & " " & uniqueFirstName & " " & uniqueLastName & " " & uniqueNAME2
                uniquerecipientName = uniquerecipientName.Trim

                Dim sqlParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                sqlParams(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams(1) = New SqlClient.SqlParameter("@Number", uniquerecipientName)
                Dim dtResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams)

                ' Only rows still marked "1" are processed by Modify and Update, so a row marked
                ' "2" skips recipient creation.
                If dtResult.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' The old error rows of this filer are deleted and saved outside the Try, so a failure
        ' here reaches the caller instead of the message box.
        Dim objRecord = From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id
        _Context.ErrorExcels.RemoveRange(objRecord)
        _Context.SaveChanges()

        Try
            Dim cnt As Int32 = DtError.Rows.Count - 1
            Dim errorExcel As ErrorExcel
            Dim recordCountPerFiler As Int32 = 0
            ' Walks DtError from the last row backwards, so the numbering runs in reverse. With
            ' three error rows, index 2 gets RecordCountPerFiler 1 and index 0 gets 3.
            For i = cnt To 0 Step -1
                recordCountPerFiler = recordCountPerFiler + 1
                errorExcel = New ErrorExcel
                errorExcel.FilerId = CInt(CurrFilerVm.Id.ToString)
                errorExcel.RecordCountPerFiler = recordCountPerFiler
                errorExcel.TaxId = DtError.Rows(i)("TIN").ToString
                errorExcel.FirstName = DtError.Rows(i)("FIRSTNAME").ToString
                errorExcel.LastName = DtError.Rows(i)("LASTNAME").ToString
                errorExcel.CompanyName = DtError.Rows(i)("NAME2").ToString
                errorExcel.Address1 = DtError.Rows(i)("ADDRESS1").ToString
                errorExcel.Address2 = DtError.Rows(i)("ADDRESS2").ToString
                errorExcel.City = DtError.Rows(i)("CITY").ToString
                errorExcel.State = DtError.Rows(i)("STATE").ToString
                errorExcel.Zip = DtError.Rows(i)("ZIP").ToString
                errorExcel.FileType = DtError.Rows(i)("FileType").ToString()
                errorExcel.ValidationError = DtError.Rows(i)("Error").ToString()
                _Context.ErrorExcels.Add(errorExcel)
                ' Changes are saved once per added row, so rows added before an exception stay
                ' stored.
                If (_Context.ChangeTracker.HasChanges()) Then
                    _Context.SaveChanges()
                End If
            Next
            Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Handles only rows with Error "1" and ClientId "1". It builds a RecipientVM from the row,
    ''' truncated to fixed widths, then finds or updates the recipient in the database and writes
    ''' the resulting recipient id into Error. valResults is never filled, so the method returns
    ''' Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim valResults As New Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)


        Try
            Dim recipientId As String = String.Empty
            Dim uniqueTIN As String = String.Empty
            Dim uniqueFirstName As String = String.Empty
            Dim uniqueLastName As String = String.Empty
            Dim uniqueNAME2 As String = String.Empty

            Dim uniquerecipientName As String = String.Empty
            Dim strData As String

            Dim j As Integer = 0

            For Each rt In DtImportedExcel.Rows
                strData = rt.ToString()
                Dim ar() As String = strData.Split("|")
                If rt("Error") = "1" AndAlso rt("ClientId") = "1" Then
                    j = 0
                    ' The key uses the first 11 TIN characters, while TaxId below keeps 12. The
                    ' names are cut to 41 characters in both the key and the properties.
                    uniqueTIN = StringUtil.GetLeft(rt("TIN"), 11)

                    Dim rec = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rec
                        .EntityName2 = StringUtil.GetLeft(rt("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rt("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rt("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rt("CITY"), 41)
                        ' Only the first two characters of the country are used. A GetCountry
                        ' blank of "" is not "us", so such a row takes PROVINCE and POSTALCODE.
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rt("COUNTRYCODE"), 2)
                        'State or Province
                        If StringUtil.GetLeft(rt("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rt("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rt("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rt("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rt("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rt("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(rt("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rt("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rt("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rt("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rt("SUFFIX"), 4)
                        uniquerecipientName = uniqueTIN & " " & StringUtil.GetLeft(rt("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rt("LASTNAME"), 41) & " " & StringUtil.GetLeft(rt("NAME2"), 41)
                        ' Description receives the untrimmed key. The lookup below uses the
                        ' trimmed form built on the following lines.
                        .Description = uniquerecipientName
                    End With

                    uniquerecipientName = uniqueTIN & " " & StringUtil.GetLeft(rt("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rt("LASTNAME"), 41) & " " & StringUtil.GetLeft(rt("NAME2"), 41)
                    uniquerecipientName = uniquerecipientName.Trim

                    Dim sqlParams1 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    sqlParams1(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams1(1) = New SqlClient.SqlParameter("@Number", uniquerecipientName)
                    ' The first result column is read as the recipient id and the second as the
                    ' business entity id.
                    Dim dtResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams1)
                    Dim dt As DataTable = dtResult.Tables(0)


                    If dt.Rows.Count > 0 Then
                        ' Error now carries the recipient id itself, replacing "1". UpdateTaxForm
                        ' later parses this value.
                        rt.Item("Error") = dt.Rows(0)(0)

                        rec.Id = CInt(dt.Rows(0)(0))
                        rec.BusinessEntityId = CInt(dt.Rows(0)(1))

                        rec.Update()
                    Else
                        Dim sqlParams2 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(5) {}
                        Dim strSqlText1 As String = String.Empty
                        ' No recipient matched the full key, so the entity is searched by the
                        ' encrypted TIN together with the names and filer.
                        sqlParams2(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(uniqueTIN))
                        sqlParams2(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(rt("FirstName"), 41))
                        sqlParams2(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(rt("LastName"), 41))
                        sqlParams2(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(rt("NAME2"), 41))
                        sqlParams2(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dtResult2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams2)
                        Dim dtRecipientEntity = dtResult2.Tables(0)

                        If dtRecipientEntity.Rows.Count > 0 Then
                            Dim sqlParams3 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                            sqlParams3(0) = New SqlClient.SqlParameter("@RecipientEntityId", dtRecipientEntity.Rows(0)(0))
                            sqlParams3(1) = New SqlClient.SqlParameter("@FullName", uniquerecipientName)
                            ' UpdateRecipient receives the entity id and the trimmed key, and it
                            ' returns the recipient id in its first cell.
                            Dim dtRowResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams3)

                            rt.Item("Error") = dtRowResult.Tables(0).Rows(0)(0)
                            rec.Id = CInt(dtRowResult.Tables(0).Rows(0)(0))
                            rec.BusinessEntityId = CInt(dtRecipientEntity.Rows(0)(0))
                        End If
                        ' This runs whether or not an entity was found. When none was found, Error
                        ' stays "1" and rec keeps only what its constructor and the row gave it.
                        rec.Update()
                    End If
                    j = j + 1
                End If
            Next

            ' A single SaveChanges on the context follows all rows. An exception midway stops the
            ' loop, and the rows already processed keep their database changes from the stored
            ' procedures and rec.Update.
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            Const msg As String = "Save Recipient Records"
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, msg, MyMsg.FlagType.CriticalMessage, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If valResults.Count > 0 Then
            Return valResults
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' This method repeats Modify. A change to one method usually needs the same change in
    ''' the other.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        ' Differs from Modify only in how the key is built: here the key from inside the With
        ' block is trimmed directly. The resulting trimmed key is the same.
        Dim valResults As New Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)


        Try
            Dim recipientId As String = String.Empty
            Dim uniqueTIN As String = String.Empty
            Dim uniqueFirstName As String = String.Empty
            Dim uniqueLastName As String = String.Empty
            Dim uniqueNAME2 As String = String.Empty

            Dim uniquerecipientName As String = String.Empty
            Dim strData As String

            Dim j As Integer = 0

            For Each rt In DtImportedExcel.Rows
                strData = rt.ToString()
                Dim ar() As String = strData.Split("|")
                If rt("Error") = "1" AndAlso rt("ClientId") = "1" Then
                    j = 0
                    uniqueTIN = StringUtil.GetLeft(rt("TIN"), 11)

                    Dim rec = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rec
                        .EntityName2 = StringUtil.GetLeft(rt("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rt("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rt("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rt("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rt("COUNTRYCODE"), 2)
                        'State or Province
                        If StringUtil.GetLeft(rt("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rt("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rt("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rt("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rt("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rt("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(rt("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rt("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rt("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rt("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rt("SUFFIX"), 4)
                        uniquerecipientName = uniqueTIN & " " & StringUtil.GetLeft(rt("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(rt("LASTNAME"), 41) & " " & StringUtil.GetLeft(rt("NAME2"), 41)
                        .Description = uniquerecipientName
                    End With
                    ' Description received the key before this Trim, so it keeps any trailing
                    ' spaces, while the lookup below uses the trimmed key.
                    uniquerecipientName = uniquerecipientName.Trim

                    Dim sqlParams1 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                    sqlParams1(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParams1(1) = New SqlClient.SqlParameter("@Number", uniquerecipientName)
                    Dim dtResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams1)
                    Dim dt As DataTable = dtResult.Tables(0)


                    If dt.Rows.Count > 0 Then
                        rt.Item("Error") = dt.Rows(0)(0)

                        rec.Id = CInt(dt.Rows(0)(0))
                        rec.BusinessEntityId = CInt(dt.Rows(0)(1))

                        rec.Update()
                    Else
                        Dim sqlParams2 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(5) {}
                        Dim strSqlText1 As String = String.Empty
                        sqlParams2(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(uniqueTIN))
                        sqlParams2(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(rt("FirstName"), 41))
                        sqlParams2(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(rt("LastName"), 41))
                        sqlParams2(3) = New SqlClient.SqlParameter("@CompanyName", StringUtil.GetLeft(rt("NAME2"), 41))
                        sqlParams2(4) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dtResult2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParams2)
                        Dim dtRecipientEntity = dtResult2.Tables(0)

                        If dtRecipientEntity.Rows.Count > 0 Then
                            Dim sqlParams3 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                            sqlParams3(0) = New SqlClient.SqlParameter("@RecipientEntityId", dtRecipientEntity.Rows(0)(0))
                            sqlParams3(1) = New SqlClient.SqlParameter("@FullName", uniquerecipientName)
                            Dim dtRowResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParams3)

                            rt.Item("Error") = dtRowResult.Tables(0).Rows(0)(0)
                            rec.Id = CInt(dtRowResult.Tables(0).Rows(0)(0))
                            rec.BusinessEntityId = CInt(dtRecipientEntity.Rows(0)(0))
                        End If
                        rec.Update()
                    End If
                    j = j + 1
                End If
            Next

            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            Const msg As String = "Save Recipient Records"
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, msg, MyMsg.FlagType.CriticalMessage, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If valResults.Count > 0 Then
            Return valResults
        Else
            Return Nothing
        End If

    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' For every remaining row, looks up the recipient id by the key and writes it into Error, so
    ''' rows marked "2" also end up holding an id. A row without a match keeps its current Error
    ''' value.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim uniqueTIN As String
            Dim uniqueFirstName As String
            Dim uniqueLastName As String
            Dim uniqueNAME2 As String
            Dim uniquerecipientName As String
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                uniqueTIN = DtImportedExcel(i)("TIN").ToString
                uniqueFirstName = DtImportedExcel(i)("FIRSTNAME").ToString
                uniqueLastName = DtImportedExcel(i)("LASTNAME").ToString
                uniqueNAME2 = DtImportedExcel(i)("NAME2").ToString
                ' This key is not trimmed and its parts are not truncated. With an empty NAME2,
                ' for example, it ends in a space.
                uniquerecipientName = uniqueTIN & " " & uniqueFirstName & " " & uniqueLastName & " " & uniqueNAME2


                Dim sqlParams1 As SqlClient.SqlParameter() = New SqlClient.SqlParameter(2) {}
                sqlParams1(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParams1(1) = New SqlClient.SqlParameter("@Number", uniquerecipientName)
                Dim dtResult = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParams1)
                Dim dt As DataTable = dtResult.Tables(0)
                If dt.Rows.Count > 0 Then
                    DtImportedExcel(i).Item("Error") = dt.Rows(0)(0)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one 1099-OID form per row through SaveForm1099Oid, taking the recipient id from Error.
    ''' Each row is committed by its own call, so an exception stops the loop and leaves the earlier
    ''' forms saved. The method ends without a Return and yields Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each rt In DtImportedExcel.Rows
                ' Integer.Parse requires Error to hold a plain integer, as written by Modify,
                ' Update or PrepareData. Any other text throws into the catch.
                Dim NameIdNo = Integer.Parse(Trim(rt("Error").ToString()))
                ' Ordering first by length and then by value makes text ids sort numerically. With
                ' "9" and "10" stored, "10" is taken first.
                Dim clientID = (From form In _Context.IrsFormData1099Oid
                                 Where form.RecipientId = NameIdNo
                                 Order By form.ClientId.Length Descending, form.ClientId Descending
                                 Select form.ClientId Take 1).FirstOrDefault()

                ' clientID is text, so 1 becomes "1". Otherwise the highest id plus one is used;
                ' for example, "10" gives 11.
                If String.IsNullOrWhiteSpace(clientID) Then clientID = 1 _
                            Else clientID = Integer.Parse(clientID) + 1

                Dim strData = rt.ToString()

                Dim ar() As String = strData.Split("|")
                Dim sqlParams As SqlClient.SqlParameter() = New SqlClient.SqlParameter(30) {}
                sqlParams(1) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(rt("ACCOUNT_NO"), 20))
                'Boolean fields
                sqlParams(2) = New SqlClient.SqlParameter("@IsFATCA", StringUtil.GetLeft(If(UCase(rt("FATCA").ToString()) = "", "False", UCase(rt("FATCA").ToString())), 5))
                sqlParams(3) = New SqlClient.SqlParameter("@IsSecondTaxIdNoticed", StringUtil.GetLeft(If(UCase(rt("TIN_2").ToString()) = "", "False", UCase(rt("TIN_2").ToString())), 5))
                'Decimal fields
                sqlParams(4) = New SqlClient.SqlParameter("@AmtOriginalIssue", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX1")), 13))
                sqlParams(5) = New SqlClient.SqlParameter("@AmtPeriodicInterest", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX2")), 13))
                sqlParams(6) = New SqlClient.SqlParameter("@AmtPenalty", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX3")), 13))
                sqlParams(7) = New SqlClient.SqlParameter("@AmtFederalTax", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX4")), 13))
                sqlParams(8) = New SqlClient.SqlParameter("@AmtMaketDiscount", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX5")), 13))
                sqlParams(9) = New SqlClient.SqlParameter("@AmtAcquisition", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX6")), 13))
                ' Descriptions are cut to 39 characters here but to 16 in ValidateFields, so
                ' validation sees only a prefix of what is saved. The state id numbers below
                ' likewise use 15 here against 16 in ValidateFields.
                sqlParams(10) = New SqlClient.SqlParameter("@Description1", StringUtil.GetLeft(rt("BOX7_1"), 39))
                sqlParams(11) = New SqlClient.SqlParameter("@Description2", StringUtil.GetLeft(rt("BOX7_2"), 39))
                sqlParams(12) = New SqlClient.SqlParameter("@AmtUsTreasury", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX8")), 13))
                sqlParams(13) = New SqlClient.SqlParameter("@AmtExpenses", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX9")), 13))
                sqlParams(14) = New SqlClient.SqlParameter("@AmtBondPremium", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX10")), 13))
                sqlParams(15) = New SqlClient.SqlParameter("@AmtExemptOID", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX11")), 13))
                sqlParams(16) = New SqlClient.SqlParameter("@State1", StringUtil.GetLeft(rt("BOX12_1"), 2))
                sqlParams(17) = New SqlClient.SqlParameter("@State2", StringUtil.GetLeft(rt("BOX12_2"), 2))
                sqlParams(18) = New SqlClient.SqlParameter("@StateIDNo1", StringUtil.GetLeft(rt("BOX13_1"), 15))
                sqlParams(19) = New SqlClient.SqlParameter("@StateIDNo2", StringUtil.GetLeft(rt("BOX13_2"), 15))
                sqlParams(20) = New SqlClient.SqlParameter("@StateTaxWithheld1", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX14_1")), 13))
                sqlParams(21) = New SqlClient.SqlParameter("@StateTaxWithheld2", StringUtil.GetLeft(ExcelUtil.GetAmount(rt("BOX14_2")), 13))
                'Constants
                sqlParams(22) = New SqlClient.SqlParameter("@IsEFIle", False)
                sqlParams(23) = New SqlClient.SqlParameter("@IsCorrected", "False")
                ' The tax year comes from SoftwareTaxYear, not from the TaxYear column filled
                ' during validation.
                sqlParams(24) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
                sqlParams(25) = New SqlClient.SqlParameter("@IsFinished", "True")
                sqlParams(26) = New SqlClient.SqlParameter("@ClientId", clientID)
                sqlParams(27) = New SqlClient.SqlParameter("@RecipientId", Integer.Parse(Trim(rt("Error").ToString())))
                sqlParams(28) = New SqlClient.SqlParameter("@IsVoid", "False")
                sqlParams(29) = New SqlClient.SqlParameter("@IsPrinted", "False")
                sqlParams(30) = New SqlClient.SqlParameter("@IsEdit", "False")
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099Oid", sqlParams)
            Next
        Catch ex As Exception
            Const msg As String = "Save Tax Data"
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, msg, MyMsg.FlagType.CriticalMessage, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Turns an Excel cell value into date text. An empty or null input gives "". Numeric input is
    ''' treated as an OLE Automation date serial, text that DateTime.TryParse accepts becomes a
    ''' short date, and anything else is returned unchanged.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                ' Fix drops the fraction first, so 43101.75 becomes 43101 and the time part is
                ' lost. The "d" format applies to that integer, not the date, so the DateTime is
                ' returned through VB's default conversion to String.
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim result As DateTime
                ' TryParse uses the current culture, so the same text can give different dates on
                ' different machines.
                If DateTime.TryParse(dtStr, result) Then
                    Return result.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' State status of fields in the dictionary is set to good or bad.  Bad is when the validation fails and good is when validation is successful
    ''' </summary>
    ''' <returns>
    ''' Returns a dictionary with key and value pairs.  Key is propertyname|possible linked propertnames sep by comma and value is either 
    ''' either bad|errormsg or good|
    ''' </returns>
    Private Function ValidateFields(
                                    ByVal drImportedExcel As DataRow
                                    ) As Dictionary(Of String, String)

        ' Builds throwaway view models from the raw, mostly untruncated cell values and passes
        ' them to Form1099OidValidator. Nothing here is saved.
        Dim rec = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        With rec
            .TaxId = drImportedExcel("TIN").ToString()
            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
            .PersonNameLast = drImportedExcel("LASTNAME").ToString()
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
            ' A new AddressInfo replaces the one the RecipientVM constructor set up. Modify and
            ' Update instead fill the existing one.
            .EntityAddress = New AddressInfo
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
            .EntityAddress.City = drImportedExcel("CITY").ToString()
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
            .EntityName2 = drImportedExcel("NAME2").ToString()
            .Phone.Number = drImportedExcel("PHONE").ToString()
            ' The comparison ignores case through UCase, just as Modify does through ToLower, so
            ' "us" and "US" both choose STATE and ZIP.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
                .EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
            Else
                .EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
                .EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
            End If
        End With

        Dim frm As New IrsForm1099oidVM(rec)
        With frm
            .AccountNumber = drImportedExcel("ACCOUNT_NO").ToString()
            ' Boolean.Parse accepts only true or false text. Any other output of BooleanCheck
            ' throws, and ValidateExcelData's catch then flags the rest of the rows.
            .IsFATCA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("FATCA").ToString().ToUpper()))
            .IsSecondTaxIdNoticed = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("TIN_2").ToString().ToUpper()))
            ' Amounts are cut to 13 characters before assignment, so a longer cell is validated
            ' only by its first 13 characters.
            .AmtOriginalIssue = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 13)
            .AmtPeriodicInterest = StringUtil.GetLeft(drImportedExcel("BOX2").ToString(), 13)
            .AmtPenalty = StringUtil.GetLeft(drImportedExcel("BOX3").ToString(), 13)
            .AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4").ToString(), 13)
            .AmtMaketDiscount = StringUtil.GetLeft(drImportedExcel("BOX5").ToString(), 13)
            .AmtAcquisition = StringUtil.GetLeft(drImportedExcel("BOX6").ToString(), 13)
            .AmtUsTreasury = StringUtil.GetLeft(drImportedExcel("BOX8").ToString(), 13)
            .AmtExpenses = StringUtil.GetLeft(drImportedExcel("BOX9").ToString(), 13)
            .AmtBondPremium = StringUtil.GetLeft(drImportedExcel("BOX10").ToString(), 13)
            .AmtExemptOID = StringUtil.GetLeft(drImportedExcel("BOX11").ToString(), 13)
            .StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("BOX14_1").ToString(), 13)
            .StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("BOX14_2").ToString(), 13)
            .StateIDNo1 = StringUtil.GetLeft(drImportedExcel("BOX13_1").ToString(), 16)
            .StateIDNo2 = StringUtil.GetLeft(drImportedExcel("BOX13_2").ToString(), 16)
            .Description1 = StringUtil.GetLeft(drImportedExcel("BOX7_1").ToString(), 16)
            .Description2 = StringUtil.GetLeft(drImportedExcel("BOX7_2").ToString(), 16)
            .State1 = drImportedExcel("BOX12_1").ToString()
            .State2 = drImportedExcel("BOX12_2").ToString()
        End With

        Dim val As New Form1099OidValidator
        ' The result is a dictionary whose keys name properties and their linked columns.
        ' ValidateExcelData reads those columns to decide where each message belongs.
        Return val.ValidImport(frm)

    End Function
End Class
