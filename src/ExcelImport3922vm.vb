' Imports a 3922 Excel template into DtImportedExcel, validates each row, stores the failing rows,
' and saves recipients and forms for the current filer through stored procedures and _Context.
' GetExcelData copies the chosen workbook to a Temp folder and checks that its package Title
' contains "2017". It then reads the "3922" sheet through the ACE OLE DB provider and adds
' bookkeeping columns. ValidateExcelData writes validation messages into each row's Error column,
' and GetImportErrorData and SaveToErrorExcel copy those rows into DtError and the ErrorExcels
' table. After that, DeleteExcelErrorData, Modify or Update, PrepareData and UpdateTaxForm reuse
' the Error column as a status that becomes a recipient id, so they depend on being called in that
' order.
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.EfileService
Imports LanraNix.TaxSoftware.ExcelConvertor

''' <summary>
''' Every method below reads and rewrites the same DtImportedExcel and DtError tables. The contents
''' one method leaves in a table, above all in the Error column, are what the next method reads, so
''' calling them out of order changes what gets saved.
''' </summary>
Public Class ExcelImport3922vm
    Inherits _BaseExcelImport

    Private _vm As FilerVm
    ''' <summary>
    ''' Passed to every RecipientVM built in ValidateFields, Modify and Update, so SetVmMdiHost has
    ''' to be called before any of those methods run.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

    Public WriteOnly Property SetVmFiler() As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' This is called from OldMdiHost, and must be called with a MdiHostVM
    ''' We leave the parameter as type Object, so the old code is not impacted.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost() As Object
        Set(value As Object)
            ' DirectCast throws InvalidCastException for any object that is not an MdiHostVM,
            ' while Nothing passes through and leaves the field empty.
            _currMdiHostVm = DirectCast(value, MdiHostVM)
        End Set
    End Property

    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set
            _currRecipientVm = Value
        End Set
    End Property

#Region "Properties"

    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' The constructor sets this to "3922". It is used as the sheet name in the OLE DB query,
    ''' inside the template error message, and as the FileType written to every imported row.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
        Get
            Return _NameOfExcelWorksheet
        End Get
        Set(ByVal value As Object)
            _NameOfExcelWorksheet = value
        End Set
    End Property

    Private _CountOfInstructionRows As Object
    ''' <summary>
    ''' Set to 1 by the constructor. It is added to the requested record count to find the last
    ''' sheet row, and RemoveImportInstructionRows uses it to decide how many leading data rows to
    ''' drop.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
        Get
            Return _CountOfInstructionRows
        End Get
        Set(ByVal value As Object)
            _CountOfInstructionRows = value
        End Set
    End Property
    Dim _FirstRow As String
    Protected Property FirstRow As String
        Get
            Return _FirstRow
        End Get
        Set(ByVal value As String)
            _FirstRow = value
        End Set
    End Property

    Dim _StartCell As String
    ''' <summary>
    ''' Top-left cell of the range that GetExcelData queries. Because of HDR=YES, the range's first
    ''' row supplies the column names.
    ''' </summary>
    Protected Property StartCell As String
        Get
            Return _StartCell
        End Get
        Set(ByVal value As String)
            _StartCell = value
        End Set
    End Property

    Private _EndCell As String
    ''' <summary>
    ''' Built inside GetExcelData as column "W" followed by the last row number to read, for example
    ''' "W51".
    ''' </summary>
    Protected Property EndCell As String
        Get
            Return _EndCell
        End Get
        Set(ByVal value As String)
            _EndCell = value
        End Set
    End Property

#End Region

    Public Shared Property Message As String

#Region "Constructors"
    ''' <summary>
    ''' Sets the sheet name and range settings that GetExcelData relies on. Nothing else here sets
    ''' them, so they hold for the life of the object.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "3922"

        CountOfInstructionRows = 1
        FirstRow = "A1:W1"
        StartCell = "A1"

    End Sub

#End Region

#Region "Methods for common code"

    ''' <summary>
    ''' Settings are assigned in the constructor, so this override does nothing.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' Returns an empty string on success or a user message on failure. On success, excelDataTable
    ''' receives DeleteExtraNum's result built from DtImportedExcel. Only OleDbException is caught
    ''' at the outer level, so a failing file copy or delete reaches the caller.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        Try

            ' The workbook is copied to Temp\excel.xlsx under the application folder, and all
            ' later reads open that copy instead of the user's file.
            Dim StrExcelFileDir As String = "Temp"
            Dim ExcelParentDirectory As String = My.Application.Info.DirectoryPath & "\" & StrExcelFileDir & "\"
            FileSystem.FileCopy(excelFileLocation, ExcelParentDirectory & "excel.xlsx")
            ExcelParentDirectory = ExcelParentDirectory & "excel.xlsx"
            Dim strExcelVersion As String
            Dim xlsdoc As SpreadsheetDocument
            Try
                ' Opens the copy read-only only to inspect its package properties. A file that is
                ' not a valid Open XML spreadsheet returns the "not a correct file" message.
                xlsdoc = SpreadsheetDocument.Open(ExcelParentDirectory, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' The package Title acts as the template check. A missing Title, or a Title without
            ' "2017", returns "Please get the template". The document is closed in both branches
            ' before the OLE DB read.
            strExcelVersion = xlsdoc.PackageProperties.Title
            If strExcelVersion IsNot Nothing Then
                xlsdoc.Close()
                If strExcelVersion.ToString.Contains("2017") Then

                    EndCell = "W"
                    ' Adds the instruction rows so the header row is covered. For example, 50
                    ' records plus 1 gives "W51", so the range is A1:W51, with the header in row 1
                    ' and up to 50 data rows in rows 2 to 51.
                    EndCell = EndCell + CStr((CountOfRecordsRequested + CountOfInstructionRows))
                    ' HDR=YES makes the sheet's first row the column names, which is where names
                    ' like TIN, FIRSTNAME, BOX1 and COUNTRYCODE used by later methods come from.
                    Dim sConnectionString As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", ExcelParentDirectory)
                    Dim objConn As New OleDbConnection(sConnectionString)

                    ' A count of zero returns here, before any query runs.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' With the settings above and 50 records, this builds "SELECT * FROM
                    ' [3922$A1:W51]".
                    Dim sSql As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)

                    Try
                        Dim da As New OleDbDataAdapter(sSql, objConn)
                        ' Clear removes earlier rows but keeps the columns, so a repeated import
                        ' replaces the data instead of appending to it.
                        DtImportedExcel.Clear()
                        da.Fill(DtImportedExcel)
                    Catch ex As Exception
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try

                    ' A range with a header but no data rows is treated as a wrong file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If


                    ' These steps run in a fixed order: trim instruction rows, add the status and
                    ' bookkeeping columns, then prepare the DtError schema. Their returned
                    ' messages are not checked here.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                    ' The temp copy is deleted only on this successful path.
                    FileSystem.Kill(ExcelParentDirectory)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                xlsdoc.Close()
                Return "Please get the template and try again."
            End If
        Catch ex As OleDbException
            ' An OleDbException with this error code is reported as the workbook still being open.
            ' Any other OleDbException returns the method name and the exception message.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", "GetExcelData", ex.Message)
        End Try

        ' An empty string is how callers recognise success.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up a country by code in lkupCountries. A code that is found comes back unchanged. A
    ''' code with no match makes FirstOrDefault return Nothing, and calling ToString on that throws,
    ''' so the catch returns an empty string.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim country As String = _Context.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault().ToString
            Return CountryCode
        Catch e As Exception
            Return String.Empty
        End Try
    End Function


    ''' <summary>
    ''' Returns an error message when the table is missing or has fewer rows than
    ''' CountOfInstructionRows. Otherwise it returns an empty string.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If ((DtImportedExcel Is Nothing) _
                    OrElse (DtImportedExcel.Rows.Count < CountOfInstructionRows)) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If
        ' Counts down from CountOfInstructionRows - 2 to 0, because HDR=YES has already used one
        ' instruction row as the header. With the value 1, the loop runs from -1 to 0 and removes
        ' nothing. With 3, it removes rows 1 and 0.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the Error status column and the form defaults that ValidateExcelData fills in. The
    ''' columns are added only once per table.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")

        ' "Error" marks that the columns already exist, so a second import skips adding them
        ' again. Adding a column name twice would throw.
        If Not (DtImportedExcel.Columns.Contains("Error")) Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only Integer column here. ValidateExcelData fills it from
            ' CurrFilerVm.Id.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines the DtError columns that GetImportErrorData fills and SaveToErrorExcel reads by
    ''' name. As in CreateImportDataTableFields, "Error" marks that the columns are already there.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        If Not (DtError.Columns.Contains("Error")) Then
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "TIN", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FIRSTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "LASTNAME", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS2", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "CITY", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "STATE", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "ZIP", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes every 3922 form stored for the current filer. A failure reaches the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            Dim arPrams(2) As SqlParameter

            ' The procedure receives the form table name and the filer id as parameters. Only the
            ' first two of the array's three slots are set.
            arPrams(0) = New SqlParameter("@FormTable", "IrsFormData3922")
            arPrams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", arPrams)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' For each row, this writes validation messages into Error, removes rows with no name and no
    ''' errors, and fills default form columns. Rows that pass validation keep an empty Error, which
    ''' later methods rely on.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim intCounter As Integer
        Try

            For intCounter = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is shared, so it is reset for each row. Every row's message list
                ' starts with "Error |", the prefix GetImportErrorData looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                Dim dictErrorResult As Dictionary(Of String, String)

                ' An empty country becomes "US". Any other code goes through GetCountry, which can
                ' replace it with an empty string. That decides which state and postal columns
                ' ValidateFields and Modify read.
                If (DtImportedExcel.Rows(intCounter).Item("COUNTRYCODE").ToString() = String.Empty) Then
                    DtImportedExcel.Rows(intCounter).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(intCounter).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(intCounter).Item("COUNTRYCODE").ToString())
                End If

                ' Each dictionary key is split as "display name|columns", with the columns
                ' separated by commas. The message is appended once for each listed column that
                ' exists in the table. For example, key "Name|FIRSTNAME,LASTNAME" with message
                ' "Required" makes Error "Error |Required|Required|".
                dictErrorResult = ValidateFields(DtImportedExcel.Rows(intCounter))
                For Each kvp In dictErrorResult
                    Dim strFieldDisplayName() As String = kvp.Key.Split("|")
                    Dim strColumnNames() As String = strFieldDisplayName(1).Split(",")

                    For Each col As String In strColumnNames
                        If DtImportedExcel.Columns.Contains(col) Then

                            StrValidationResult = kvp.Value

                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(intCounter).Item("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with both names empty and no validation message is marked "Blank" so the
                ' next loop removes it. A nameless row that does have validation messages stays as
                ' an error row.
                If ((DtImportedExcel.Rows(intCounter).Item("FIRSTNAME").ToString() = String.Empty) AndAlso (DtImportedExcel.Rows(intCounter).Item("LASTNAME").ToString() = String.Empty)) Then
                    If (DtImportedExcel.Rows(intCounter).Item("Error").ToString() = String.Empty) Then
                        DtImportedExcel.Rows(intCounter).Item("Error") = "Blank"
                        DtImportedExcel.Rows(intCounter).Item("TIN") = "Blank"
                        DtImportedExcel.Rows(intCounter).Item("FIRSTNAME") = "Name_Missing"
                    End If
                End If

            Next

            System.Threading.Thread.Sleep(100)

            ' Removal runs from the end so that earlier indexes do not shift before they are
            ' visited.
            For intCounter = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(intCounter).Item("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(intCounter)
                End If
            Next

            ' Every remaining row, error or not, gets the same default status values, the filer
            ' id, and the sheet name as FileType.
            For intCounter = 0 To DtImportedExcel.Rows.Count - 1

                ' The column was added as "isVoid". DataRow lookup by name falls back to a
                ' case-insensitive match, so "IsVoid" finds it.
                DtImportedExcel.Rows(intCounter).Item("IsVoid") = "False"
                DtImportedExcel.Rows(intCounter).Item("IsCorrected") = "False"
                DtImportedExcel.Rows(intCounter).Item("TaxYear") = "2017"
                DtImportedExcel.Rows(intCounter).Item("IsPrinted") = "False"
                DtImportedExcel.Rows(intCounter).Item("ClientId") = "1"
                DtImportedExcel.Rows(intCounter).Item("IsEfile") = "False"
                DtImportedExcel.Rows(intCounter).Item("IsFinished") = "True"
                DtImportedExcel.Rows(intCounter).Item("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(intCounter).Item("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting DefaultView affects only the view. The index-based loops in the other
            ' methods still walk Rows in import order.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            System.Threading.Thread.Sleep(100)

            'errors finished
            System.Threading.Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = intCounter To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        ' Returns Nothing on success. An exception is shown in a message box and returned.
        Return (Nothing)

    End Function

    ''' <summary>
    ''' Copies each row whose Error starts with "Error" into DtError. Rows that passed validation
    ''' have an empty Error and are skipped. Failures are shown in a message box, and the method
    ''' always returns an empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()


            Dim strError As String
            Dim dr As DataRow
            dr = DtError.NewRow()
            For t As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strError = String.Empty
                strError = DtImportedExcel.Rows(t).Item("Error").ToString()
                ' The prefix check picks out the failing rows from ValidateExcelData, including
                ' those marked by its catch block.
                If strError.Length > 0 AndAlso strError.Substring(0, 5) = "Error" Then
                    dr = DtError.NewRow()

                    dr("FilerId") = DtImportedExcel.Rows(t).Item("FilerId")
                    dr("TIN") = DtImportedExcel.Rows(t).Item("TIN").ToString()
                    dr("FIRSTNAME") = DtImportedExcel.Rows(t).Item("FIRSTNAME").ToString()
                    dr("LASTNAME") = DtImportedExcel.Rows(t).Item("LASTNAME").ToString()
                    dr("ADDRESS1") = DtImportedExcel.Rows(t).Item("ADDRESS1").ToString()
                    dr("ADDRESS2") = DtImportedExcel.Rows(t).Item("ADDRESS2").ToString()
                    dr("CITY") = DtImportedExcel.Rows(t).Item("CITY").ToString()
                    dr("STATE") = DtImportedExcel.Rows(t).Item("STATE").ToString()
                    dr("ZIP") = DtImportedExcel.Rows(t).Item("ZIP").ToString()
                    dr("FileType") = DtImportedExcel.Rows(t).Item("FileType").ToString()
                    dr("Error") = DtImportedExcel.Rows(t).Item("Error").ToString()

                    DtError.Rows.Add(dr)
                End If
            Next
            ' The caller receives DtError itself, not a copy, so the Clear at the next call also
            ' empties the caller's table.
            excelErrorTable = DtError
            System.Threading.Thread.Sleep(100)


        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds Error as a status. Every row with any message is removed, so only rows that passed
    ''' validation remain. These start as "1", and those already known as recipients for this filer
    ''' become "2". The method ends without a Return, so callers get Nothing.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Removal runs from the end so that earlier indexes do not shift before they are visited.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(i).Item("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        ' "1" is the status Modify and Update look for before creating or updating a recipient.
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i).Item("Error") = "1"
        Next

        Dim strTin As String = String.Empty
        Dim strFirstName As String = String.Empty
        Dim strLastName As String = String.Empty
        Dim strError As String = String.Empty

        Try

            For t As Integer = 0 To DtImportedExcel.Rows.Count - 1

                strTin = DtImportedExcel.Rows(t).Item("TIN").ToString()
                strFirstName = DtImportedExcel.Rows(t).Item("FIRSTNAME").ToString()
                strLastName = DtImportedExcel.Rows(t).Item("LASTNAME").ToString()
                ' The lookup key is the TIN, first name and last name joined by single spaces and
                ' trimmed. A row with no TIN gives "first last". The same key is built in Modify,
                ' Update and PrepareData.
                Dim str As String = strTin & " " & strFirstName & " " & strLastName
                str = str.Trim

                Dim arPrams(2) As SqlParameter

                arPrams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                arPrams(1) = New SqlParameter("@Number", str)

                Dim dsReturn1 As DataSet
                dsReturn1 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", arPrams)
                ' Found recipients get "2", so Modify and Update skip them.
                If dsReturn1.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(t).Item("Error") = "2"
                End If

            Next
        Catch ex As Exception
            ' A failed lookup stops the loop, and the rows after it keep "1".
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces this filer's stored error rows with the current DtError rows. The delete and its
    ''' save run outside the Try, so failures there reach the caller. The method returns Nothing.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' Old rows for the filer are deleted and saved before any new row is added.
        _Context.ErrorExcels.RemoveRange(_Context.ErrorExcels.Where(Function(x) x.FilerId = CurrFilerVm.Id))
        _Context.SaveChanges()

        Try
            Dim RecordCountPerFiler As Integer = DtError.Rows.Count - 1
            Dim ErrorObj As LanraNix.TaxSoftware.Model.ErrorExcel
            Dim j As Integer = 0
            ' DtError is read from last to first while j counts up. With three error rows, row 2
            ' gets RecordCountPerFiler 1, row 1 gets 2, and row 0 gets 3.
            For i = RecordCountPerFiler To 0 Step -1
                j = j + 1
                ErrorObj = New LanraNix.TaxSoftware.Model.ErrorExcel()
                ErrorObj.FilerId = CurrFilerVm.Id.ToString()
                ErrorObj.RecordCountPerFiler = j
                ErrorObj.TaxId = DtError.Rows(i).Item("TIN").ToString()
                ErrorObj.FirstName = DtError.Rows(i).Item("FIRSTNAME").ToString()
                ErrorObj.LastName = DtError.Rows(i).Item("LASTNAME").ToString()
                ErrorObj.Address1 = DtError.Rows(i).Item("ADDRESS1").ToString()
                ErrorObj.Address2 = DtError.Rows(i).Item("ADDRESS2").ToString()
                ErrorObj.City = DtError.Rows(i).Item("CITY").ToString()
                ErrorObj.State = DtError.Rows(i).Item("STATE").ToString()
                ErrorObj.Zip = DtError.Rows(i).Item("ZIP").ToString()
                ErrorObj.FileType = DtError.Rows(i).Item("FileType").ToString()
                ErrorObj.ValidationError = DtError.Rows(i).Item("Error").ToString()

                _Context.ErrorExcels.Add(ErrorObj)

                ' Each row is saved as soon as it is added. If a later row fails, the rows before
                ' it stay stored.
                If _Context.ChangeTracker.HasChanges() Then
                    _Context.SaveChanges()
                End If

            Next
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return (Nothing)
    End Function

    ''' <summary>
    ''' Creates or updates a recipient for each row with status "1". Where a recipient id is
    ''' obtained, it replaces that row's Error value for PrepareData and UpdateTaxForm. Failures are
    ''' shown in a message box. When dicErrors is empty, the function ends without Return and gives
    ''' Nothing.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dicErrors As New Dictionary(Of String, String)
        Dim dictErrorsAdd As New Dictionary(Of String, String)

        Try
            Dim strTIN As String = String.Empty
            Dim strFullName As String = String.Empty
            Dim iRowNo As Integer = 0
            For Each rowItem In DtImportedExcel.Rows
                Dim strErrors As String() = rowItem.ToString.Split("|")
                ' ValidateExcelData sets ClientId to "1" on every row, so in practice the Error
                ' status decides which rows are processed. Rows marked "2" or holding anything
                ' else are skipped.
                If rowItem("Error") = "1" AndAlso rowItem("ClientId") = "1" Then
                    ' strTIN is limited to 11 characters for the lookup key and the encrypted
                    ' TaxId parameter, while the view model's TaxId below uses a limit of 12.
                    strTIN = StringUtil.GetLeft(rowItem("TIN"), 11)
                    Dim newRecipVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With newRecipVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rowItem("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rowItem("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rowItem("CITY"), 41)
                        ' "us" in any letter case selects the STATE and ZIP columns. Any other
                        ' code, including an empty one, selects PROVINCE and POSTALCODE.
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rowItem("COUNTRYCODE"), 2)
                        ''If country code in excel is US or Empty then US state and Zip code fileds are from excel else Canada Province and Postal code
                        ''are from Excel
                        If StringUtil.GetLeft(rowItem("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowItem("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowItem("ZIP"), 11)
                        Else
                            ' The province and postal fields have their own length limits,
                            ' separate from the US state and ZIP limits.
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowItem("PROVINCE"), 22)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowItem("POSTALCODE"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(rowItem("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(rowItem("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rowItem("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rowItem("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rowItem("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rowItem("SUFFIX"), 4)
                        strFullName = strTIN + " " + StringUtil.GetLeft(rowItem("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(rowItem("LASTNAME"), 41)
                        .Description = strFullName
                    End With
                    'Check if Recipient exists in table, use Recipient VM
                    strFullName = strTIN + " " + StringUtil.GetLeft(rowItem("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(rowItem("LASTNAME"), 41)
                    ' Trimmed the same way as in DeleteExcelErrorData, so the key matches the one
                    ' that step looked up.
                    strFullName = strFullName.Trim

                    Dim arPrams(2) As SqlParameter

                    arPrams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    arPrams(1) = New SqlParameter("@Number", strFullName)
                    Dim dsReturn As DataSet
                    dsReturn = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", arPrams)
                    Dim dtReturn As DataTable = dsReturn.Tables(0)
                    ' When a recipient already exists, Error takes its id from the first result
                    ' column, and the view model takes the id and business entity id from the
                    ' first two columns before Update.
                    If (dtReturn.Rows.Count > 0) Then
                        DtImportedExcel(iRowNo).Item("Error") = dtReturn.Rows(0).Item(0)
                        newRecipVm.Id = dtReturn.Rows(0).Item(0)
                        newRecipVm.BusinessEntityId = dtReturn.Rows(0).Item(1)
                        newRecipVm.Update()
                    Else
                        ''If Recipient doesnot exists in Table insert in tblRecipientEntity and tblRecipient
                        Dim arPrams1(5) As SqlParameter

                        ' Searches by the encrypted TIN and the names. Only the first five of the
                        ' array's six slots are set.
                        arPrams1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strTIN))
                        arPrams1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(rowItem("FIRSTNAME"), 41))
                        arPrams1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(rowItem("LastName"), 41))
                        arPrams1(3) = New SqlParameter("@CompanyName", "")
                        arPrams1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim dsReturn1 As DataSet
                        dsReturn1 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", arPrams1)

                        ' When an entity matches, UpdateRecipient returns a recipient id. That id
                        ' goes into Error and the view model, and the entity id becomes
                        ' BusinessEntityId.
                        If (dsReturn1.Tables(0).Rows.Count > 0) Then
                            Dim arPrams2(2) As SqlParameter
                            arPrams2(0) = New SqlParameter("@RecipientEntityId", dsReturn1.Tables(0).Rows(0).Item(0))
                            arPrams2(1) = New SqlParameter("@FullName", strFullName)
                            Dim dsReturn2 As DataSet
                            dsReturn2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", arPrams2)
                            DtImportedExcel(iRowNo).Item("Error") = dsReturn2.Tables(0).Rows(0).Item(0)
                            newRecipVm.Id = dsReturn2.Tables(0).Rows(0).Item(0)
                            newRecipVm.BusinessEntityId = dsReturn1.Tables(0).Rows(0).Item(0)
                        End If
                        ' Update runs whether or not an entity matched. When none matched, the
                        ' view model keeps Id 0 and the row's Error stays "1".
                        newRecipVm.Update()
                    End If
                End If
                ' For Each provides no index, so this counter counts every row, including skipped
                ' ones, to stay equal to the row's position in Rows.
                iRowNo = iRowNo + 1
            Next

            ' _Context is saved once after all rows, separately from the work done by the stored
            ' procedures and RecipientVM.Update.
            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records")
        End Try

        ' dicErrors is returned only when it holds entries. Otherwise the function gives Nothing.
        If dicErrors.Count > 0 Then Return dicErrors

    End Function

    ''' <summary>
    ''' Same flow as Modify.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim dicErrors As New Dictionary(Of String, String)
        Dim dictErrorsAdd As New Dictionary(Of String, String)

        Try
            Dim strTIN As String = String.Empty
            Dim strFullName As String = String.Empty
            Dim iRowNo As Integer = 0
            For Each rowItem In DtImportedExcel.Rows
                Dim strErrors As String() = rowItem.ToString.Split("|")
                If rowItem("Error") = "1" AndAlso rowItem("ClientId") = "1" Then
                    strTIN = StringUtil.GetLeft(rowItem("TIN"), 11)
                    Dim newRecipVm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With newRecipVm
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rowItem("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rowItem("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rowItem("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rowItem("COUNTRYCODE"), 2)
                        ''If country code in excel is US or Empty then US state and Zip code fileds are from excel else Canada Province and Postal code
                        ''are from Excel
                        If StringUtil.GetLeft(rowItem("COUNTRYCODE"), 2).ToLower() = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowItem("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowItem("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowItem("PROVINCE"), 22)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowItem("POSTALCODE"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(rowItem("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(rowItem("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rowItem("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rowItem("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rowItem("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rowItem("SUFFIX"), 4)
                        strFullName = strTIN + " " + StringUtil.GetLeft(rowItem("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(rowItem("LASTNAME"), 41)
                        .Description = strFullName
                    End With
                    ' Builds the same trimmed key as Modify, trimming the value already built
                    ' instead of rebuilding it.
                    strFullName = strFullName.Trim
                    'Check if Recipient exists in table, use Recipient VM
                    Dim arPrams(2) As SqlParameter

                    arPrams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    arPrams(1) = New SqlParameter("@Number", strFullName)
                    Dim dsReturn As DataSet
                    dsReturn = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", arPrams)
                    Dim dtReturn As DataTable = dsReturn.Tables(0)
                    If (dtReturn.Rows.Count > 0) Then
                        DtImportedExcel(iRowNo).Item("Error") = dsReturn.Tables(0).Rows(0).Item(0)
                        newRecipVm.Id = dtReturn.Rows(0).Item(0)
                        newRecipVm.BusinessEntityId = dtReturn.Rows(0).Item(1)
                        newRecipVm.Update()
                    Else
                        ''If Recipient doesnot exists in Table insert in tblRecipientEntity and tblRecipient
                        Dim arPrams1(5) As SqlParameter

                        arPrams1(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(strTIN))
                        arPrams1(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(rowItem("FIRSTNAME"), 41))
                        arPrams1(2) = New SqlParameter("@LastName", StringUtil.GetLeft(rowItem("LastName"), 41))
                        arPrams1(3) = New SqlParameter("@CompanyName", "")
                        arPrams1(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)

                        Dim dsReturn1 As DataSet
                        dsReturn1 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", arPrams1)

                        If (dsReturn1.Tables(0).Rows.Count > 0) Then
                            Dim arPrams2(2) As SqlParameter
                            arPrams2(0) = New SqlParameter("@RecipientEntityId", dsReturn1.Tables(0).Rows(0).Item(0))
                            arPrams2(1) = New SqlParameter("@FullName", strFullName)
                            Dim dsReturn2 As DataSet
                            dsReturn2 = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", arPrams2)
                            DtImportedExcel(iRowNo).Item("Error") = dsReturn2.Tables(0).Rows(0).Item(0)
                            newRecipVm.Id = dsReturn2.Tables(0).Rows(0).Item(0)
                            newRecipVm.BusinessEntityId = dsReturn1.Tables(0).Rows(0).Item(0)
                        End If
                        newRecipVm.Update()
                    End If
                End If
                iRowNo = iRowNo + 1
            Next

            _Context.SaveChanges()
            System.Threading.Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records")
        End Try

        If dicErrors.Count > 0 Then Return dicErrors

    End Function
    ''' <summary>
    ''' Does nothing and reports success with an empty string.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String

        Return (String.Empty)
    End Function

    ''' <summary>
    ''' Prepare data before saving.
    ''' </summary>
    Public Overrides Sub PrepareData()

        Try
            ' Yes, zero based here.
            Dim rowIndex As Integer
            ' Overwrites Error on every row with the id of the recipient matching the TIN-and-name
            ' key, or with "0" when none matches. UpdateTaxForm reads this value.
            For rowIndex = 0 To (DtImportedExcel.Rows.Count - 1)

                Dim strTin As String
                Dim strFirstName As String
                Dim strLastName As String
                Dim strFullName As String = String.Empty
                strTin = DtImportedExcel(rowIndex).Item("TIN").ToString()
                strFirstName = DtImportedExcel(rowIndex).Item("FIRSTNAME").ToString()
                strLastName = DtImportedExcel(rowIndex).Item("LASTNAME").ToString()
                ' Same key format as DeleteExcelErrorData, Modify and Update, so rows saved by
                ' those methods are found here.
                strFullName = strTin & " " & strFirstName & " " & strLastName
                strFullName = strFullName.Trim
                Dim dtReturn As DataTable

                Dim arPrams(2) As SqlParameter

                arPrams(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                arPrams(1) = New SqlParameter("@Number", strFullName)
                Dim dsReturn As DataSet
                dsReturn = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", arPrams)
                dtReturn = dsReturn.Tables(0)
                If (dtReturn.Rows.Count > 0) Then
                    DtImportedExcel(rowIndex).Item("Error") = dtReturn.Rows(0).Item(0)
                Else
                    ' "0" makes UpdateTaxForm skip the row.
                    DtImportedExcel(rowIndex).Item("Error") = "0"
                End If

            Next
        Catch ex As Exception
            ' A failed lookup stops the loop, and the remaining rows keep the Error values left by
            ' the earlier steps.
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Saves one 3922 form per row through SaveForm3922, using the recipient id that PrepareData
    ''' left in Error. Failures are shown in a message box, and the function ends without a Return.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each row In DtImportedExcel.Rows

                ' Error must hold a whole-number recipient id by now, or 0 for a row whose
                ' recipient PrepareData did not find, which gets no form. A non-numeric value
                ' throws, and the catch skips the rest of the rows, while forms already saved
                ' stay saved.
                Dim recipientId As Integer = CInt(Trim(row("Error").ToString()))
                If recipientId = 0 Then Continue For
                ' The new form's ClientId is the ClientId of the recipient's newest form plus one,
                ' or 1 if the recipient has none. For example, an existing "3" gives "4".
                Dim latestClientId As String = _Context.IrsFormData3922.Where(Function(form) form.RecipientId = recipientId).OrderByDescending(Function(form) form.Id).Take(1).Select(Function(form) form.ClientId).FirstOrDefault()

                If (String.IsNullOrWhiteSpace(latestClientId)) Then
                    latestClientId = 1
                Else
                    latestClientId = Integer.Parse(latestClientId) + 1
                End If

                Dim arrError As String() = row.ToString.Split("|")
                Dim arixParamS1(19) As SqlParameter

                ' Maps the sheet's boxes to form fields: BOX1, BOX2 and BOX7 are dates, and BOX3
                ' to BOX6 and BOX8 are amounts and share counts with their own length limits.
                arixParamS1(0) = New SqlParameter("@IsEFIle", "False")
                arixParamS1(1) = New SqlParameter("@RecipientId", CInt(Trim(row("Error").ToString())))
                ' Dates go through GetDateTimeStr, so Excel serial numbers and date text both
                ' reach the procedure as short-date strings.
                arixParamS1(2) = New SqlParameter("@Dategranted", GetDateTimeStr(row("BOX1").ToString()))
                arixParamS1(3) = New SqlParameter("@DateExercised", GetDateTimeStr(row("BOX2").ToString()))

                arixParamS1(4) = New SqlParameter("@AmtExercisePrice", StringUtil.GetLeft(row("BOX5"), 13))
                arixParamS1(5) = New SqlParameter("@AmtFMVGrant", StringUtil.GetLeft(row("BOX3"), 14))
                arixParamS1(6) = New SqlParameter("@AmtFMVExercise", StringUtil.GetLeft(row("BOX4"), 14))
                arixParamS1(7) = New SqlParameter("@NumberOfShares", StringUtil.GetLeft(row("BOX6"), 9))
                arixParamS1(8) = New SqlParameter("@DateTransferred", GetDateTimeStr(row("BOX7").ToString()))
                arixParamS1(9) = New SqlParameter("@AmtDeterminedOption", StringUtil.GetLeft(row("BOX8"), 13))
                ' The tax year comes from SoftwareTaxYear, not from the row's TaxYear column.
                arixParamS1(12) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                arixParamS1(13) = New SqlParameter("@IsFinished", CStr(True))
                arixParamS1(14) = New SqlParameter("@ClientId", latestClientId)
                arixParamS1(15) = New SqlParameter("@IsVoid", "False")
                arixParamS1(16) = New SqlParameter("@IsPrinted", "False")

                arixParamS1(17) = New SqlParameter("@IsCorrected", "False")
                arixParamS1(18) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20))
                arixParamS1(19) = New SqlParameter("@IsEdit", "False")
                ' Each form is saved by its own procedure call.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm3922", arixParamS1)

            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data")
        End Try

    End Function
    ''' <summary>
    ''' Converts an Excel cell value to a short-date string. Numeric text is treated as an OLE
    ''' Automation date serial with its fraction dropped. Other text goes through DateTime.TryParse
    ''' under the current culture.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String
        Dim str As String
        If Not String.IsNullOrWhiteSpace(dtStr) Then
            If IsNumeric(dtStr) Then
                ' For example, "43000.75" becomes 43000, FromOADate turns that into a date at
                ' midnight, and assigning the result to str formats it as the culture's short
                ' date.
                str = DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
            Else
                Dim dt As DateTime
                ' Text that parses, such as "1/15/2017" under a US culture, is re-formatted with
                ' the culture's "d" pattern.
                If (DateTime.TryParse(dtStr, dt)) Then
                    str = dt.ToString("d")
                Else
                    ' Text that is neither numeric nor parsable as a date is returned unchanged,
                    ' so the validator reports it. Blank input gives an empty string.
                    str = dtStr
                End If
            End If
        Else
            str = String.Empty
        End If
        Return str
    End Function

    ''' <summary>
    ''' Copies one row into a new recipient and form view model and returns the 3922 validator's
    ''' messages. ValidateExcelData splits each key into a display name and a comma-separated list
    ''' of column names.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim vmRecipient = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        vmRecipient.TaxId = drImportedExcel("TIN").ToString
        vmRecipient.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        vmRecipient.PersonNameMiddle = drImportedExcel("MIDNAME").ToString
        vmRecipient.PersonNameLast = drImportedExcel("LASTNAME").ToString
        vmRecipient.PersonNameSuffix = drImportedExcel("SUFFIX").ToString

        ' EntityAddress is replaced with a new AddressInfo before it is filled, so nothing from
        ' the view model's constructor remains in the address.
        vmRecipient.EntityAddress = New AddressInfo
        vmRecipient.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString
        vmRecipient.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString
        vmRecipient.EntityAddress.City = drImportedExcel("CITY").ToString
        ' The comparison below ignores letter case. A code that GetCountry turned into an empty
        ' string falls to the PROVINCE and POSTALCODE branch.
        vmRecipient.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString
        vmRecipient.Phone.Number = drImportedExcel("PHONE").ToString
        ''If country code in excel is US or Empty then US state and Zip code fileds are from excel else Canada Province and Postal code
        ''are from Excel
        If UCase((vmRecipient.EntityAddress.CountryCode)) = "US" Then
            vmRecipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
            vmRecipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString
        Else
            vmRecipient.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString
            vmRecipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString
        End If

        ' Recipient fields are passed uncut, but the box amounts are cut to the same limits
        ' UpdateTaxForm uses. The validator therefore checks the amounts as they would be saved.
        Dim formData3922 As New IrsForm3922VM(vmRecipient)
        formData3922.Dategranted = GetDateTimeStr(drImportedExcel("BOX1").ToString())
        formData3922.DateExercised = GetDateTimeStr(drImportedExcel("BOX2").ToString())
        formData3922.AmtFMVGrant = StringUtil.GetLeft((drImportedExcel("BOX3")), 14)
        formData3922.AmtFMVExercise = StringUtil.GetLeft((drImportedExcel("BOX4")), 14)
        formData3922.AmtExercisePrice = StringUtil.GetLeft((drImportedExcel("BOX5")), 13)
        formData3922.NumberOfShares = StringUtil.GetLeft((drImportedExcel("BOX6")), 9)
        formData3922.DateTransferred = GetDateTimeStr(drImportedExcel("BOX7").ToString())
        formData3922.AmtDeterminedOption = StringUtil.GetLeft((drImportedExcel("BOX8")), 13)
        Dim validator As New LanraNix.TaxSoftware.ViewModel.Validation.FormValidation._3922Validator()

        ' An empty dictionary means the row passed. ValidateExcelData then leaves the row's Error
        ' empty.
        Return validator.ValidImport(formData3922)

    End Function

#End Region
End Class
