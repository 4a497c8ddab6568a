' Imports one worksheet of 5498-SA records from an Excel workbook, checks each row, and turns the
' rows into recipient records and saved tax forms. GetExcelData copies the chosen file to a Temp
' folder, checks its document title, and reads a fixed cell range through OLE DB into the shared
' DtImportedExcel table. ValidateExcelData writes messages into each row's Error column,
' GetImportErrorData and SaveToErrorExcel copy the failing rows out, and DeleteExcelErrorData
' drops them and reuses Error as a status slot. Modify or Update then write recipients,
' PrepareData puts recipient ids into Error, and UpdateTaxForm saves one form per row. Each step
' reads what the one before it left in Error, so the steps only work in that order.
Imports LanraNix.Utilities

Public Class ExcelImport5498SaVM
    Inherits _BaseExcelImport


    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model handed to every RecipientVM built in Modify, Update and ValidateFields. It
    ''' stays Nothing until SetVmMdiHost is assigned.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

#Region "Properties"


    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' The value is typed Object but is stored in an MdiHostVM field, so it is converted on
    ''' assignment. Any other object type fails with an invalid cast when the property is set.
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
    ''' Worksheet read by the OLE DB query. The same text appears in the wrong-template message and
    ''' is stamped into every row's FileType.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "5498Sa"

    ''' <summary>
    ''' Rows at the top of the sheet that sit above the records. GetExcelData adds this to the
    ''' requested record count to find the last row of the range, and RemoveImportInstructionRows
    ''' uses it to decide what to drop.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 1
    Protected Property FirstRow As String = "A1:X1"
    ''' <summary>
    ''' The range starts at A1. With HDR=YES in the connection string, row 1 supplies the column
    ''' names (TIN, FIRSTNAME, BOX1 and so on) that every later method reads by name.
    ''' </summary>
    Protected Property StartCell As String = "A1"
    ''' <summary>
    ''' Set on each call to GetExcelData, e.g. "W21" for 20 requested records.
    ''' </summary>
    Protected Property EndCell As String
    Public Shared Property Message As String
#End Region

    ''' <summary>
    ''' Only the filer is passed here, to the base class. The host view model must be set separately
    ''' through SetVmMdiHost before any RecipientVM is built.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Returns an empty string on success and a user-facing message otherwise. It works on a copy
    ''' of the workbook with the fixed name excel.xlsx, so each import overwrites the copy from the
    ''' last one. Only OLE DB errors are caught at this level. A failure in FileCopy, for example,
    ''' reaches the caller.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try
            Dim strTempFolder As String = "Temp"
            ' The copy goes to a Temp folder under the application directory, built as the
            ' directory path plus "Temp\". FileCopy does not create folders, so that folder has to
            ' exist already.
            Dim tempFileName As String = My.Application.Info.DirectoryPath + "\" + strTempFolder & "\"
            FileCopy(excelFileLocation, tempFileName & "excel.xlsx")
            tempFileName = tempFileName & "excel.xlsx"

            Dim document As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Try
                ' Opened read-only, only so the package properties can be read. Any failure to
                ' open, such as a file that is not a spreadsheet package, returns the
                ' not-a-correct-file message.
                document = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(tempFileName, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' Read the title to verify the excel format
            Dim formTitle As String = document.PackageProperties.Title
            ' The package is closed on both branches before OLE DB opens the same copy.
            If formTitle IsNot Nothing Then
                document.Close()
                ' Only workbooks whose document title contains the software tax year are accepted as
                ' the template. A workbook with no title is refused the same way.
                If formTitle.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    EndCell = "W"
                    ' Example: 20 requested records plus 1 instruction row give EndCell "W21". The
                    ' range A1:W21 is then the header row plus 20 data rows.
                    EndCell &= CStr(CountOfRecordsRequested + CountOfInstructionRows)
                    ' The connection is never opened explicitly. The data adapter opens and closes
                    ' it inside Fill.
                    Dim connString As String = $"Provider=Microsoft.ACE.OLEDB.12.0;Data Source={tempFileName};Extended Properties=""Excel 12.0;HDR=YES;"""
                    Dim dbConn As New OleDb.OleDbConnection(connString)
                    Dim strSQL As String

                    ' This test comes after the title check. A zero count in a workbook with the
                    ' wrong title gets the template message instead of this one.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    ' With the defaults and 20 records, this gives SELECT * FROM [5498Sa$A1:W21].
                    strSQL = $"SELECT * FROM [{NameOfExcelWorksheet}${StartCell}:{EndCell}]"
                    Try
                        Dim adaptOleDb As New OleDb.OleDbDataAdapter(strSQL, dbConn)
                        ' Clear removes rows but keeps columns, so helper columns added by an
                        ' earlier import are still present. That is why
                        ' CreateImportDataTableFields checks for Error before adding anything.
                        DtImportedExcel.Clear()
                        adaptOleDb.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure while filling, such as a missing worksheet, is reported as a
                        ' wrong template. The message names the worksheet, e.g. "Please choose a
                        ' 5498Sa template."
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    ' The strings returned by these three helpers are not checked here.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The temporary copy is removed only on this success path.
                    Kill(tempFileName)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                document.Close()
                Return "Please get the template and try again."
            End If

        Catch ex As OleDb.OleDbException
            ' Only this one error code gets the close-the-file message. Other OLE DB errors return
            ' their text together with the method name.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return $"Error in {NameOf(GetExcelData)} : {ex.Message})"
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the code unchanged when the lookup table has a row for it. It returns an empty
    ''' string when there is no such row or when the query fails. ValidateExcelData stores that
    ''' result back in COUNTRYCODE.
    ''' </summary>
    Function GetCountry(ByVal CountryCode As String) As String
        Try
            ' The found name is not kept. A match falls through to return the code as given, while
            ' no match makes ToString on Nothing throw, and the Catch turns that into an empty
            ' string.
            _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString()
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' With CountOfInstructionRows at 1, the loop runs from -1 to 0 with Step -1, so it runs zero
    ''' times and no row is removed. The header row was already taken as column names. A value of 3
    ''' would remove indexes 1 and then 0, top rows last.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
        End If
        ' Index start from 0, and the first instruction set starts from rows 1.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function


    ''' <summary>
    ''' Adds the columns that later steps fill: Error for messages and then status values, the flags
    ''' and ids stamped in ValidateExcelData, and FilerId as the only Integer column. The Error
    ''' check keeps a repeated call from adding duplicate columns.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If
        If DtImportedExcel.Columns.Contains("Error") Then Return String.Empty

        With DtImportedExcel
            .Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            .Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End With
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the schema of DtError, which holds the subset of row fields that GetImportErrorData
    ''' copies and SaveToErrorExcel persists. An existing Error column means the schema is already
    ''' in place.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If
        If DtError.Columns.Contains("Error") Then Return String.Empty

        With DtError
            .Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "TIN", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "CITY", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "STATE", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "ZIP", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
            .Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})


        End With
        Return String.Empty
    End Function

    Public Overrides Sub DeleteData()

        Try
            Dim args(2) As SqlClient.SqlParameter
            ' Removes every 5498-SA form stored for the current filer. A failure reaches the
            ' caller.
            args(0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData5498SA")
            args(1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", args)
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace intact.
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Fills Error on every row, drops blank rows and stamps the fixed import values. An exception
    ''' stops at the current row, shows a message and returns it; success returns Nothing.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

        ' Declared outside the Try so the Catch knows which row the failure reached.
        Dim dataRowCounter As Integer = 0
        Try


            ' Normalize the data.
            Dim endOfDatatable As Integer = DtImportedExcel.Rows.Count - 1
            Do While dataRowCounter <= endOfDatatable
                ' The message builder is reset for each row and starts with "Error |".
                ' GetImportErrorData later selects rows by those first five characters. Two
                ' messages A and B leave "Error |A|B|".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' If empty then assume USA
                If DtImportedExcel.Rows(dataRowCounter).Item("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(dataRowCounter).Item("COUNTRYCODE") = "US"
                Else
                    ' An unknown code comes back as an empty string. It is then not "US", so
                    ' ValidateFields reads PROVINCE and POSTALCODE for that row.
                    DtImportedExcel.Rows(dataRowCounter).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(dataRowCounter).Item("COUNTRYCODE").ToString())
                End If

                Dim tin As String = String.Empty
                Dim countOfPreviousTin As Integer = 0

                ' Duplicate key: the TIN, then the first and last names each passed through
                ' GetLeft with 41, joined by spaces and trimmed. For example, TIN 111, first name
                ' A and last name B give "111 A B".
                tin = DtImportedExcel.Rows(dataRowCounter)("TIN").ToString + " " + StringUtil.GetLeft(DtImportedExcel.Rows(dataRowCounter)("FIRSTNAME").ToString, 41) + " " + StringUtil.GetLeft(DtImportedExcel.Rows(dataRowCounter)("LASTNAME").ToString, 41)
                tin = tin.Trim()
                ' Counts earlier rows in the sheet with the same key; the first row has none. If
                ' rows 0 and 2 match, row 2 gets 1. Each row compares against all rows before it,
                ' so the work grows with the square of the row count.
                If dataRowCounter > 0 Then
                    For previousCount As Integer = 0 To dataRowCounter - 1 Step 1
                        Dim tempTIN As String = String.Empty
                        tempTIN = DtImportedExcel.Rows(previousCount)("TIN").ToString + " " + StringUtil.GetLeft(DtImportedExcel.Rows(previousCount)("FIRSTNAME").ToString, 41) + " " + StringUtil.GetLeft(DtImportedExcel(previousCount).Item("LASTNAME").ToString, 41)
                        tempTIN = tempTIN.Trim()
                        If tin = tempTIN Then
                            countOfPreviousTin += 1
                        End If
                    Next
                End If

                ' The count goes to the validator as RowinExcelCount.
                Dim errors As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(dataRowCounter), countOfPreviousTin)
                For Each kvp In errors
                    Dim fields() As String
                    ' Each error key is expected to hold a field list after its first "|", e.g.
                    ' "x|TIN,ZIP". A key with no "|" makes the index 1 fail, and the Catch below
                    ' then marks the remaining rows.
                    fields = kvp.Key.Split("|")(1).Split(",")
                    For Each field In fields
                        ' The message is appended once for each listed field that exists as a
                        ' column. A key naming two existing columns therefore appends its message
                        ' twice, and a key naming none adds nothing.
                        If DtImportedExcel.Columns.Contains(field) Then

                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Each append rewrites Error with the whole accumulated text, so the
                            ' last write holds every message for the row.
                            DtImportedExcel.Rows(dataRowCounter).Item("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, no last name and no message is treated as an empty
                ' sheet line. The "Blank" marker is what the next pass removes.
                If (DtImportedExcel.Rows(dataRowCounter).Item("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(dataRowCounter).Item("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(dataRowCounter).Item("Error").ToString = String.Empty) Then
                    DtImportedExcel.Rows(dataRowCounter).Item("Error") = "Blank"
                    DtImportedExcel.Rows(dataRowCounter).Item("TIN") = "Blank"
                    DtImportedExcel.Rows(dataRowCounter).Item("FIRSTNAME") = "Name_Missing"

                End If

                dataRowCounter += 1
            Loop

            System.Threading.Thread.Sleep(100)
            ' When going bottom up you can delete and preserve the indexes.
            dataRowCounter = DtImportedExcel.Rows.Count - 1
            Do While dataRowCounter >= 0
                If DtImportedExcel.Rows(dataRowCounter).Item("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(dataRowCounter)
                End If
                dataRowCounter -= 1
            Loop

            ' Every remaining row gets these fixed values, including rows that carry messages.
            ' Those rows are removed later by DeleteExcelErrorData.
            Dim dataRowCounter1 As Integer = 0
            Do While dataRowCounter1 <= DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(dataRowCounter1).Item("IsVoid") = "False"
                DtImportedExcel.Rows(dataRowCounter1).Item("IsCorrected") = "False"
                DtImportedExcel.Rows(dataRowCounter1).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(dataRowCounter1).Item("IsPrinted") = "False"
                ' ClientId "1" is what Modify and Update test for, so every stamped row passes
                ' that check.
                DtImportedExcel.Rows(dataRowCounter1).Item("ClientId") = "1"
                DtImportedExcel.Rows(dataRowCounter1).Item("IsEfile") = "False"
                DtImportedExcel.Rows(dataRowCounter1).Item("IsFinished") = "True"
                DtImportedExcel.Rows(dataRowCounter1).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(dataRowCounter1).Item("FileType") = NameOfExcelWorksheet
                dataRowCounter1 += 1
            Loop

            ' Only the DefaultView is sorted. Rows keeps its order, and every later loop walks
            ' Rows, not the view.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            System.Threading.Thread.Sleep(100)

            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", vbOKOnly + vbInformation + vbDefaultButton1, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them. The
            ' counter is -1 after the blank-row pass, so a failure while the fixed values are
            ' set marks every row still without a message.
            For r As Integer = Math.Max(dataRowCounter, 0) To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds DtError from every row whose Error starts with "Error". Blank rows were already
    ''' removed, so only validation failures are copied. It always returns an empty string, and a
    ''' failure shows a message box instead.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim sTemp As String
            Dim newRow As DataRow = DtError.NewRow
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                sTemp = String.Empty

                sTemp = DtImportedExcel.Rows(i).Item("Error").ToString
                If sTemp.Length > 0 Then
                    ' Error values shorter than five characters make Substring throw, and the
                    ' Catch then ends the copy. Once DeleteExcelErrorData has written "1" into
                    ' every row, this method therefore only works before that step.
                    If sTemp.Substring(0, 5) = "Error" Then
                        newRow = DtError.NewRow
                        newRow.Item("FilerId") = DtImportedExcel.Rows(i).Item("FilerId")
                        newRow.Item("TIN") = DtImportedExcel.Rows(i).Item("TIN").ToString
                        newRow.Item("FIRSTNAME") = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString
                        newRow.Item("LASTNAME") = DtImportedExcel.Rows(i).Item("LASTNAME").ToString
                        newRow.Item("ADDRESS1") = DtImportedExcel.Rows(i).Item("ADDRESS1").ToString
                        newRow.Item("ADDRESS2") = DtImportedExcel.Rows(i).Item("ADDRESS2").ToString
                        newRow.Item("CITY") = DtImportedExcel.Rows(i).Item("CITY").ToString
                        newRow.Item("STATE") = DtImportedExcel.Rows(i).Item("STATE").ToString
                        newRow.Item("ZIP") = DtImportedExcel.Rows(i).Item("ZIP").ToString
                        newRow.Item("FileType") = DtImportedExcel.Rows(i).Item("FileType").ToString
                        newRow.Item("Error") = DtImportedExcel.Rows(i).Item("Error").ToString
                        DtError.Rows.Add(newRow)
                    End If
                End If
            Next
            ' The caller receives the same DtError object, not a copy, so a later Clear of DtError
            ' also empties the caller's table.
            excelErrorTable = DtError
            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", vbOKOnly + vbInformation + vbDefaultButton1, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row with any Error text, walking backwards so removals do not shift unvisited
    ''' indexes. The survivors then get status "1", or "2" when a recipient with the same key
    ''' already exists for the filer. No return value is set, so it returns Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        For x As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(x).Item("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(x)
            End If
        Next
        For y As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' From here on the Error column is a status slot, not a message. It holds "1" for rows
            ' to import and "2" when the recipient lookup returns a row, and later the recipient
            ' id written by PrepareData, or 0 when it finds none. Modify and Update only process
            ' rows that still hold "1".
            DtImportedExcel.Rows(y).Item("Error") = "1"
        Next


        Dim sTin As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Try
            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
                sTin = DtImportedExcel.Rows(j).Item("TIN").ToString
                firstName = DtImportedExcel.Rows(j).Item("FIRSTNAME").ToString
                lastName = DtImportedExcel.Rows(j).Item("LASTNAME").ToString

                ' The TIN is plain and the names are not passed through GetLeft. For names of up
                ' to 41 characters, this key equals the duplicate key built in ValidateExcelData
                ' and ValidateFields.
                Dim Key As String = sTin + " " + firstName + " " + lastName
                Key = Key.Trim()

                Dim args(2) As SqlClient.SqlParameter
                args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                args(1) = New SqlClient.SqlParameter("@Number", Key)

                ' One stored procedure call is made per row.
                Dim ds As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)

                If ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(j).Item("Error") = "2"
                End If
            Next
            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            ' A failure shows the message and ends the lookup. Rows after that point keep status
            ' "1".
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Replaces the filer's saved error rows with the current contents of DtError. The old rows are
    ''' removed and saved outside the Try, so a failure there reaches the caller. No return value is
    ''' set.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()

        Try

            Dim errorCount As Integer = DtError.Rows.Count - 1
            Dim errorRow As LanraNix.TaxSoftware.Model.ErrorExcel
            Dim recordCount As Integer = 0

            ' Walks DtError from the last row to the first, so RecordCountPerFiler numbers them in
            ' reverse. With three error rows, index 2 gets 1 and index 0 gets 3.
            For y As Integer = errorCount To 0 Step -1

                recordCount = recordCount + 1
                errorRow = New LanraNix.TaxSoftware.Model.ErrorExcel()
                errorRow.FilerId = CurrFilerVm.Id.ToString
                errorRow.RecordCountPerFiler = recordCount
                errorRow.TaxId = DtError.Rows(y)("TIN").ToString
                errorRow.FirstName = DtError.Rows(y)("FIRSTNAME").ToString
                errorRow.LastName = DtError.Rows(y)("LASTNAME").ToString
                errorRow.Address1 = DtError.Rows(y)("ADDRESS1").ToString
                errorRow.Address2 = DtError.Rows(y)("ADDRESS2").ToString
                errorRow.City = DtError.Rows(y)("CITY").ToString
                errorRow.State = DtError.Rows(y)("STATE").ToString
                errorRow.Zip = DtError.Rows(y)("ZIP").ToString
                errorRow.FileType = DtError.Rows(y)("FileType").ToString
                errorRow.ValidationError = DtError.Rows(y)("Error").ToString
                _Context.ErrorExcels.Add(errorRow)
                ' The Add just above always leaves a change, so each row is saved on its own. A
                ' failure part way through leaves the earlier rows saved and shows a message box.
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
    ''' For each row still holding status "1", builds a RecipientVM from the row and looks the
    ''' recipient up by key. A match gets the found Id and BusinessEntityId before vm.Update, and
    ''' the row's Error receives the recipient id. Nothing ever adds to validationErrors, so the
    ''' function ends with its default Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim validationErrors As New Dictionary(Of String, String)

        Try
            Dim tin As String = String.Empty
            Dim dgvNumber As String = String.Empty

            Dim rowCount As Integer = 0

            For Each row In DtImportedExcel.Rows

                If row.Item("Error") = "1" Then
                    If row.Item("ClientId") = "1" Then
                        rowCount = 0
                        ' Here the TIN passes through GetLeft with 11, while ValidateFields and
                        ' DeleteExcelErrorData use the whole TIN. For a longer TIN, this key
                        ' differs from theirs.
                        tin = Utilities.StringUtil.GetLeft(row.Item("TIN"), 11)

                        ' Recipient info
                        Dim vm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                        With vm
                            .EntityAddress.AddressLine1 = Utilities.StringUtil.GetLeft(row.Item("ADDRESS1"), 41)
                            .EntityAddress.AddressLine2 = Utilities.StringUtil.GetLeft(row.Item("ADDRESS2"), 41)
                            .EntityAddress.City = Utilities.StringUtil.GetLeft(row.Item("CITY"), 41)
                            .EntityAddress.CountryCode = Utilities.StringUtil.GetLeft(row.Item("COUNTRYCODE"), 2)
                            ' Only a country code starting with "us", in any case, takes STATE and
                            ' ZIP. Every other value, including the empty string GetCountry
                            ' returns for an unknown code, takes PROVINCE and POSTALCODE.
                            If Utilities.StringUtil.GetLeft(row.Item("COUNTRYCODE"), 2).ToLower = "us" Then
                                .EntityAddress.StateOrProvince = Utilities.StringUtil.GetLeft(row.Item("STATE"), 3)
                                .EntityAddress.PostalCode = Utilities.StringUtil.GetLeft(row.Item("ZIP"), 11)
                            Else
                                .EntityAddress.StateOrProvince = Utilities.StringUtil.GetLeft(row.Item("PROVINCE"), 21)
                                .EntityAddress.PostalCode = Utilities.StringUtil.GetLeft(row.Item("POSTALCODE"), 16)
                            End If
                            .Phone.Number = Utilities.StringUtil.GetLeft(row.Item("PHONE"), 16)

                            .TaxId = Utilities.StringUtil.GetLeft(row.Item("TIN"), 12)

                            .PersonNameLast = Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                            .PersonNameFirst = Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41)
                            .PersonNameMiddle = Utilities.StringUtil.GetLeft(row.Item("MIDNAME"), 2)
                            .PersonNameSuffix = Utilities.StringUtil.GetLeft(row.Item("SUFFIX"), 4)

                            ' Description keeps the untrimmed text, while the lookup key below is
                            ' trimmed. With TIN 111 and empty names, Description is "111" followed
                            ' by two spaces, and the key is "111".
                            dgvNumber = tin + " " + Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41) + " " + Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                            .Description = dgvNumber
                        End With

                        dgvNumber = tin + " " + Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41) + " " + Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                        dgvNumber = dgvNumber.Trim()
                        Dim args(2) As SqlClient.SqlParameter
                        args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        args(1) = New SqlClient.SqlParameter("@Number", dgvNumber)

                        ' The first result table is read by position: column 0 as the recipient id
                        ' and column 1 as the business entity id.
                        Dim dt As DataTable = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args).Tables(0)
                        If dt.Rows.Count > 0 Then

                            ' Error now holds the recipient id instead of "1". A later pass over
                            ' the table therefore no longer treats this row as pending.
                            row.Item("Error") = dt.Rows(0)(0)

                            vm.Id = CInt(dt.Rows(0)(0))
                            vm.BusinessEntityId = CInt(dt.Rows(0)(1))
                            ' Both branches call vm.Update. They differ only in whether Id and
                            ' BusinessEntityId were filled from the lookup first.
                            vm.Update()
                        Else

                            vm.Update()
                        End If
                        rowCount = rowCount + 1
                    End If
                End If
            Next

            ' Saves anything the shared context is tracking after all rows have been handled. A
            ' failure in any row jumps past this call to the message box.
            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim strMessage As String = ex.Message
            Dim strTitle As String = "Save Recipient Records"
            Dim MsgBoxType As MyMsg.FlagType = vbOKOnly + vbExclamation + vbDefaultButton1 + vbCritical
            StringUtil.RetVar = MyMsg.xMsgBox(strMessage, strTitle, MsgBoxType, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If validationErrors.Count > 0 Then
            Modify = validationErrors
        End If
    End Function
    ''' <summary>
    ''' Repeats Modify step for step, so a change to one usually needs the same change in the other.
    ''' If both run, a row that Modify matched already holds an id instead of "1" and is skipped
    ''' here.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim validationErrors As New Dictionary(Of String, String)

        Try
            Dim tin As String = String.Empty
            Dim dgvNumber As String = String.Empty

            Dim rowCount As Integer = 0

            For Each row In DtImportedExcel.Rows
                If row.Item("Error") = "1" Then
                    If row.Item("ClientId") = "1" Then
                        ' Recipient info
                        rowCount = 0
                        tin = Utilities.StringUtil.GetLeft(row.Item("TIN"), 11)

                        Dim vm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                        With vm
                            .EntityAddress.AddressLine1 = Utilities.StringUtil.GetLeft(row.Item("ADDRESS1"), 41)
                            .EntityAddress.AddressLine2 = Utilities.StringUtil.GetLeft(row.Item("ADDRESS2"), 41)
                            .EntityAddress.City = Utilities.StringUtil.GetLeft(row.Item("CITY"), 41)
                            .EntityAddress.CountryCode = Utilities.StringUtil.GetLeft(row.Item("COUNTRYCODE"), 2)
                            If Utilities.StringUtil.GetLeft(row.Item("COUNTRYCODE"), 2).ToLower = "us" Then
                                .EntityAddress.StateOrProvince = Utilities.StringUtil.GetLeft(row.Item("STATE"), 3)
                                .EntityAddress.PostalCode = Utilities.StringUtil.GetLeft(row.Item("ZIP"), 11)
                            Else
                                .EntityAddress.StateOrProvince = Utilities.StringUtil.GetLeft(row.Item("PROVINCE"), 21)
                                .EntityAddress.PostalCode = Utilities.StringUtil.GetLeft(row.Item("POSTALCODE"), 16)
                            End If
                            .Phone.Number = Utilities.StringUtil.GetLeft(row.Item("PHONE"), 16)

                            .TaxId = Utilities.StringUtil.GetLeft(row.Item("TIN"), 12)

                            .PersonNameLast = Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                            .PersonNameFirst = Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41)
                            .PersonNameMiddle = Utilities.StringUtil.GetLeft(row.Item("MIDNAME"), 2)
                            .PersonNameSuffix = Utilities.StringUtil.GetLeft(row.Item("SUFFIX"), 4)

                            dgvNumber = tin + " " + Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41) + " " + Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                            .Description = dgvNumber
                        End With

                        dgvNumber = tin + " " + Utilities.StringUtil.GetLeft(row.Item("FIRSTNAME"), 41) + " " + Utilities.StringUtil.GetLeft(row.Item("LASTNAME"), 41)
                        dgvNumber = dgvNumber.Trim()
                        Dim args(2) As SqlClient.SqlParameter
                        args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                        args(1) = New SqlClient.SqlParameter("@Number", dgvNumber)

                        Dim dt As DataTable = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args).Tables(0)
                        If dt.Rows.Count > 0 Then

                            row.Item("Error") = dt.Rows(0)(0)

                            vm.Id = CInt(dt.Rows(0)(0))
                            vm.BusinessEntityId = CInt(dt.Rows(0)(1))
                            vm.Update()
                        Else
                            vm.Update()
                        End If
                        rowCount = rowCount + 1
                    End If
                End If

            Next
            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim strMessage As String = ex.Message
            Dim strTitle As String = "Save Recipient Records"
            Dim MsgBoxType As MyMsg.FlagType = vbOKOnly + vbExclamation + vbDefaultButton1 + vbCritical
            StringUtil.RetVar = MyMsg.xMsgBox(strMessage, strTitle, MsgBoxType, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If validationErrors.Count > 0 Then
            Update = validationErrors
        End If
    End Function
    ''' <summary>
    ''' Does nothing. Forms are written by UpdateTaxForm instead.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up each row's recipient by the key built from the encrypted TIN and writes the result
    ''' into Error. This overwrites the "1" and "2" status values. The lookup can match only if
    ''' Encrypt gives the same text each time for the same TIN, as in the FullName that
    ''' ValidateFields stores.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim sTin As String = String.Empty
        Dim firstName As String = String.Empty
        Dim lastName As String = String.Empty
        Dim ImportError As String = String.Empty
        Dim Key As String
        Try
            For j As Integer = 0 To DtImportedExcel.Rows.Count - 1
                sTin = DataEncryption.Encrypt(DtImportedExcel(j).Item("TIN").ToString)
                firstName = DtImportedExcel(j).Item("FIRSTNAME").ToString
                lastName = DtImportedExcel(j).Item("LASTNAME").ToString
                ' ImportError is always empty, so the trailing space is trimmed away. The key is
                ' encrypted TIN, first name and last name, with nothing cut.
                Key = sTin + " " + firstName + " " + lastName + " " + ImportError
                Key = Key.Trim()

                Dim args(2) As SqlClient.SqlParameter
                args(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                args(1) = New SqlClient.SqlParameter("@Number", Key)

                Dim dt As DataTable = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args).Tables(0)
                If dt.Rows.Count > 0 Then

                    ' Error now holds the recipient id that UpdateTaxForm reads. Rows without a
                    ' match get 0, so their status value is not read as a recipient id.
                    DtImportedExcel(j).Item("Error") = dt.Rows(0)(0)
                Else
                    DtImportedExcel(j).Item("Error") = "0"
                End If
            Next

        Catch ex As Exception
            ' A failure shows the message and stops the loop. Rows after it keep whatever
            ' DeleteExcelErrorData or Modify left in Error.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one 5498-SA form per row through a stored procedure, using the recipient id in Error
    ''' and a ClientId numbered per recipient. No return value is set, so it returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try

            For Each row In DtImportedExcel.Rows
                Dim IsHSA As Boolean = False
                Dim IsArcherHSA As Boolean = False
                Dim IsMaHSA As Boolean = False

                ' The Error column arrives here holding the recipient id written by PrepareData,
                ' or 0 for a row whose recipient it did not find, which gets no form. Any value
                ' that is not an integer makes CInt throw, which ends the loop. Rows before it
                ' have already been saved by their own stored procedure calls.
                Dim RecipientId As Integer = CInt(Trim(row.Item("Error").ToString))
                If RecipientId = 0 Then Continue For

                ' Takes the ClientId of the recipient's newest form, chosen by the highest Id.
                ' ClientId is compared as text only after it is parsed below.
                Dim newClientId As String = _Context.IrsFormData5498Sa.Where(
                    Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.Id).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()
                ' The next ClientId is one past the ClientId of this recipient's newest form,
                ' or 1 when the recipient has none. With an existing "2" the new form
                ' gets 3.
                If String.IsNullOrWhiteSpace(newClientId) Then
                    ' newClientId is a String, so the number 1 is stored as "1", and the sum below
                    ' is stored back as text in the same way.
                    newClientId = 1
                Else
                    ' A stored ClientId that is not an integer makes Parse throw. The Catch then
                    ' ends the whole loop.
                    newClientId = Integer.Parse(newClientId) + 1
                End If

                Dim param(17) As SqlClient.SqlParameter
                param(0) = New SqlClient.SqlParameter("@AccountNumber", StringUtil.GetLeft(row.Item("ACCOUNT_NO"), 20))
                ' Each amount is what ExcelUtil.GetAmount returns for the box, passed through
                ' GetLeft with 13.
                param(1) = New SqlClient.SqlParameter("@AmtTotalContributions", StringUtil.GetLeft(ExcelUtil.GetAmount(row.Item("BOX1")), 13))
                param(2) = New SqlClient.SqlParameter("@AmtContributionCurrentYear", StringUtil.GetLeft(ExcelUtil.GetAmount(row.Item("BOX2")), 13))
                param(3) = New SqlClient.SqlParameter("@AmtContributionNextYear", StringUtil.GetLeft(ExcelUtil.GetAmount(row.Item("BOX3")), 13))
                param(4) = New SqlClient.SqlParameter("@AmtRollover", StringUtil.GetLeft(ExcelUtil.GetAmount(row.Item("BOX4")), 13))
                param(5) = New SqlClient.SqlParameter("@AmtFairMarket", StringUtil.GetLeft(ExcelUtil.GetAmount(row.Item("BOX5")), 13))

                ' The text is assigned to a Boolean, so it is converted: empty becomes "False",
                ' and "true" in any case becomes True. Text such as "YES" cannot convert, so it
                ' throws and ends the loop.
                IsHSA = StringUtil.GetLeft(If(UCase(row.Item("HSA").ToString) = "", "False", UCase(row.Item("HSA").ToString)), 5)
                ' The three flags are checked in priority order and at most one ends up True. With
                ' HSA empty and both Archer_MSA and MA_MSA "TRUE", only the Archer flag is set.
                If Not IsHSA Then
                    IsArcherHSA = StringUtil.GetLeft(If(UCase(row.Item("Archer_MSA").ToString) = "", "False", UCase(row.Item("Archer_MSA").ToString)), 5)
                    If Not IsArcherHSA Then
                        IsMaHSA = StringUtil.GetLeft(If(UCase(row.Item("MA_MSA").ToString) = "", "False", UCase(row.Item("MA_MSA").ToString)), 5)
                    End If
                End If

                ' Slots 0 through 17 are all filled, with 17 set first and the rest following.
                param(17) = New SqlClient.SqlParameter("@IsHSA", IsHSA)
                param(6) = New SqlClient.SqlParameter("@IsArcherMSA", IsArcherHSA)
                param(7) = New SqlClient.SqlParameter("@IsMaMSA", IsMaHSA)



                param(8) = New SqlClient.SqlParameter("@IsEFIle", False)
                param(9) = New SqlClient.SqlParameter("@IsCorrected", "False")

                param(10) = New SqlClient.SqlParameter("@TaxYear", SoftwareTaxYear)
                param(11) = New SqlClient.SqlParameter("@IsFinished", "True")
                param(12) = New SqlClient.SqlParameter("@ClientId", newClientId)
                ' Parses Error again and gives the same value as RecipientId above.
                param(13) = New SqlClient.SqlParameter("@RecipientId", CInt(Trim(row.Item("Error").ToString)))
                param(14) = New SqlClient.SqlParameter("@IsVoid", "False")
                param(15) = New SqlClient.SqlParameter("@IsPrinted", "False")
                param(16) = New SqlClient.SqlParameter("@IsEdit", "False")

                Utilities.DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498Sa", param)
            Next
        Catch ex As Exception
            Dim strMessage As String = ex.Message
            Dim strTitle As String = "Save Tax Data"
            Dim MsgBoxType As MyMsg.FlagType = vbOKOnly + vbExclamation + vbDefaultButton1 + vbCritical
            StringUtil.RetVar = MyMsg.xMsgBox(strMessage, strTitle, MsgBoxType, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                ' Numeric text is taken as an Excel serial day number; Fix drops a time fraction.
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim dt As DateTime
                If DateTime.TryParse(dtStr, dt) Then
                    Return (dt.ToString("d"))
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Builds a RecipientVM and an IrsForm5498SaVM from one row and returns the validator's result,
    ''' whose keys carry a field list after "|". Beforehand it finds how many 5498-SA forms the
    ''' recipient already has, for ExsitingCount. The count stays 0 when neither the key lookup nor
    ''' the tax-id lookup finds the recipient.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow, RowinExcelCount As Integer) As Dictionary(Of String, String)


        ' Result Of Each Data Input Error Key New Failed Data
        Dim Key As String = String.Empty
        Dim vm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        vm.TaxId = drImportedExcel("TIN").ToString
        vm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        vm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        vm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        vm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        ' Entity
        vm.EntityAddress = New AddressInfo()
        vm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        vm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        vm.EntityAddress.City = drImportedExcel("CITY").ToString
        vm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
        vm.Phone.Number = drImportedExcel("PHONE").ToString
        ' An empty country code, which GetCountry returns for unknown codes, takes the PROVINCE
        ' and POSTALCODE columns.
        If UCase(vm.EntityAddress.CountryCode) = "US" Then
            vm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            vm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            vm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            vm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        ' The same plain-TIN key that ValidateExcelData uses for duplicates. Here it is used to
        ' find an existing recipient of this filer.
        Key = drImportedExcel("TIN").ToString + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString, 41) + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString, 41)
        Key = Key.Trim()

        Dim args(2) As SqlClient.SqlParameter
        args(0) = New SqlClient.SqlParameter("@FilerId", vm.ParentFilerVm.Id)
        args(1) = New SqlClient.SqlParameter("@Number", Key)

        Dim ds As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", args)

        Dim count As Integer = ds.Tables(0).Rows.Count
        If ds.Tables(0).Rows.Count > 0 Then
            Dim recipientId As String = String.Empty
            ' The recipient id is read from the column named "id", while Modify and PrepareData
            ' read column 0 by position.
            recipientId = ds.Tables(0).Rows(0).Item("id").ToString

            Dim paramRecipient(2) As SqlClient.SqlParameter
            paramRecipient(0) = New SqlClient.SqlParameter("@RecipientId", recipientId)
            paramRecipient(1) = New SqlClient.SqlParameter("@FormType", "5498-Sa")

            ' Replaces the recipient count with the number of 5498-SA forms that this recipient
            ' already has.
            count = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", paramRecipient).Tables(0).Rows.Count

        Else
            Dim paramRecipient(5) As SqlClient.SqlParameter
            ' This fallback searches by the encrypted TIN and the names passed through GetLeft,
            ' with an empty company name.
            paramRecipient(0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(drImportedExcel("TIN").ToString))
            paramRecipient(1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString, 41))
            paramRecipient(2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString, 41))
            paramRecipient(3) = New SqlClient.SqlParameter("@CompanyName", "")
            paramRecipient(4) = New SqlClient.SqlParameter("@FilerId", vm.ParentFilerVm.Id)


            Dim dsRecipient As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", paramRecipient)
            If dsRecipient.Tables(0).Rows.Count > 0 Then
                Dim paramUpdateRecipient(2) As SqlClient.SqlParameter
                paramUpdateRecipient(0) = New SqlClient.SqlParameter("@RecipientEntityId", dsRecipient.Tables(0).Rows(0).Item(0))
                paramUpdateRecipient(1) = New SqlClient.SqlParameter("@FullName", (DataEncryption.Encrypt(drImportedExcel("TIN").ToString) + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString, 41) + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString, 41)).Trim())

                ' Validation writes to the database here: a matching recipient entity gets, as
                ' its full name, the key PrepareData finds it by (encrypted TIN, first and last
                ' name) before the import is confirmed.
                Dim dsUpdateRecipient As DataSet = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramUpdateRecipient)

                ' The first column of the UpdateRecipient result is taken as the recipient id for
                ' the form count.
                If dsUpdateRecipient.Tables(0).Rows.Count > 0 Then
                    Dim paramRecipient5498SA(2) As SqlClient.SqlParameter
                    paramRecipient5498SA(0) = New SqlClient.SqlParameter("@RecipientId", dsUpdateRecipient.Tables(0).Rows(0).Item(0))
                    paramRecipient5498SA(1) = New SqlClient.SqlParameter("@FormType", "5498-Sa")
                    count = Utilities.DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", paramRecipient5498SA).Tables(0).Rows.Count
                End If
            End If

        End If

        Dim frm As New IrsForm5498SaVM(vm)
        frm.AccountNumber = drImportedExcel("ACCOUNT_NO").ToString
        frm.AmtTotalContributions = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 13)
        frm.AmtContributionCurrentYear = StringUtil.GetLeft(drImportedExcel("BOX2").ToString, 13)
        frm.AmtContributionNextYear = StringUtil.GetLeft(drImportedExcel("BOX3").ToString, 13)
        frm.AmtRollover = StringUtil.GetLeft(drImportedExcel("BOX4").ToString, 13)
        frm.AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX5").ToString, 13)
        ' Boolean.Parse accepts only True or False text, in any case and with surrounding spaces.
        ' Any other result of BooleanCheck throws, and ValidateExcelData's Catch then marks the
        ' remaining rows.
        frm.IsHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("HSA").ToString.ToUpper))
        ' Both counts go to the validator: forms already stored for the recipient, and earlier
        ' rows in the sheet with the same key.
        frm.ExsitingCount = count
        frm.RowinExcelCount = RowinExcelCount
        ' The same priority as in UpdateTaxForm: Archer_MSA is read only when HSA is false, and
        ' MA_MSA only when both are false.
        If Not frm.IsHSA Then
            frm.IsArcherHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("Archer_MSA").ToString.ToUpper))
            If Not frm.IsArcherHSA Then
                frm.IsMaHSA = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("MA_MSA").ToString.ToUpper))
            End If
        End If

        Dim validator As New LanraNix.TaxSoftware.ViewModel.Validation.FormValidation._5498SaValidator
        Return validator.ValidImport(frm)
    End Function
End Class
