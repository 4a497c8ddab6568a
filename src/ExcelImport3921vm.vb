' Imports a filled 3921 Excel template for the current filer, validates each row and saves
' recipients and 3921 forms. GetExcelData copies the workbook to a Temp folder, checks its title
' and reads the sheet through the ACE OLE DB provider into the inherited DtImportedExcel table,
' adding status columns. The Error column then carries each row's state from step to step:
' validation text, then "1" or "2" for a new or known recipient, then a recipient id. Error rows
' are copied to DtError before DeleteExcelErrorData drops them, Modify or Update stores
' recipients, PrepareData looks up ids, and UpdateTaxForm writes one form per row.
Imports System.Data.SqlClient
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.OleDb
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model
Imports System.Threading

Public Class ExcelImport3921vm
    Inherits _BaseExcelImport
    Dim _vm As FilerVm
    ''' <summary>
    ''' Passed to each RecipientVM built in ValidateFields, Modify and Update; it stays Nothing
    ''' until SetVmMdiHost is called.
    ''' </summary>
    Dim _currMdiHostVm As MdiHostVM
    Dim _currRecipientVm As RecipientVM

    Dim _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Held as Object, so the sum in GetExcelData and the loop bound in RemoveImportInstructionRows
    ''' rely on runtime conversion; the constructor sets it to 1.
    ''' </summary>
    Dim _CountOfInstructionRows As Object
    Dim _FirstRow As String
    Dim _StartCell As String
    Dim _EndCell As String
    ''' <summary>
    ''' Shared, so one message value is visible to every instance of the importer.
    ''' </summary>
    Shared _Message As String

    Public WriteOnly Property SetVmFiler As FilerVm
        Set(ByVal value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts Object but stores into an MdiHostVM field, so a value of any other type fails the
    ''' runtime conversion with an InvalidCastException when it is set.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(ByVal value As Object)
            _currMdiHostVm = value
        End Set
    End Property
    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(ByVal value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    ''' <summary>
    ''' Sheet name used in the OLE DB query as [3921$...], shown in the wrong-template message and
    ''' copied into each row's FileType.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
        Get
            Return _NameOfExcelWorksheet
        End Get
        Set(value As Object)
            _NameOfExcelWorksheet = value
        End Set
    End Property
    ''' <summary>
    ''' Number of leading sheet rows treated as template instructions; it sets how far EndCell
    ''' reaches past the requested record count and bounds the loop in RemoveImportInstructionRows.
    ''' </summary>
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
        Set(value As String)
            _FirstRow = value
        End Set
    End Property
    Protected Property StartCell As String
        Get
            Return _StartCell
        End Get
        Set(value As String)
            _StartCell = value
        End Set
    End Property
    ''' <summary>
    ''' Only set in GetExcelData, where it becomes the column letter X followed by the last sheet
    ''' row to read.
    ''' </summary>
    Protected Property EndCell As String
        Get
            Return _EndCell
        End Get
        Set(value As String)
            _EndCell = value
        End Set
    End Property
    Public Shared Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the template layout: sheet 3921, one header row, reading from A1. EndCell is left to
    ''' GetExcelData because it depends on how many records the user asks for.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        Me.NameOfExcelWorksheet = "3921"
        Me.CountOfInstructionRows = 1
        Me.FirstRow = "A1:X1"
        Me.StartCell = "A1"

    End Sub
    ''' <summary>
    ''' Has no work here, since the constructor already sets every layout value.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Returns an empty string on success and a user-facing message on each handled failure, so
    ''' callers test the result for emptiness rather than catching exceptions. On success
    ''' excelDataTable receives DeleteExtraNum's result for DtImportedExcel.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Dim strResult As String

        Try
            Dim strFileSourceDirectory As String = "Temp"

            ' The copy goes to a Temp folder under the application directory with the fixed name
            ' excel.xlsx, so the user's own workbook is only read by FileCopy and each import
            ' reuses one path. If the Temp folder is absent, FileCopy throws an exception that is
            ' not an OleDbException and so reaches the caller.
            Dim strFileDestLocation As String = My.Application.Info.DirectoryPath & "\" & strFileSourceDirectory & "\"
            FileCopy(excelFileLocation, strFileDestLocation & "excel.xlsx")

            strFileDestLocation = strFileDestLocation & "excel.xlsx"

            Dim spreadsheetDocument1 As SpreadsheetDocument

            Try
                ' Opened read-only (second argument False) only to read the package Title; any
                ' exception from a file that is not a valid package becomes the not-correct-file
                ' message.
                spreadsheetDocument1 = SpreadsheetDocument.Open(strFileDestLocation, False)
            Catch ex As Exception
                strResult = "This Excel file is not a corrrect file."
                Return strResult
            End Try

            Dim Title1 As String = spreadsheetDocument1.PackageProperties.Title
            If (Title1 IsNot Nothing) Then
                ' The package is closed in both branches before the OLE DB provider opens the same
                ' copy.
                spreadsheetDocument1.Close()
                ' Only a workbook whose Title contains "2017" is accepted; any other title, or a
                ' missing one, gets the get-the-template message.
                If Title1.ToString.Contains("2017") Then
                    Me.EndCell = "X"
                    ' Worked example: 50 records requested plus the one instruction row gives
                    ' EndCell "X51", so the query reads A1:X51.
                    Me.EndCell += CStr(CountOfRecordsRequested + CountOfInstructionRows)

                    ' HDR=YES turns the first row of the range into column names, which is why
                    ' later code reads cells by header such as TIN or BOX1. The connection is not
                    ' opened here; Fill opens and closes it itself.
                    Dim MyProductConnection As New OleDbConnection(String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", strFileDestLocation))

                    ' Checked before any read, since with zero the range would end at X1 and hold
                    ' only the header row.
                    If CountOfRecordsRequested = 0 Then
                        strResult = "Please enter the total number of records that you want to import."
                        Return strResult
                    End If

                    ' For the example above the text is SELECT * FROM [3921$A1:X51]: sheet name,
                    ' dollar sign, then the cell range.
                    Dim Sql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, Me.StartCell, Me.EndCell)
                    Try
                        Dim MyCommand As OleDbDataAdapter = New OleDbDataAdapter(Sql, MyProductConnection)

                        ' Clear removes earlier rows but keeps the columns, so a second import on
                        ' the same instance reuses the status columns already added.
                        DtImportedExcel.Clear()
                        ' Any failure here, including a workbook with no sheet named 3921, is
                        ' reported as a wrong template rather than passed on.
                        MyCommand.Fill(DtImportedExcel)
                    Catch ex As Exception
                        strResult = "Please choose a " + NameOfExcelWorksheet + " template."
                        Return strResult
                    End Try

                    ' A range whose header row reads but that holds no data rows ends here.
                    If DtImportedExcel.Rows.Count = 0 Then
                        strResult = "This Excel file is not a corrrect file."
                        Return strResult
                    End If

                    'Delete extra rows
                    RemoveImportInstructionRows()

                    ' Adds the status columns after Fill, so they sit after the sheet's own
                    ' columns; ValidateExcelData and the later steps write them.
                    CreateImportDataTableFields()


                    ' Prepares DtError's columns, which GetImportErrorData fills later.
                    CreateImportDataErrors()

                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                    ' The Temp copy is deleted only on this path; every earlier Return leaves
                    ' excel.xlsx in the Temp folder.
                    Kill(strFileDestLocation)
                Else
                    strResult = "Please get the template and try again."
                    Return strResult
                End If
            Else
                spreadsheetDocument1.Close()
                strResult = "Please get the template and try again."
                Return strResult
            End If

        Catch ex As System.Data.OleDb.OleDbException
            ' This one ErrorCode value is mapped to the close-the-file message, and every other
            ' OleDbException is reported with its own text. Exceptions of other types are not
            ' caught here and reach the caller.
            If ex.ErrorCode = -2147467259 Then
                strResult = "You must close the file before import."
                Return strResult
            Else
                strResult = String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
                Return strResult
            End If
        End Try

        strResult = String.Empty
        Return strResult

    End Function
    ''' <summary>
    ''' Returns the lookup code for a code. For an unknown code FirstOrDefault yields Nothing,
    ''' the Catch is reached, and an empty string is returned.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Return (From form In _Context.lkupCountries Where form.Code = CountryCode).FirstOrDefault.Code.ToString
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Deletes instruction rows from the top of the table, counting down to index 0 so each
    ''' RemoveAt leaves the lower indexes unchanged. The loop starts at CountOfInstructionRows - 2
    ''' because HDR=YES already turns the first sheet row into column names: with the current value
    ''' 1 the range is -1 down to 0 and nothing is removed, while a value of 3 would remove indexes
    ''' 1 and 0.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Dim strResult As String

        ' A table with fewer rows than instruction rows gets a message and nothing is removed.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            strResult = String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            Return strResult
        End If
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        strResult = String.Empty
        Return strResult
    End Function

    ''' <summary>
    ''' Adds ten status columns once per table; the check on Error keeps a repeated import from
    ''' adding the same names again, which DataTable rejects with an exception. FilerId is the only
    ''' non-string column.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        Dim strResult As String

        If DtImportedExcel Is Nothing Then
            strResult = String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
            Return strResult
        End If
        Dim newColumn As System.Data.DataColumn

        If Not DtImportedExcel.Columns.Contains("Error") Then

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "Error"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "ClientId"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            ' Named isVoid here, yet ValidateExcelData's write to IsVoid still reaches it because
            ' DataTable column lookup falls back to a case-insensitive match.
            newColumn.ColumnName = "isVoid"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "IsCorrected"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "TaxYear"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "IsPrinted"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "IsEfile"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "IsFinished"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "FilerId"
            newColumn.DataType = GetType(Integer)
            DtImportedExcel.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "FileType"
            newColumn.DataType = GetType(String)
            DtImportedExcel.Columns.Add(newColumn)

        End If
        strResult = String.Empty
        Return strResult
    End Function

    ''' <summary>
    ''' Builds DtError's eleven columns, which match what GetImportErrorData copies and
    ''' SaveToErrorExcel reads. As in CreateImportDataTableFields, the check on Error adds the set
    ''' only once per table.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        Dim strResult As String

        If DtImportedExcel Is Nothing Then
            strResult = String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
            Return strResult
        End If

        Dim newColumn As System.Data.DataColumn

        If Not DtError.Columns.Contains("Error") Then

            newColumn = New System.Data.DataColumn()
            ' Here FilerId is a string column, unlike the integer FilerId in DtImportedExcel;
            ' GetImportErrorData copies the value across.
            newColumn.ColumnName = "FilerId"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "TIN"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "FIRSTNAME"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "LASTNAME"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "ADDRESS1"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)


            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "ADDRESS2"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "CITY"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "STATE"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "ZIP"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "FileType"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

            newColumn = New System.Data.DataColumn()
            newColumn.ColumnName = "Error"
            newColumn.DataType = GetType(String)
            DtError.Columns.Add(newColumn)

        End If
        strResult = String.Empty
        Return strResult
    End Function


    ''' <summary>
    ''' Removes the current filer's saved forms through the DeleteFormsByFiler procedure, naming
    ''' IrsFormData3921 as the form table. Any failure is rethrown with Throw, so the caller sees
    ''' the first exception and its stack.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim SqlParams(2) As SqlParameter
            SqlParams(0) = New SqlParameter("@FormTable", "IrsFormData3921")
            SqlParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)

            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", _
                                    SqlParams)

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Leaves Error empty for a valid row, or holding "Error |" followed by each message ending in
    ''' "|". Rows with neither name nor any error are removed, and every remaining row gets the
    ''' fixed status values. With no exception it returns strResult, which is never assigned and so
    ''' is Nothing; otherwise it returns the exception message.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim strResult As String
        Dim i As Integer
        Dim dictErrors As Dictionary(Of String, String)

        Try
            For i = 0 To DtImportedExcel.Rows.Count - 1
                ' One builder is reused for every row, so it is reset here; the "Error |" prefix
                ' is what GetImportErrorData tests for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' This must run before ValidateFields, which uses COUNTRYCODE to choose
                ' between STATE/ZIP and PROVINCE/POSTALCODE. A blank cell becomes "US". Any
                ' other code is kept when lkupCountries has it, or replaced by an empty
                ' string when the code is not found.
                If DtImportedExcel.Rows(i)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i)("COUNTRYCODE").ToString)
                End If

                ' ValidateFields sees the row after the COUNTRYCODE rewrite above.
                dictErrors = ValidateFields(DtImportedExcel.Rows(i))
                For Each kvpError As KeyValuePair(Of String, String) In dictErrors
                    ' Each error key needs a "|" followed by a comma-separated field list; a key
                    ' without "|" throws and ends validation through the Catch. Worked example:
                    ' key "k|TIN,ZIP" with value "Bad TIN", where both columns exist, appends the
                    ' message once per field, giving "Error |Bad TIN|Bad TIN|". Field names with
                    ' no matching column add nothing.
                    Dim fieldNames() As String = kvpError.Key.Split("|"c)(1).Split(","c)
                    For Each fieldName As String In fieldNames
                        If DtImportedExcel.Columns.Contains(fieldName) Then
                            StrValidationResult = kvpError.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' Error is rewritten with the whole accumulated text each time, so the
                            ' last write holds every message for the row.
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row counts as blank only when both names are empty and validation found
                ' nothing; a row with empty names but an error keeps its error and goes to the
                ' error report. Blank rows get placeholder values and are removed by the next
                ' loop.
                If DtImportedExcel.Rows(i)("FIRSTNAME").ToString = String.Empty AndAlso _
                   DtImportedExcel.Rows(i)("LASTNAME").ToString = String.Empty AndAlso _
                   DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("TIN") = "Blank"
                    DtImportedExcel.Rows(i)("FIRSTNAME") = "Name_Missing"
                End If
            Next
            Thread.Sleep(100)

            ' Removal runs from the last index down, so deleting a row does not shift the rows
            ' still to be checked.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' These defaults go on every row that survived, valid or not. ClientId "1" is one of
            ' the two conditions Modify and Update test, and FilerId and FileType are what
            ' GetImportErrorData copies into DtError.
            For i = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i)("IsVoid") = "False"
                DtImportedExcel.Rows(i)("IsCorrected") = "False"
                ' TaxYear here is the literal "2017", matching the title check in GetExcelData;
                ' UpdateTaxForm sends _BaseVM.SoftwareTaxYear instead.
                DtImportedExcel.Rows(i)("TaxYear") = "2017"
                DtImportedExcel.Rows(i)("IsPrinted") = "False"
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = "False"
                DtImportedExcel.Rows(i)("IsFinished") = "True"
                DtImportedExcel.Rows(i)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting DefaultView changes only the view's order; Rows keeps its order, so the
            ' later loops over Rows are unaffected.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            Thread.Sleep(100)
            Thread.Sleep(100)
        Catch ex As Exception
            ' The variable i is declared for the whole method, so here it still holds the index
            ' reached by whichever loop threw.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.UserInformation, _
                                              MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = i To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try

        Return strResult
    End Function


    ''' <summary>
    ''' Copies each row whose Error begins with "Error" into DtError and hands DtError itself to the
    ''' caller through excelErrorTable. It has to run before DeleteExcelErrorData, which removes
    ''' those rows and writes "1" into the rest. Failures are shown in a message box and the method
    ''' still returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Dim strResult As String

        Try
            ' Clear drops rows from an earlier call but keeps the columns CreateImportDataErrors
            ' added.
            DtError.Clear()

            Dim DRow As DataRow
            DRow = DtError.NewRow()
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strResult = String.Empty
                strResult = DtImportedExcel.Rows(i)("Error").ToString
                ' The length test stops Substring from running on an empty Error; a non-empty
                ' value shorter than five characters, such as "1", throws, so Error must still
                ' hold only validation text when this runs.
                If strResult.Length > 0 AndAlso strResult.Substring(0, 5) = "Error" Then
                    DRow = DtError.NewRow()
                    DRow("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                    DRow("TIN") = DtImportedExcel.Rows(i)("TIN").ToString
                    DRow("FIRSTNAME") = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                    DRow("LASTNAME") = DtImportedExcel.Rows(i)("LASTNAME").ToString

                    DRow("ADDRESS1") = DtImportedExcel.Rows(i)("ADDRESS1").ToString
                    DRow("ADDRESS2") = DtImportedExcel.Rows(i)("ADDRESS2").ToString
                    DRow("CITY") = DtImportedExcel.Rows(i)("CITY").ToString
                    DRow("STATE") = DtImportedExcel.Rows(i)("STATE").ToString
                    DRow("ZIP") = DtImportedExcel.Rows(i)("ZIP").ToString
                    DRow("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                    DRow("Error") = DtImportedExcel.Rows(i)("Error").ToString


                    DtError.Rows.Add(DRow)

                End If
            Next
            excelErrorTable = DtError
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.UserInformation, _
                                              MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Leaves only rows that passed validation and tags each with its recipient state: "1" when no
    ''' recipient matches, "2" when GetRecipientIdByFilerAndNo returns a row. Modify and Update act
    ''' only on rows tagged "1". It returns strResult, which is never assigned.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim strResult As String

        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' At this point every non-empty Error is a validation message, since blank rows were
            ' already removed during validation.
            If DtImportedExcel.Rows(i)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next i

        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1

            DtImportedExcel.Rows(i)("Error") = "1"

        Next i

        Dim strTIN As String = String.Empty
        Dim strFirstName As String = String.Empty
        Dim strLastName As String = String.Empty
        Dim strDescription As String = String.Empty

        ' A database failure ends the loop in the message box, leaving the rows not yet checked at
        ' "1".
        Try
            For Index As Integer = 0 To DtImportedExcel.Rows.Count - 1

                strTIN = DtImportedExcel.Rows(Index)("TIN").ToString
                strFirstName = DtImportedExcel.Rows(Index)("FIRSTNAME").ToString
                strLastName = DtImportedExcel.Rows(Index)("LASTNAME").ToString

                Dim fullName As String
                ' The lookup key is TIN, first name and last name joined by spaces and trimmed:
                ' TIN "12" with first name "Ann" and no last name gives "12 Ann". PrepareData
                ' builds the same key.
                fullName = strTIN & " " & strFirstName & " " & strLastName
                fullName = fullName.Trim()

                Dim SqlParams(2) As SqlParameter
                SqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                SqlParams(1) = New SqlParameter("@Number", fullName)

                Dim DsRecipientStatus As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                          CommandType.StoredProcedure, _
                                                                          "GetRecipientIdByFilerAndNo", _
                                                                          SqlParams)

                If (DsRecipientStatus.Tables(0).Rows.Count > 0) Then
                    DtImportedExcel.Rows(Index)("Error") = "2"
                End If
            Next Index
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return strResult
    End Function

    ''' <summary>
    ''' Replaces the filer's stored error rows with the current DtError rows. The delete and its
    ''' SaveChanges run outside the Try, so a failure there reaches the caller, while a failure
    ''' while adding shows a message and keeps the rows already saved.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))

        _Context.SaveChanges()
        Try

            Dim i, rowcount As Integer
            rowcount = 0
            ' The loop walks DtError from the end, so RecordCountPerFiler numbers rows in reverse:
            ' with three error rows, index 2 gets 1 and index 0 gets 3. Each row is saved as soon
            ' as it is added.
            For i = DtError.Rows.Count - 1 To 0 Step -1
                rowcount = rowcount + 1
                Dim obj As New Model.ErrorExcel
                obj.FilerId = CurrFilerVm.Id.ToString
                obj.RecordCountPerFiler = rowcount
                obj.TaxId = DtError.Rows(i)("TIN").ToString
                obj.FirstName = DtError.Rows(i)("FIRSTNAME").ToString
                obj.LastName = DtError.Rows(i)("LASTNAME").ToString
                obj.Address1 = DtError.Rows(i)("ADDRESS1").ToString
                obj.Address2 = DtError.Rows(i)("ADDRESS2").ToString
                obj.City = DtError.Rows(i)("CITY").ToString
                obj.State = DtError.Rows(i)("STATE").ToString
                obj.Zip = DtError.Rows(i)("ZIP").ToString
                obj.FileType = DtError.Rows(i)("FileType").ToString
                obj.ValidationError = DtError.Rows(i)("Error").ToString
                _Context.ErrorExcels.Add(obj)
                If (_Context.ChangeTracker.HasChanges()) Then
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
    ''' Creates or refreshes a recipient for each row tagged "1" by DeleteExcelErrorData. A row with
    ''' a matching recipient gets that id in Error and an update through its RecipientVM; other rows
    ''' are looked up by encrypted TIN and names through GetRecipientEntityIdByTaxId, and when an
    ''' entity is found UpdateRecipient supplies the id. Any exception shows one message box and
    ''' skips the remaining rows.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim strResult As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)

        Try
            Dim StrValues() As String

            Dim strName As String = String.Empty
            Dim strFullname As String = String.Empty
            Dim tmpInt As Integer = 0
            ' convert data to required fields list
            For Each Col As Object In DtImportedExcel.Rows
                StrValues = Col.ToString.Split("|")
                ' ClientId is "1" on every row after ValidateExcelData, so the Error tag decides
                ' which rows are handled.
                If Col("Error") = "1" AndAlso Col("ClientId") = "1" Then


                    ' The key here uses the TIN cut to 11 characters and names cut to 40, while
                    ' DeleteExcelErrorData and PrepareData use the full cell text, so the keys
                    ' agree only when the cells fit those lengths.
                    strName = StringUtil.GetLeft(Col("TIN"), 11)

                    Dim recipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With recipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(Col("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(Col("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(Col("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(Col("COUNTRYCODE"), 2)
                        ' After ValidateExcelData, COUNTRYCODE holds "US" for a blank cell,
                        ' otherwise the code found in lkupCountries or an empty string. Only its
                        ' first two characters are compared here.
                        If StringUtil.GetLeft(Col("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(Col("STATE"), 2)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(Col("ZIP"), 10)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(Col("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(Col("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(Col("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(Col("TIN"), 11)
                        .PersonNameLast = StringUtil.GetLeft(Col("LASTNAME"), 40)
                        .PersonNameFirst = StringUtil.GetLeft(Col("FIRSTNAME"), 40)
                        .PersonNameMiddle = StringUtil.GetLeft(Col("MIDNAME"), 1)
                        .PersonNameSuffix = StringUtil.GetLeft(Col("SUFFIX"), 3)
                        ' Description gets the untrimmed key; the copy used for the lookup is
                        ' rebuilt and trimmed below.
                        strFullname = strName & " " & StringUtil.GetLeft(Col("FIRSTNAME"), 40) & " " & StringUtil.GetLeft(Col("LASTNAME"), 40)
                        .Description = strFullname
                    End With


                    strFullname = strName & " " & StringUtil.GetLeft(Col("FIRSTNAME"), 40) & " " & StringUtil.GetLeft(Col("LASTNAME"), 40)
                    strFullname = strFullname.Trim()

                    Dim SqlParamsCheckRecipient(2) As SqlParameter
                    SqlParamsCheckRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    SqlParamsCheckRecipient(1) = New SqlParameter("@Number", strFullname)

                    Dim dtResult As DataTable = DBUtils.ExecuteDataset(DBConnString, _
                                                                              CommandType.StoredProcedure, _
                                                                              "GetRecipientIdByFilerAndNo", _
                                                                              SqlParamsCheckRecipient).Tables(0)
                    If (dtResult.Rows.Count > 0) Then
                        ' already exist record
                        Col("Error") = dtResult.Rows(0).Item(0)
                        ' The lookup's first column is taken as the recipient id and its second as
                        ' the business entity id.
                        recipientVm.Id = CInt(dtResult.Rows(0).Item(0))
                        recipientVm.BusinessEntityId = CInt(dtResult.Rows(0).Item(1))
                        recipientVm.Update()
                    Else
                        Dim insertParams(5) As SqlParameter

                        ' The TIN is sent encrypted by DataEncryption.Encrypt, while the names go
                        ' as plain text cut to 41 characters.
                        insertParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strName))
                        insertParams(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(Col("FIRSTNAME"), 41))
                        insertParams(2) = New SqlParameter("@LastName", StringUtil.GetLeft(Col("LastName"), 41))
                        insertParams(3) = New SqlParameter("@CompanyName", "")
                        insertParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim resultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                         CommandType.StoredProcedure, _
                                                                         "GetRecipientEntityIdByTaxId", _
                                                                         insertParams)
                        If (resultDs.Tables(0).Rows.Count > 0) Then
                            Dim insertRecipientParams(2) As SqlParameter

                            insertRecipientParams(0) = New SqlParameter("@RecipientEntityId", resultDs.Tables(0).Rows(0).Item(0))

                            insertRecipientParams(1) = New SqlParameter("@FullName", strFullname)

                            Dim rd As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                       CommandType.StoredProcedure, _
                                                                       "UpdateRecipient", _
                                                                       insertRecipientParams)

                            ' The first cell of UpdateRecipient's first result table becomes the
                            ' row's Error value and the view model's Id. When
                            ' GetRecipientEntityIdByTaxId finds nothing, Error keeps "1" and Id
                            ' stays 0 when Update is called below.
                            Col("Error") = rd.Tables(0).Rows(0).Item(0)
                            recipientVm.Id = CInt(rd.Tables(0).Rows(0).Item(0))
                            recipientVm.BusinessEntityId = CInt(resultDs.Tables(0).Rows(0).Item(0))

                        End If
                        recipientVm.Update()
                    End If
                    tmpInt = tmpInt + 1
                End If
            Next

            ' save recipients
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.UserInformation, _
                                              MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If d.Count > 0 Then
            Return d
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as Modify, except that STATE and ZIP are cut to 3 and 11 characters
    ''' instead of 2 and 10. It returns Nothing unless d has entries.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim strResult As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)

        Try
            Dim StrValues() As String

            Dim strName As String = String.Empty
            Dim strFullname As String = String.Empty
            Dim tmpInt As Integer = 0
            ' convert data to required fields list
            For Each Col As Object In DtImportedExcel.Rows
                StrValues = Col.ToString.Split("|")
                If Col("Error") = "1" AndAlso Col("ClientId") = "1" Then


                    strName = StringUtil.GetLeft(Col("TIN"), 11)

                    Dim recipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With recipientVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(Col("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(Col("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(Col("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(Col("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(Col("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(Col("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(Col("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(Col("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(Col("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(Col("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(Col("TIN"), 11)
                        .PersonNameLast = StringUtil.GetLeft(Col("LASTNAME"), 40)
                        .PersonNameFirst = StringUtil.GetLeft(Col("FIRSTNAME"), 40)
                        .PersonNameMiddle = StringUtil.GetLeft(Col("MIDNAME"), 1)
                        .PersonNameSuffix = StringUtil.GetLeft(Col("SUFFIX"), 3)
                        strFullname = strName & " " & StringUtil.GetLeft(Col("FIRSTNAME"), 40) & " " & StringUtil.GetLeft(Col("LASTNAME"), 40)
                        .Description = strFullname
                    End With
                    ' Trimming after the With block means Description keeps any trailing space,
                    ' for example when LASTNAME is empty.
                    strFullname = strFullname.Trim()
                    Dim SqlParamsCheckRecipient(2) As SqlParameter
                    SqlParamsCheckRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    SqlParamsCheckRecipient(1) = New SqlParameter("@Number", strFullname)

                    Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                              CommandType.StoredProcedure, _
                                                                              "GetRecipientIdByFilerAndNo", _
                                                                              SqlParamsCheckRecipient)
                    Dim dtResult As DataTable = ds.Tables(0)
                    If (dtResult.Rows.Count > 0) Then
                        ' already exist record
                        Col("Error") = dtResult.Rows(0).Item(0)
                        recipientVm.Id = CInt(dtResult.Rows(0).Item(0))
                        recipientVm.BusinessEntityId = CInt(dtResult.Rows(0).Item(1))
                        recipientVm.Update()
                    Else
                        Dim selectParams(5) As SqlParameter

                        selectParams(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strName))
                        selectParams(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(Col("FIRSTNAME"), 41))
                        selectParams(2) = New SqlParameter("@LastName", StringUtil.GetLeft(Col("LastName"), 41))
                        selectParams(3) = New SqlParameter("@CompanyName", "")
                        selectParams(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim resultDs As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                         CommandType.StoredProcedure, _
                                                                         "GetRecipientEntityIdByTaxId", _
                                                                         selectParams)
                        If (resultDs.Tables(0).Rows.Count > 0) Then
                            Dim insertRecipientParams(2) As SqlParameter

                            insertRecipientParams(0) = New SqlParameter("@RecipientEntityId", resultDs.Tables(0).Rows(0).Item(0))

                            insertRecipientParams(1) = New SqlParameter("@FullName", strFullname)

                            Dim rd As DataSet = DBUtils.ExecuteDataset(DBConnString, _
                                                                       CommandType.StoredProcedure, _
                                                                       "UpdateRecipient", _
                                                                       insertRecipientParams)

                            Col("Error") = rd.Tables(0).Rows(0).Item(0)
                            recipientVm.Id = CInt(rd.Tables(0).Rows(0).Item(0))
                            recipientVm.BusinessEntityId = CInt(resultDs.Tables(0).Rows(0).Item(0))

                        End If
                        recipientVm.Update()
                    End If
                    tmpInt = tmpInt + 1
                End If
            Next

            ' save recipients
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.UserInformation, _
                                              MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If d.Count > 0 Then
            Return d
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Does no work and returns an empty string; forms are written by UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return String.Empty

    End Function

    ''' <summary>
    ''' Looks up each row's recipient by the "TIN FIRST LAST" key and writes the found id into
    ''' Error. Rows with no match get 0, so their status value is not read as a recipient id.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try

            Dim strTIN As String = String.Empty
            Dim strFirstName As String = String.Empty
            Dim strLastName As String = String.Empty
            Dim strDescription As String = String.Empty

            ' Runs after Modify or Update, so recipients they created are found; the value each
            ' row held in Error before is overwritten.
            For Index As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strTIN = DtImportedExcel(Index)("TIN").ToString

                strFirstName = DtImportedExcel(Index)("FIRSTNAME").ToString
                strLastName = DtImportedExcel(Index)("LASTNAME").ToString

                Dim fullName As String
                fullName = strTIN & " " & strFirstName & " " & strLastName
                fullName = fullName.Trim()

                Dim SqlParams(2) As SqlParameter
                SqlParams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                SqlParams(1) = New SqlParameter("@Number", fullName)

                Dim dtResult As DataTable = DBUtils.ExecuteDataset(DBConnString, _
                                                                   CommandType.StoredProcedure, _
                                                                   "GetRecipientIdByFilerAndNo", _
                                                                   SqlParams).Tables(0)

                If (dtResult.Rows.Count > 0) Then
                    DtImportedExcel(Index)("Error") = dtResult.Rows(0).Item(0)
                Else
                    DtImportedExcel(Index)("Error") = "0"
                End If
            Next

        Catch ex As Exception
            ' A failure ends the loop, and rows not yet reached keep the value the earlier step
            ' left in Error.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Saves one 3921 form per row through SaveForm3921, one call per row. Amounts are cut to 14
    ''' characters, the share count to 9, descriptions to 39 and the account number to 20 before
    ''' sending. The function sets no return value, so it returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each Col As Object In DtImportedExcel.Rows
                ' Error must hold the recipient id here, or 0 for a row whose recipient
                ' PrepareData did not find, which gets no form. A non-numeric value throws on
                ' conversion, and the Catch ends the loop; forms already written for earlier
                ' rows remain.
                Dim RecipientId As Integer = Trim(Col("Error").ToString)
                If RecipientId = 0 Then Continue For

                Dim ClientId As String

                ' Each recipient has its own ClientId sequence: the ClientId of the newest form
                ' for that recipient plus one, or 1 when the recipient has no 3921 form yet.
                ' With stored ClientIds "1" and "2", the new form gets 3.
                ClientId = (From form In _Context.IrsFormData3921 Where form.RecipientId = RecipientId).OrderByDescending(Function(form As Model.IrsFormData3921) form.Id).Take(1).Select(Function(form As Model.IrsFormData3921) form.ClientId).FirstOrDefault
                If String.IsNullOrWhiteSpace(ClientId) Then
                    ' ClientId is a String, so the numbers assigned here are stored as their text,
                    ' "1" or the next number.
                    ClientId = 1
                Else
                    ' Integer.Parse throws on a stored ClientId that is not a whole number, and
                    ' the Catch handles it like any other failure.
                    ClientId = (Integer.Parse(ClientId) + 1)
                End If

                Dim StrValues() As String
                StrValues = Col.ToString.Split("|")

                Dim SqlParams(19) As SqlParameter
                SqlParams(0) = New SqlParameter("@IsEFIle", "False")
                SqlParams(1) = New SqlParameter("@RecipientId", CInt(Trim(Col("Error").ToString)))
                ' Dates pass through GetDateTimeStr, so both an Excel serial number and a date
                ' string arrive as short-date text.
                SqlParams(2) = New SqlParameter("@Dategranted", GetDateTimeStr(Col("BOX1").ToString))
                SqlParams(3) = New SqlParameter("@DateExercised", GetDateTimeStr(Col("BOX2").ToString))
                SqlParams(4) = New SqlParameter("@AmtExercisePrice", StringUtil.GetLeft(Col("BOX3"), 14))
                SqlParams(5) = New SqlParameter("@AmtFairMarket", StringUtil.GetLeft(Col("BOX4"), 14))
                SqlParams(6) = New SqlParameter("@NumberOfShares", StringUtil.GetLeft(Col("BOX5"), 9))
                SqlParams(7) = New SqlParameter("@PropertyDesc1", StringUtil.GetLeft(Col("BOX6_1"), 39))
                SqlParams(8) = New SqlParameter("@PropertyDesc2", StringUtil.GetLeft(Col("BOX6_2"), 39))
                SqlParams(9) = New SqlParameter("@PropertyDesc3", StringUtil.GetLeft(Col("BOX6_3"), 39))
                SqlParams(10) = New SqlParameter("@PropertyDesc4", StringUtil.GetLeft(Col("BOX6_4"), 39))

                ' The tax year comes from the software setting, not from the TaxYear column set
                ' during validation.
                SqlParams(12) = New SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                SqlParams(13) = New SqlParameter("@IsFinished", "True")
                SqlParams(14) = New SqlParameter("@ClientId", ClientId)
                SqlParams(15) = New SqlParameter("@IsVoid", "False")
                SqlParams(16) = New SqlParameter("@IsPrinted", "False")
                SqlParams(17) = New SqlParameter("@IsCorrected", "False")
                SqlParams(18) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(Col("ACCOUNT_NO"), 20))
                SqlParams(19) = New SqlParameter("@IsEdit", "False")

                DBUtils.ExecuteNonQuery(DBConnString, _
                                        CommandType.StoredProcedure, _
                                        "SaveForm3921", _
                                        SqlParams)
            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.UserInformation, _
                                              MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Turns a date cell into short-date text in the current culture. A numeric cell is read as an
    ''' OLE Automation date serial with its fraction dropped: 43000.75 becomes 43000, so any time of
    ''' day is lost. The integer is formatted as text with "d" before FromOADate receives it, and
    ''' the resulting Date is converted back to a String on return; both conversions are implicit.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        If Not String.IsNullOrWhiteSpace(dtStr) Then
            If IsNumeric(dtStr) Then
                Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            End If

            Dim dtParse As DateTime
            ' TryParse and ToString("d") both follow the current culture, so the same text can
            ' parse and print differently on another machine.
            If DateTime.TryParse(dtStr, dtParse) Then
                Return dtParse.ToString("d")
            End If
            ' Non-empty text that is neither a number nor a parseable date is returned unchanged,
            ' so the validator reports it.
            Return dtStr
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>
    ''' Copies the raw row into a RecipientVM and an IrsForm3921VM and returns the validator's error
    ''' dictionary, whose keys ValidateExcelData splits on "|" and ",". Recipient text is passed at
    ''' full length, while box amounts and descriptions are cut to the same lengths UpdateTaxForm
    ''' sends.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim recipientVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        recipientVm.TaxId = drImportedExcel("TIN").ToString
        recipientVm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        recipientVm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        recipientVm.PersonNameLast = drImportedExcel("LASTNAME").ToString
        recipientVm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString

        ' A new AddressInfo replaces the view model's address before the fields are filled.
        recipientVm.EntityAddress = New AddressInfo
        recipientVm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        recipientVm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        recipientVm.EntityAddress.City = drImportedExcel("CITY").ToString
        recipientVm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        recipientVm.Phone.Number = drImportedExcel("PHONE").ToString

        ' UCase makes the test case-insensitive. After ValidateExcelData, COUNTRYCODE is "US", a
        ' code found in lkupCountries, or empty, and an empty code takes the PROVINCE/POSTALCODE
        ' branch.
        If UCase(recipientVm.EntityAddress.CountryCode) = "US" Then
            recipientVm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            recipientVm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            recipientVm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            recipientVm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        Dim microVm As New IrsForm3921VM(recipientVm)
        With microVm
            .Dategranted = GetDateTimeStr(drImportedExcel("BOX1").ToString)
            .DateExercised = GetDateTimeStr(drImportedExcel("BOX2").ToString)
            .AmtExercisePrice = StringUtil.GetLeft(drImportedExcel("BOX3"), 14)
            .AmtFairMarket = StringUtil.GetLeft(drImportedExcel("BOX4"), 14)
            .NumberOfShares = StringUtil.GetLeft(drImportedExcel("BOX5"), 9)
            .PropertyDesc1 = StringUtil.GetLeft(drImportedExcel("BOX6_1"), 39)
            .PropertyDesc2 = StringUtil.GetLeft(drImportedExcel("BOX6_2"), 39)
            .PropertyDesc3 = StringUtil.GetLeft(drImportedExcel("BOX6_3"), 39)
            .PropertyDesc4 = StringUtil.GetLeft(drImportedExcel("BOX6_4"), 39)

        End With
        Dim validator As New TaxSoftware.ViewModel.Validation.FormValidation._3921Validator
        Return validator.ValidImport(microVm)
    End Function

End Class
