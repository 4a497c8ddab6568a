Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Threading
Imports DocumentFormat.OpenXml.Packaging

''' <summary>
''' Imports an Excel 5498 template into DtImportedExcel, validates each row, and writes recipients
''' and 5498 form data to the database through stored procedures and the shared _Context. The Error
''' column of DtImportedExcel means different things as the import moves on. It first holds
''' validation text starting with "Error |", or "Blank". DeleteExcelErrorData then turns it into
''' status "1" or "2". Modify and Update write a recipient id into it, and PrepareData writes a
''' recipient id or "0".
''' </summary>
Public Class ExcelImport5498VM
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model passed to every RecipientVM built in ValidateFields, Modify and Update, so
    ''' it must be set through SetVmMdiHost before those methods run.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts Object but converts with CType, so any value that is not an MdiHostVM throws
    ''' InvalidCastException here.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(value As Object)
            _currMdiHostVm = CType(value, MdiHostVM)
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient() As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

#Region "Data Members"

    ''' <summary>
    ''' The sheet name is used in the OLE DB query as [5498$...]. It is also the FileType stamped on
    ''' every imported row and shown in the wrong-template message.
    ''' </summary>
    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Number of spreadsheet rows above the data. GetExcelData adds it to the requested record
    ''' count to find the last row of the range, and RemoveImportInstructionRows uses it to decide
    ''' how many rows to drop.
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

#Region "Data Members Properties"

    Protected Overrides Property NameOfExcelWorksheet As Object
        Get
            Return _NameOfExcelWorksheet
        End Get
        Set(value As Object)
            _NameOfExcelWorksheet = value
        End Set
    End Property

    Protected Property CountOfInstructionRows As Object
        Get
            Return _CountOfInstructionRows
        End Get
        Set(value As Object)
            _CountOfInstructionRows = value
        End Set
    End Property

    Protected Property FirstRow As String
        Get
            Return _FirstRow
        End Get
        Set(ByVal value As String)
            _FirstRow = value
        End Set
    End Property

    Protected Property StartCell As String
        Get
            Return _StartCell
        End Get
        Set(ByVal value As String)
            _StartCell = value
        End Set
    End Property

    Protected Property EndCell As String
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
    ''' Sets the defaults: sheet 5498, one instruction row (the header row that HDR=YES turns into
    ''' column names), and a read range starting at A1.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)

        NameOfExcelWorksheet = "5498"
        CountOfInstructionRows = 1
        FirstRow = "A1:AM1"
        StartCell = "A1"

    End Sub 'New

    Protected Overrides Sub SetSettings()
    End Sub


    ''' <summary>
    ''' Copies the chosen workbook to Temp\excel.xlsx under the application folder and checks its
    ''' Title. It then reads the requested number of rows through the ACE OLE DB provider into
    ''' DtImportedExcel and adds the columns the later steps need. The result is an empty string on
    ''' success or a message for the user. excelDataTable is assigned only on the success path, with
    ''' the result of DeleteExtraNum.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        ' This handler catches only OleDbException. Other failures, such as from FileCopy or Kill,
        ' propagate to the caller.
        Try

            'Set your Temp file destination
            Dim Root As String = "Temp"
            ' The Temp folder is not created here. A copy into a missing folder fails, and that
            ' failure is not caught by the handler below.
            Dim MainDirectory As String = My.Application.Info.DirectoryPath + "\" + Root + "\"

            'Move the file to a Temp Dir
            FileCopy(excelFileLocation, MainDirectory & "excel.xlsx")

            'Import file from Temp Dir
            MainDirectory &= "excel.xlsx"

            'If the Template is not correct then we should error out
            Dim dataDoc As SpreadsheetDocument
            Try
                ' The package is opened read-only just to read its Title. It is closed on both
                ' branches before the OLE DB connection opens the same file.
                dataDoc = SpreadsheetDocument.Open(MainDirectory, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            'Check if the template is correct or we error out
            Dim sheetTitle = dataDoc.PackageProperties.Title
            ' A workbook with no Title property is treated as not being the template.
            If sheetTitle Is Nothing Then
                dataDoc.Close()
                Return "Please get the template and try again."
            Else
                dataDoc.Close()
                ' The template is recognized only by a Title that contains "2017".
                If Not sheetTitle.ToString.Contains("2017") Then
                    Return "Please get the template and try again."
                End If
            End If

            ' Builds the last cell of the read range. The row number is the request plus
            ' CountOfInstructionRows because the first row holds the headers. Example: 50 records
            ' requested gives AL51, so rows 2 to 51 hold the 50 data rows.
            EndCell = "AL" 'NOTE to change based on the number of columns you have ie: F'
            EndCell &= (CountOfRecordsRequested + CountOfInstructionRows)
            ' HDR=YES makes the first row of the range into column names (TIN, FIRSTNAME, BOX1 and
            ' so on), which every later method looks up by name.
            Dim objConn As OleDbConnection = New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", MainDirectory))

            ' This check runs after EndCell is built. A zero request returns here before any query
            ' runs.
            If CountOfRecordsRequested = 0 Then
                Return "Please enter the total number of records that you want to import."
            End If

            ' For 50 records this gives SELECT * FROM [5498$A1:AL51].
            Dim strSheet As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)

            Dim cmd As OleDbDataAdapter
            Try
                cmd = New OleDbDataAdapter(strSheet, objConn)
                ' The table is cleared first so that a second import does not append to the rows
                ' of an earlier file.
                DtImportedExcel.Clear()
                cmd.Fill(DtImportedExcel)
            Catch ex As Exception
                ' A failed fill, for example when the workbook has no sheet named 5498, is
                ' reported as the wrong template.
                Return "Please choose a " + NameOfExcelWorksheet + " template."
            End Try

            ' A range that gives no data rows is reported as an incorrect file.
            If DtImportedExcel.Rows.Count = 0 Then
                Return "This Excel file is not a corrrect file."
            End If

            ' Order matters here. Instruction rows are removed first, then the status columns are
            ' added to DtImportedExcel, then DtError gets its schema.
            RemoveImportInstructionRows()

            CreateImportDataTableFields()

            CreateImportDataErrors()

            'Delete the extra rows from DataGridView and count
            excelDataTable = DeleteExtraNum(DtImportedExcel)

            'Delete Temp file
            Kill(MainDirectory)

        Catch exOleDB As OleDbException
            ' This specific provider error code is reported as the workbook still being open. Any
            ' other OLE DB error returns its own message.
            If exOleDB.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", exOleDB.Message)
            End If
        End Try
        Return String.Empty
    End Function 'GetExcelData

    ''' <summary>
    ''' Queries lkupCountries for the given code. When the query succeeds, the value returned is the
    ''' input code itself. When it throws, the result is an empty string; this includes no matching
    ''' row, where FirstOrDefault gives Nothing before ToString. ValidateExcelData stores whichever
    ''' value comes back in COUNTRYCODE.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String

        Try
            Dim name = (From form In _Context.lkupCountries
                        Where form.Code = CountryCode
                        Select countryName = form.Name).FirstOrDefault.ToString

            Return CountryCode

        Catch ex As Exception
            Return String.Empty

        End Try


    End Function 'GetCountry

    ''' <summary>
    ''' With CountOfInstructionRows = 1 the loop runs from -1 down to 0, so no rows are removed,
    ''' because HDR=YES has already used up the single header row. With a value of 3 it would remove
    ''' index 1 and then index 0. It walks backward because RemoveAt shifts later rows down.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        'Get rid of the instruction rows.  We need to do this BACKWARDS!!
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty

    End Function 'RemoveImportInstructionRows

    ''' <summary>
    ''' Adds the status columns that ValidateExcelData fills: Error, ClientId, the flag columns,
    ''' TaxYear, FilerId and FileType. The guard is the Error column alone, so a repeat call adds
    ''' nothing. A sheet that already has its own Error header would get none of these columns.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return (String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields"))
        End If

        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "ClientId",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "isVoid",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsCorrected",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "TaxYear",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsPrinted",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsEfile",
                .DataType = GetType(String)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "IsFinished",
                .DataType = GetType(String)
            })
            ' FilerId is the only integer column. ValidateExcelData fills it with CurrFilerVm.Id.
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(Integer)
            })
            DtImportedExcel.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            })
        End If
        Return String.Empty

    End Function 'CreateImportDataTableFields 

    ''' <summary>
    ''' Gives DtError the columns GetImportErrorData copies into. It is guarded by Error, so the
    ''' schema is added once per DtError instance.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "TIN",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FIRSTNAME",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "LASTNAME",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ADDRESS1",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ADDRESS2",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "CITY",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "STATE",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "ZIP",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            })
        End If
        Return String.Empty
    End Function 'CreateImportDataErrors 

    ''' <summary>
    ''' Deletes all IrsFormData5498 rows of the current filer through DeleteFormsByFiler. The catch
    ''' rethrows, so any failure reaches the caller unchanged.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParameters(2) As SqlParameter
            sqlParameters(0) = New SqlParameter("@FormTable", "IrsFormData5498")
            sqlParameters(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", sqlParameters)

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Processes the table row by row. For each row it defaults COUNTRYCODE to US, validates the
    ''' row through ValidateFields, and writes every message into Error as "Error |msg1|msg2|". Rows
    ''' with no names and no messages are then dropped. All surviving rows, valid or not, get the
    ''' same fixed status values. On an exception the message is shown, written to unprocessed rows,
    ''' and returned.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim i As Integer
        Try
            Dim RowsCount As Integer = DtImportedExcel.Rows.Count - 1


            For i = 0 To RowsCount
                ' StrErrorResult is shared by all rows. It is reset here so that one row's
                ' messages do not carry into the next.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                'If there is no value in excel file, set empty value as required in the program.

                If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString = String.Empty Then
                    ' An empty country becomes US, which makes ValidateFields, Modify and Update
                    ' read STATE and ZIP instead of PROVINCE and POSTALCODE.
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString)
                End If


                ' Builds a RecipientVM and an IrsForm5498VM from the row and collects the
                ' validator's messages. Nothing is saved.
                Dim validationErrors As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))


                For Each validationError As KeyValuePair(Of String, String) In validationErrors


                    ' Keys are expected as text, a "|", then comma-separated column names, and
                    ' only the part after the first "|" is used. A key with no "|" throws, and the
                    ' catch below ends the whole loop.
                    Dim fieldNames As String() = validationError.Key.Split("|")(1).Split(",")

                    For Each fieldName As String In fieldNames
                        ' Column names the table lacks are ignored. Each name that does exist
                        ' appends the message again. For example, a key naming TIN,ZIP with
                        ' message M writes "Error |M|M|" when both columns exist.
                        If DtImportedExcel.Columns.Contains(fieldName) Then

                            ' The following Data will show an error, but will chew up the cell to display other errors
                            StrValidationResult = validationError.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            ' Error is written only once at least one message matched. A row that
                            ' passes keeps an empty Error, and DeleteExcelErrorData later keeps
                            ' exactly those rows.
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult

                        End If
                    Next
                Next

                ' Sometimes just showing a blank row message was too confusing. This code removes the blank row from the data
                ' table and may make you wonder why the row is missing. This code really should be opt-in.
                ' Marking the Error field with the work "Blank" allows us to remove these rows from the grid
                If DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(i).Item("LASTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(i).Item("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("TIN") = "Blank"
                    DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
                End If


            Next
            Thread.Sleep(100)


            ' Walks backward so that RemoveAt does not shift rows that have not yet been checked.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If (DtImportedExcel.Rows(i).Item("Error").ToString = "Blank") Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' ClientId "1" is the value Modify and Update require before they process a row.
            ' FileType takes the sheet name 5498.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i).Item("IsVoid") = "False"
                DtImportedExcel.Rows(i).Item("IsCorrected") = "False"
                DtImportedExcel.Rows(i).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(i).Item("IsPrinted") = "False"
                DtImportedExcel.Rows(i).Item("ClientId") = "1"
                DtImportedExcel.Rows(i).Item("IsEfile") = "False" 'New Added Column
                DtImportedExcel.Rows(i).Item("IsFinished") = "True"
                DtImportedExcel.Rows(i).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i).Item("FileType") = NameOfExcelWorksheet

            Next

            ' Sorting changes only DefaultView, for example what a bound grid shows. The row order
            ' of DtImportedExcel, which later index loops use, is unchanged.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

            Thread.Sleep(100)
            Thread.Sleep(100)

        Catch ex As Exception
            Dim Message$ = ex.Message
            Dim CompanyNm As String = "Excel Data Validation"
            ' The message is shown to the user and is also the method's return value.
            StringUtil.RetVar = MyMsg.xMsgBox(Message, CompanyNm, MyMsg.FlagType.Critical, MyMsg.DefaultButton.None)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                ' Starts at i, the loop index when the exception happened. Rows that already carry
                ' a message keep it, and only empty ones get the exception text.
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return Message
        End Try
    End Function 'ValidateExcelData


    ''' <summary>
    ''' Rebuilds DtError from the rows whose Error begins with "Error", the prefix ValidateExcelData
    ''' writes, copying the identity and address columns. It must run before DeleteExcelErrorData,
    ''' which removes those rows from DtImportedExcel. excelErrorTable receives the DtError
    ''' reference, so the caller and this class share the same table.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()

            Dim dr As DataRow
            Dim ErrorCount As Integer = DtImportedExcel.Rows.Count - 1
            dr = DtError.NewRow()
            Dim ErrorMessage As String
            For i As Integer = 0 To ErrorCount
                ErrorMessage = String.Empty
                ErrorMessage = DtImportedExcel.Rows(i).Item("Error").ToString()
                ' An empty Error, meaning a valid row, fails the length test first, so Substring
                ' is not reached for it.
                If Not ErrorMessage.Length <= 0 AndAlso ErrorMessage.Substring(0, 5) = "Error" Then
                    dr = DtError.NewRow()

                    dr.Item("FilerId") = DtImportedExcel.Rows(i).Item("FilerId")
                    dr.Item("TIN") = DtImportedExcel.Rows(i).Item("TIN").ToString()
                    dr.Item("FIRSTNAME") = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString()
                    dr.Item("LASTNAME") = DtImportedExcel.Rows(i).Item("LASTNAME").ToString()
                    dr.Item("ADDRESS1") = DtImportedExcel.Rows(i).Item("ADDRESS1").ToString()
                    dr.Item("ADDRESS2") = DtImportedExcel.Rows(i).Item("ADDRESS2").ToString()
                    dr.Item("CITY") = DtImportedExcel.Rows(i).Item("CITY").ToString()
                    dr.Item("STATE") = DtImportedExcel.Rows(i).Item("STATE").ToString()
                    dr.Item("ZIP") = DtImportedExcel.Rows(i).Item("ZIP").ToString()
                    dr.Item("FileType") = DtImportedExcel.Rows(i).Item("FileType").ToString()
                    dr.Item("Error") = DtImportedExcel.Rows(i).Item("Error").ToString()
                    DtError.Rows.Add(dr)
                End If
            Next
            ' Return error schedule
            excelErrorTable = DtError
            Thread.Sleep(100)
        Catch ex As Exception
            Dim Message$ = ex.Message
            Dim CompanyNm As String = "Excel Data Error"
            ' Failures are only shown. The method returns an empty string in every case.
            StringUtil.RetVar = MyMsg.xMsgBox(Message, CompanyNm, MyMsg.FlagType.Critical, MyMsg.DefaultButton.None)
        End Try
        Return String.Empty
    End Function 'GetImportErrorData 

    ''' <summary>
    ''' Turns Error from validation text into a status. Rows with any Error text are removed and the
    ''' rest are set to "1". Each row whose recipient number "TIN FIRSTNAME LASTNAME" already exists
    ''' for the filer is then set to "2". Modify and Update process only rows still marked "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Walks backward so that a removal does not skip the row that moves into the freed index.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1

            If DtImportedExcel.Rows(i).Item("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i).Item("Error") = "1"
        Next

        Dim TIN As String = String.Empty
        Dim FIRSTNAME As String = String.Empty
        Dim LASTNAME As String = String.Empty
        Dim FULLNAME As String = String.Empty
        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(i).Item("TIN").ToString()

                FIRSTNAME = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString()
                LASTNAME = DtImportedExcel.Rows(i).Item("LASTNAME").ToString()
                ' Trim handles missing names. TIN 123456789 with empty first and last names gives
                ' "123456789  ", which trims to "123456789". This is the same key shape
                ' PrepareData passes as @Number.
                Dim name As String = TIN & " " & FIRSTNAME & " " & LASTNAME
                name = name.Trim()

                Dim sqlParameters2(2) As SqlParameter
                sqlParameters2(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParameters2(1) = New SqlParameter("@Number", name)
                ' Only whether GetRecipientIdByFilerAndNo returns any row matters here.
                ' PrepareData reads the id itself later.
                Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters2)
                ' date from DB
                If ds.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i).Item("Error") = "2"
                End If
            Next

        Catch ex As Exception
            ' A lookup failure is shown in a message box. Rows after the failing one keep status
            ' "1".
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the filer's stored ErrorExcels with the current DtError. The old rows are removed
    ''' and saved outside the Try, so a failure there reaches the caller. Each DtError row is then
    ''' added and saved one at a time.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()
        Try

            Dim DtCount As Integer = DtError.Rows.Count - 1
            Dim EntityError As ErrorExcel
            Dim RecordCountPerFiler As Integer = 0
            ' Iterates DtError from the end, so RecordCountPerFiler numbers rows in reverse. With
            ' 3 error rows, index 2 gets 1 and index 0 gets 3.
            For i As Integer = DtCount To 0 Step -1
                RecordCountPerFiler = RecordCountPerFiler + 1
                EntityError = New ErrorExcel()
                EntityError.FilerId = CurrFilerVm.Id.ToString()
                EntityError.RecordCountPerFiler = RecordCountPerFiler
                EntityError.TaxId = DtError.Rows(i)("TIN").ToString()
                EntityError.FirstName = DtError.Rows(i)("FIRSTNAME").ToString()
                EntityError.LastName = DtError.Rows(i)("LASTNAME").ToString()
                EntityError.Address1 = DtError.Rows(i)("ADDRESS1").ToString()
                EntityError.Address2 = DtError.Rows(i)("ADDRESS2").ToString()
                EntityError.City = DtError.Rows(i)("CITY").ToString()
                EntityError.State = DtError.Rows(i)("STATE").ToString()
                EntityError.Zip = DtError.Rows(i)("ZIP").ToString()
                EntityError.FileType = DtError.Rows(i)("FileType").ToString()
                EntityError.ValidationError = DtError.Rows(i)("Error").ToString()

                _Context.ErrorExcels.Add(EntityError)

                ' Saving inside the loop commits each entity as it is added. A failure partway is
                ' only shown in a message box, and entities saved before it stay stored.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next


            Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function


    ''' <summary>
    ''' Handles each row with status "1" and ClientId "1" and builds a RecipientVM from it. The
    ''' recipient is first looked up by number; if found, it is updated. Otherwise the entity is
    ''' looked up by encrypted tax id and names, and when one is found UpdateRecipient links it to
    ''' the full name. Either way the result is written through recipientVm.Update. Matched rows get
    ''' the recipient id written into Error.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As New Dictionary(Of String, String)
        Dim errors2 As New Dictionary(Of String, String)
        Try
            Dim currentTin As String = String.Empty
            Dim currentName As String = String.Empty
            Dim currentIndex As Integer = 0
            Dim senderrors As String = String.Empty
            For Each row In DtImportedExcel.Rows
                senderrors = row.ToString().Split("|")(0)
                ' Rows marked "2" by DeleteExcelErrorData, whose recipient number already exists,
                ' are skipped here.
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then

                    'validate client 2 here, ignore erroer code "1"
                    currentIndex = 0
                    currentTin = StringUtil.GetLeft(row("TIN"), 11)

                    Dim recipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With recipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)

                        ' The country code chooses the columns for state and postal code: US reads
                        ' STATE and ZIP, and any other code reads PROVINCE and POSTALCODE.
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

                        ' Description gets the untrimmed key. The lookup below uses the trimmed
                        ' form.
                        currentName = currentTin & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41)
                        .Description = currentName
                    End With

                    'Check existence of current record by recipient number, it is combined by "tin firstname lastname"
                    currentName = currentTin & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41)
                    currentName = currentName.Trim()

                    Dim sqlParameters2(2) As SqlParameter
                    sqlParameters2(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters2(1) = New SqlParameter("@Number", currentName)

                    Dim ds As DataSet
                    Dim dt2 As DataTable
                    ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters2)
                    dt2 = ds.Tables(0)

                    ' A match by recipient number: column 0 of dt2 is the recipient id and column
                    ' 1 the business entity id. Both are copied onto the view model before Update
                    ' is called.
                    If dt2.Rows.Count > 0 Then
                        row("Error") = dt2.Rows(0)(0)

                        recipientVm.Id = dt2.Rows(0)(0)
                        recipientVm.BusinessEntityId = dt2.Rows(0)(1)

                        recipientVm.Update()
                    Else
                        'Find the entity id by tax id first
                        Dim sqlParameters(5) As SqlParameter
                        ' The TIN is passed through DataEncryption.Encrypt before this lookup, so
                        ' the procedure receives the value that Encrypt produces, not the plain
                        ' text.
                        sqlParameters(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(currentTin))
                        sqlParameters(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                        sqlParameters(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParameters(3) = New SqlParameter("@CompanyName", "")
                        sqlParameters(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dsEntity As DataSet
                        Dim dt As DataTable
                        dsEntity = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParameters)
                        dt = dsEntity.Tables(0)
                        ' When an entity matches, UpdateRecipient is called with its id and the
                        ' full name, and the first cell it returns becomes the recipient id. With
                        ' no match the view model keeps the Id 0 it was constructed with when
                        ' Update runs below.
                        If dt.Rows.Count > 0 Then
                            Dim sqlParameters3(2) As SqlParameter
                            sqlParameters3(0) = New SqlParameter("@RecipientEntityId", dt.Rows(0)(0))
                            sqlParameters3(1) = New SqlParameter("@FullName", currentName)
                            Dim ds2 As DataSet
                            Dim dtRecipient As DataTable
                            ds2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParameters3)
                            dtRecipient = ds2.Tables(0)
                            row("Error") = dtRecipient.Rows(0)(0)
                            recipientVm.Id = dtRecipient.Rows(0)(0)
                            recipientVm.BusinessEntityId = dt.Rows(0)(0)
                        End If
                        recipientVm.Update()
                    End If
                    currentIndex += 1
                End If
            Next

            ' Commits whatever the shared _Context tracked during the loop, once all rows are
            ' done.
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception

            Dim Message$ = ex.Message
            Dim CompanyNm As String = "Save Recipient Records"
            ' A failure ends the loop at that row and is shown under the "Save Recipient Records"
            ' title.
            StringUtil.RetVar = MyMsg.xMsgBox(Message, CompanyNm, MyMsg.FlagType.Critical, MyMsg.DefaultButton.None)

        End Try


        If errors.Count > 0 Then
            Return errors
        End If

    End Function


    ''' <summary>
    ''' Does the same work as Modify. Rows with status "1" and ClientId "1" are matched by recipient
    ''' number, then by encrypted tax id and names, and written through RecipientVM.Update. Each
    ''' matched row's Error becomes the recipient id.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As New Dictionary(Of String, String)
        Dim errorsTIN As New Dictionary(Of String, String)
        Try
            Dim currentTin As String = String.Empty
            Dim currentName As String = String.Empty
            Dim currentIndex As Integer = 0
            Dim senderrors As String = String.Empty
            For Each row In DtImportedExcel.Rows
                senderrors = row.ToString().Split("|")(0)
                ' Only rows still marked "1" by DeleteExcelErrorData, and stamped with ClientId
                ' "1" by ValidateExcelData, are handled.
                If row("Error") = "1" AndAlso row("ClientId") = "1" Then

                    'validate client 2 here, ignore erroer code "1"
                    currentIndex = 0
                    currentTin = StringUtil.GetLeft(row("TIN"), 11)

                    Dim recipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With recipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(row("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(row("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(row("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(row("COUNTRYCODE"), 2)

                        ' US reads STATE and ZIP; any other country code reads PROVINCE and
                        ' POSTALCODE.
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

                        currentName = currentTin & " " & StringUtil.GetLeft(row("FIRSTNAME"), 41) & " " & StringUtil.GetLeft(row("LASTNAME"), 41)
                        .Description = currentName
                    End With
                    ' The key is trimmed only after Description was set, so Description keeps any
                    ' trailing spaces left by empty names.
                    currentName = currentName.Trim()
                    'Check existence of current record by recipient number, it is combined by "tin firstname lastname"
                    Dim sqlParameters2(2) As SqlParameter
                    sqlParameters2(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    sqlParameters2(1) = New SqlParameter("@Number", currentName)

                    Dim ds As DataSet
                    Dim dt2 As DataTable

                    ds = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters2)
                    dt2 = ds.Tables(0)

                    ' Found by number: the first two cells are the recipient id and the business
                    ' entity id, and both are copied onto the view model before Update.
                    If dt2.Rows.Count > 0 Then

                        row("Error") = dt2.Rows(0)(0)
                        recipientVm.Id = dt2.Rows(0)(0)
                        recipientVm.BusinessEntityId = dt2.Rows(0)(1)

                        recipientVm.Update()
                    Else
                        'Find the entity id by tax id first
                        Dim sqlParameters(5) As SqlParameter
                        ' The lookup by tax id receives the TIN after DataEncryption.Encrypt,
                        ' together with the first and last names.
                        sqlParameters(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(currentTin))
                        sqlParameters(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(row("FIRSTNAME"), 41))
                        sqlParameters(2) = New SqlParameter("@LastName", StringUtil.GetLeft(row("LastName"), 41))
                        sqlParameters(3) = New SqlParameter("@CompanyName", "")
                        sqlParameters(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim dsEntity As DataSet
                        Dim dt As DataTable

                        dsEntity = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", sqlParameters)
                        dt = dsEntity.Tables(0)

                        ' Without a matching entity, Id stays 0 and Error stays "1" for this row
                        ' when Update runs below.
                        If dt.Rows.Count > 0 Then
                            Dim sqlParameters3(2) As SqlParameter
                            sqlParameters3(0) = New SqlParameter("@RecipientEntityId", dt.Rows(0)(0))
                            sqlParameters3(1) = New SqlParameter("@FullName", currentName)

                            Dim ds2 As DataSet
                            Dim dtRecipient As DataTable

                            ds2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", sqlParameters3)
                            dtRecipient = ds2.Tables(0)

                            row("Error") = ds2.Tables(0).Rows(0)(0)

                            recipientVm.Id = dtRecipient.Rows(0)(0)
                            recipientVm.BusinessEntityId = dt.Rows(0)(0)
                        End If

                        recipientVm.Update()

                    End If

                    currentIndex += 1

                End If
            Next

            ' Commits the shared _Context once, after the loop.
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception

            Dim Message$ = ex.Message
            Dim CompanyNm As String = "Save Recipient Records"
            StringUtil.RetVar = MyMsg.xMsgBox(Message, CompanyNm, MyMsg.FlagType.Critical, MyMsg.DefaultButton.None)

        End Try


        If errors.Count > 0 Then
            Return errors
        End If

    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return String.Empty
    End Function


    ''' <summary>
    ''' Looks up the recipient id by number for every remaining row through
    ''' GetRecipientIdByFilerAndNo and stores it in Error. Rows with no recipient get "0". It must
    ''' run after Modify or Update and before UpdateTaxForm, which reads Error as that id.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim DtCount As Integer = DtImportedExcel.Rows.Count - 1

            For i As Integer = 0 To DtCount Step 1
                Dim CurrTIN As String = DtImportedExcel.Rows(i)("TIN").ToString()
                Dim CurrFirstName As String = DtImportedExcel.Rows(i)("FIRSTNAME").ToString()
                Dim CurrLastName As String = DtImportedExcel.Rows(i)("LASTNAME").ToString()
                ' Builds the same trimmed "TIN FIRSTNAME LASTNAME" key that DeleteExcelErrorData
                ' uses.
                Dim name As String = CurrTIN & " " & CurrFirstName & " " & CurrLastName
                name = name.Trim()

                Dim sqlParameters(2) As SqlParameter
                sqlParameters(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                sqlParameters(1) = New SqlParameter("@Number", name)

                Dim dt As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", sqlParameters).Tables(0)

                If dt.Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = dt.Rows(0)(0)
                Else
                    ' No recipient found: 0, so the row's status is not read as a recipient id.
                    DtImportedExcel.Rows(i)("Error") = "0"
                End If

            Next
        Catch ex As Exception
            ' A failure is shown in a message box. Rows after the failing one keep the Error value
            ' they had before.
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Saves one 5498 form per row through SaveForm5498, using the recipient id that PrepareData
    ''' stored in Error. Rows whose id is 0 are skipped. The ClientId sent is one more than the
    ''' ClientId of the recipient's form with the highest Id, or 1 when the recipient has no form
    ''' yet.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)

        Try
            For Each row In DtImportedExcel.Rows
                ' The Error text is converted to Integer implicitly. Text that is not a number
                ' throws, which ends the loop in the catch.
                Dim recipientId As Integer = Trim(row("Error").ToString())
                If recipientId = 0 Then Continue For
                Dim newclientid = (From form In _Context.IrsFormData5498
                                   Where form.RecipientId = recipientId
                                   Order By form.Id Descending
                                   Take 1
                                   Select form.ClientId).FirstOrDefault

                ' Example: if the recipient's form with the highest Id has ClientId "3", this form
                ' gets 4. With no earlier form it gets 1.
                If String.IsNullOrWhiteSpace(newclientid) Then
                    newclientid = 1
                Else
                    newclientid = Integer.Parse(newclientid) + 1
                End If

                Dim senderrors As String = row.ToString().Split("|")(0)


                ' For checkbox columns, an empty cell is sent as "False" and any other value as
                ' its upper-cased text, passed through GetLeft with 5. TaxYear comes from
                ' _BaseVM.SoftwareTaxYear, not from the TaxYear column stamped on the row.
                Dim sqlParameters = {
                New SqlParameter("@IsEFIle", "False"),
                New SqlParameter("@RecipientId", Trim(row("Error").ToString())),
                New SqlParameter("@AmtIraContributions", StringUtil.GetLeft(row("BOX1"), 14)),
                New SqlParameter("@AmtRollover", StringUtil.GetLeft(row("BOX2"), 14)),
                New SqlParameter("@AmtRothIraConversion", StringUtil.GetLeft(row("BOX3"), 14)),
                New SqlParameter("@AmtRecharacterized", StringUtil.GetLeft(row("BOX4"), 14)),
                New SqlParameter("@AmtFairMarket", StringUtil.GetLeft(row("BOX5"), 14)),
                New SqlParameter("@AmtLifeInsurance", StringUtil.GetLeft(row("BOX6"), 14)),
                New SqlParameter("@IsIRA", StringUtil.GetLeft(If(UCase(row("BOX7_IRA").ToString()) = "", "False", UCase(row("BOX7_IRA").ToString())), 5)),
                New SqlParameter("@IsSEP", StringUtil.GetLeft(If(UCase(row("BOX7_SEP").ToString()) = "", "False", UCase(row("BOX7_SEP").ToString())), 5)),
                New SqlParameter("@IsSIMPLE", StringUtil.GetLeft(If(UCase(row("BOX7_SIMPLE").ToString()) = "", "False", UCase(row("BOX7_SIMPLE").ToString())), 5)),
                New SqlParameter("@IsRothIRA", StringUtil.GetLeft(If(UCase(row("BOX7_ROTH_IRA").ToString()) = "", "False", UCase(row("BOX7_ROTH_IRA").ToString())), 5)),
                New SqlParameter("@AmtSEP", StringUtil.GetLeft(row("BOX8"), 14)),
                New SqlParameter("@AmtSIMPLE", StringUtil.GetLeft(row("BOX9"), 14)),
                New SqlParameter("@AmtRothIRA", StringUtil.GetLeft(row("BOX10"), 14)),
                New SqlParameter("@IsRMD", StringUtil.GetLeft(If(UCase(row("BOX11").ToString()) = "", "False", UCase(row("BOX11").ToString())), 5)),
                New SqlParameter("@DateRMD", GetDateTimeStr(row("BOX12A").ToString())),
                New SqlParameter("@AmtRMD", StringUtil.GetLeft(row("BOX12B"), 14)),
                New SqlParameter("@AmtPostponed", StringUtil.GetLeft(row("BOX13A"), 14)),
                New SqlParameter("@YearPostponed", StringUtil.GetLeft(row("BOX13B"), 4)),
                New SqlParameter("@CodePostponed", StringUtil.GetLeft(row("BOX13C"), 2)),
                New SqlParameter("@AmtRepayments", StringUtil.GetLeft(row("BOX14A"), 14)),
                New SqlParameter("@CodeRepayments", UCase(StringUtil.GetLeft(row("BOX14B"), 2))),
                New SqlParameter("@AmtAssetFairMarket", StringUtil.GetLeft(row("BOX15A"), 14)),
                New SqlParameter("@CodeAsset", UCase(StringUtil.GetLeft(row("BOX15B"), 2))),
                New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear),
                New SqlParameter("@IsFinished", "True"),
                New SqlParameter("@ClientId", newclientid),
                New SqlParameter("@IsVoid", "False"),
                New SqlParameter("@IsPrinted", "False"),
                New SqlParameter("@IsCorrected", "False"),
                New SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20)),
                New SqlParameter("@IsEdit", "False")}
                ' Each row is sent in its own call, and calls made before a failure are not undone
                ' here. A failure shows the message and returns Nothing.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm5498", sqlParameters)

            Next
        Catch ex As Exception
            Dim Message$ = ex.Message
            Dim CompanyNm As String = "Save Tax Data"
            StringUtil.RetVar = MyMsg.xMsgBox(Message, CompanyNm, MyMsg.FlagType.Critical, MyMsg.DefaultButton.None)

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Normalizes the BOX12A cell. A numeric value is treated as an OLE Automation date: its
    ''' whole-number part goes to DateTime.FromOADate, the result is converted with CStr, and any
    ''' fraction is dropped. Other text is parsed with DateTime.TryParse in the current culture and
    ''' formatted with the short-date pattern "d". Text that does not parse comes back unchanged,
    ''' and empty input gives an empty string.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrEmpty(dtStr) Then
            If IsNumeric(dtStr) Then
                Return CStr(DateTime.FromOADate(System.Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d")))
            Else
                Dim dtTime As DateTime
                If (DateTime.TryParse(dtStr, dtTime)) Then
                    Return dtTime.ToString("d")
                Else
                    Return dtStr
                End If
            End If
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' Maps one imported row onto a fresh RecipientVM and IrsForm5498VM, reading the same columns
    ''' the later save steps read. Returns the dictionary from _5498Validator.ValidImport, whose
    ''' keys ValidateExcelData splits on "|" and ",". Nothing is written to the database.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim recipientVm = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        recipientVm.TaxId = drImportedExcel("TIN").ToString()
        recipientVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
        recipientVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
        recipientVm.PersonNameLast = drImportedExcel("LASTNAME").ToString()
        recipientVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
        recipientVm.EntityAddress = New AddressInfo()
        recipientVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
        recipientVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
        recipientVm.EntityAddress.City = drImportedExcel("CITY").ToString()
        recipientVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()

        recipientVm.Phone.Number = drImportedExcel("PHONE").ToString()

        ' Uses the COUNTRYCODE already set by ValidateExcelData. UCase lets "us" match as well.
        If UCase(recipientVm.EntityAddress.CountryCode) = "US" Then
            recipientVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            recipientVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
        Else
            recipientVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            recipientVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        End If

        Dim form5498Vm = New IrsForm5498VM(recipientVm)

        form5498Vm.AccountNumber = drImportedExcel("ACCOUNT_NO").ToString()
        form5498Vm.AmtIraContributions = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 14)
        form5498Vm.AmtRollover = StringUtil.GetLeft(drImportedExcel("BOX2").ToString(), 14)
        form5498Vm.AmtRothIraConversion = StringUtil.GetLeft(drImportedExcel("BOX3").ToString(), 14)
        form5498Vm.AmtRecharacterized = StringUtil.GetLeft(drImportedExcel("BOX4").ToString(), 14)
        form5498Vm.AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX5").ToString(), 14)
        form5498Vm.AmtLifeInsurance = StringUtil.GetLeft(drImportedExcel("BOX6").ToString(), 14)
        ' The text from BooleanCheck must be one that Boolean.Parse accepts. Otherwise a
        ' FormatException reaches ValidateExcelData's catch, which writes that message into every
        ' unprocessed row.
        form5498Vm.IsIRA = CBool(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX7_IRA").ToString().ToUpper())))
        form5498Vm.IsSEP = CBool(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX7_SEP").ToString().ToUpper())))
        form5498Vm.IsSIMPLE = CBool(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX7_SIMPLE").ToString().ToUpper())))
        form5498Vm.IsRothIRA = CBool(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX7_ROTH_IRA").ToString().ToUpper())))
        form5498Vm.AmtSEP = StringUtil.GetLeft(drImportedExcel("BOX8").ToString(), 14)
        form5498Vm.AmtSIMPLE = StringUtil.GetLeft(drImportedExcel("BOX9").ToString(), 14)
        form5498Vm.AmtRothIRA = StringUtil.GetLeft(drImportedExcel("BOX10").ToString(), 14)
        form5498Vm.IsRMD = CBool(Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("BOX11").ToString().ToUpper())))
        form5498Vm.DateRMD = GetDateTimeStr(drImportedExcel("BOX12A").ToString())
        form5498Vm.AmtRMD = StringUtil.GetLeft(drImportedExcel("BOX12B").ToString(), 14)
        form5498Vm.AmtPostponed = StringUtil.GetLeft(drImportedExcel("BOX13A").ToString(), 14)
        form5498Vm.YearPostponed = StringUtil.GetLeft(drImportedExcel("BOX13B").ToString(), 5)
        form5498Vm.CodePostponed = StringUtil.GetLeft(drImportedExcel("BOX13C").ToString(), 3)
        form5498Vm.AmtRepayments = StringUtil.GetLeft(drImportedExcel("BOX14A").ToString(), 14)
        form5498Vm.CodeRepayments = StringUtil.GetLeft(drImportedExcel("BOX14B").ToString(), 3)
        form5498Vm.AmtAssetFairMarket = StringUtil.GetLeft(drImportedExcel("BOX15A").ToString(), 14)
        form5498Vm.CodeAsset = StringUtil.GetLeft(drImportedExcel("BOX15B").ToString(), 3)

        Dim validator = New LanraNix.TaxSoftware.ViewModel.Validation.FormValidation._5498Validator


        Return validator.ValidImport(form5498Vm)

    End Function

End Class
