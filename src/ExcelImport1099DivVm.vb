' Imports 1099-DIV records for the current filer from an Excel template into the tax-form tables.
' GetExcelData copies the workbook, checks that its package Title contains the software tax year,
' and reads the 1099DIV sheet through OLE DB into the shared DtImportedExcel table. It then strips
' the instruction rows and adds bookkeeping columns. The "Error" column carries each row's state
' from step to step: first validation text or "Blank", then "1" or "2" from DeleteExcelErrorData,
' then a recipient Id from Modify, Update or PrepareData, which UpdateTaxForm reads to save each
' form. Rows with validation text go to DtError and then to the ErrorExcels table, so each step
' relies on the markers left by the step before it.
#Region "Imports"

Imports System.IO
Imports System.Reflection
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Entity
Imports System.Linq
Imports System.Data.OleDb
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Threading
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.ViewModel.Validation

#End Region

''' <summary>
''' Every method works on the same DtImportedExcel and DtError tables, so each call sees the rows,
''' columns and markers left by the calls made before it.
''' </summary>
Public Class ExcelImport1099DivVm
    Inherits _BaseExcelImport

#Region "   Declarations"

    Private _vm As FilerVm
    ''' <summary>
    ''' Host view model handed to every RecipientVM this class builds; it stays Nothing until
    ''' SetVmMdiHost is called.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    Private _currRecipientVm As RecipientVM

#End Region

#Region "   Properties"

    Public WriteOnly Property SetVmFiler As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property
    ''' <summary>
    ''' DirectCast throws InvalidCastException for any object that is not an MdiHostVM; Nothing is
    ''' accepted and stored as is.
    ''' </summary>
    Public WriteOnly Property SetVmMdiHost As Object
        Set(value As Object)
            _currMdiHostVm = DirectCast(value, MdiHostVM)
        End Set
    End Property


    Public WriteOnly Property SetVmRecipient As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property

    Protected Overrides Property NameOfExcelWorksheet
    ''' <summary>
    ''' With no As clause this property is typed Object, so the arithmetic done on it in
    ''' GetExcelData and RemoveImportInstructionRows is resolved at run time.
    ''' </summary>
    Protected Property CountOfInstructionRows
    Protected Property FirstRow As String
    Protected Property StartCell As String
    Protected Property EndCell As String
    Public Shared Property Message As String

#End Region
    ''' <summary>
    ''' Nine instruction rows are counted from the top of the sheet. Row 1 supplies the column names
    ''' (HDR=YES) and RemoveImportInstructionRows drops the next eight, so record data starts on
    ''' sheet row 10.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099DIV"
        CountOfInstructionRows = 9
        FirstRow = "A1:AN1"
        StartCell = "A1"
    End Sub

    ''' <summary>
    ''' A lookup that finds a row returns the code that was passed in, not the country name. When no
    ''' row matches, FirstOrDefault yields Nothing and ToString throws, so the Catch turns an
    ''' unknown code into an empty string.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Dim Country = (From form In _Context.lkupCountries
                           Where form.Code = CountryCode Select form.Name).FirstOrDefault.ToString
            Return CountryCode
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    Protected Overrides Sub SetSettings()

    End Sub

#Region "   Methods"

    '' ''Read excel file from here and put the data table into DtExcel
    '' ''add any missing fields which do not exist in excel to the datatable
    '' ''Update Excel Datatable
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        ' An empty return means success; failures inside the inner Try blocks return a user-facing
        ' message instead. Exception types other than OleDbException, such as one thrown by
        ' FileCopy, propagate to the caller.
        Try

            Dim TempfileLocation As String = "Temp"
            Dim Folder As String = My.Application.Info.DirectoryPath & "\" & TempfileLocation & "\"
            ' The chosen workbook is copied to Temp\excel.xlsx under the application folder. From
            ' here on Folder holds the full path of that copy, and only the copy is read and later
            ' deleted.
            FileCopy(excelFileLocation, Folder & "excel.xlsx")

            Folder = Folder & "excel.xlsx"
            Dim SpreadsheetTestDocument As SpreadsheetDocument
            Try
                ' The package is opened read-only only so its core properties can be inspected. A
                ' file that is not a valid Open XML package returns the message at once.
                SpreadsheetTestDocument = SpreadsheetDocument.Open(Folder, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."

            End Try

            Dim Temp As String
            Temp = SpreadsheetTestDocument.PackageProperties.Title

            ' Template check: the package Title must be set and must contain the software tax year.
            ' Anything else is rejected as not the template.
            If Temp IsNot Nothing Then


                SpreadsheetTestDocument.Close()
                ' This is a substring test. Any Title that contains the digits of SoftwareTaxYear
                ' anywhere passes, and every other Title is rejected with the template message.
                If (Temp.ToString.Contains(BaseVm.SoftwareTaxYear.ToString)) Then


                    EndCell = "AM"
                    ' + binds tighter than &, so the row number is added before it is joined to
                    ' the column letters. With 50 records requested, 50 + 9 gives EndCell "AM59".
                    EndCell = EndCell & CountOfRecordsRequested + CountOfInstructionRows
                    ' HDR=YES makes the first row of the range the column names (rfin, rname1, f1a
                    ' and so on) that every later method indexes by name.
                    Dim ConStr As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", Folder)
                    Dim _ExcelConn As New OleDbConnection(ConStr)
                    ' This zero check runs after the connection object is built but before
                    ' anything is opened or read.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If
                    ' For the example above, the query is SELECT * FROM [1099DIV$A1:AM59]. That
                    ' yields 58 data rows, and 8 of them are instruction rows removed later, which
                    ' leaves the 50 requested.
                    Dim query As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Try
                        Dim da As New OleDbDataAdapter(query, _ExcelConn)
                        ' Clear removes the rows but keeps columns from an earlier import, so the
                        ' guard in CreateImportDataTableFields finds "Error" already present and
                        ' adds nothing.
                        DtImportedExcel.Clear()
                        da.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any failure during the fill, including a workbook without a sheet named
                        ' 1099DIV, is reported as the wrong template.
                        Return "Please choose a " & NameOfExcelWorksheet & " template."
                    End Try

                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If

                    'Edit existing column and get the data ready to save in the table.
                    RemoveImportInstructionRows()
                    ' Columns are added only after the instruction rows are gone. DeleteExtraNum's
                    ' result is what the caller receives through the ByRef excelDataTable.
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                    ' The temporary copy is deleted only on this success path.
                    Kill(Folder)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                ' The package is closed before returning, so the copy is not left open.
                SpreadsheetTestDocument.Close()
                Return "Please get the template and try again."
            End If


        Catch oleEx As OleDb.OleDbException
            ' The code maps this one OLE DB error code to the message about the workbook still
            ' being open. Any other OLE DB error is returned with its text and the method name.
            If oleEx.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            Else
                Return String.Format("Error in {0} : {1})", "GetExcelData", oleEx.Message)
            End If
        End Try


        Return String.Empty
    End Function

    '' ''Remove the Extra rows which in Excel were set for instruction
    Protected Overrides Function RemoveImportInstructionRows() As String
        ' Fewer than nine rows means there is nothing safe to strip. The method then returns a
        ' message and leaves the rows untouched.
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        ' Indices 7 down to 0 remove eight rows. The header row is already consumed by HDR=YES, so
        ' nine sheet rows are dropped in all. Going backward keeps each remaining index valid
        ' while rows are removed.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function

    '' ''Add the extra fileds (Columns in Datatable)
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        ' Adding a column name that already exists throws, so the presence of "Error" serves as
        ' the sign that all ten columns were added before. If a sheet supplies its own "Error"
        ' column, none of the other nine are added.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(System.String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(System.String)})
            ' FilerId is the only non-string column here. ValidateExcelData fills it from
            ' CurrFilerVm.Id for every row that is kept.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(System.Int32)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(System.String)})

        End If

        Return String.Empty

    End Function

    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' '' ''Error Data Table
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rfin", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rname1", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "LastName", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "CompanyName", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress1", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress2", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rcity", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rstate", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rzip", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(System.String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(System.String)})

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Removes the filer's existing forms from IrsFormData1099Div through the DeleteFormsByFiler
    ''' stored procedure. The Catch only rethrows, so callers see the original exception.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim spParams(2) As SqlParameter
            spParams(0) = New SqlParameter("@FormTable", "IrsFormData1099Div")
            spParams(1) = New SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "DeleteFormsByFiler", spParams)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Overrides Function ValidateExcelData(ByRef excelDataTable As System.Data.DataTable) As String

        Dim RowCounter As Integer
        Dim StrCheck As String

        Try


            ' StrErrorResult is reset to the "Error |" prefix for each row, so messages never
            ' carry over from one row to the next.
            For RowCounter = 0 To DtImportedExcel.Rows.Count - 1
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' An empty country code defaults to "US". Any other code goes through GetCountry,
                ' so an unrecognised code becomes empty and the row later takes the non-US address
                ' branch.
                If DtImportedExcel.Rows(RowCounter)("CountryCode").ToString() = String.Empty Then
                    DtImportedExcel.Rows(RowCounter)("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(RowCounter)("CountryCode") = GetCountry(DtImportedExcel.Rows(RowCounter)("CountryCode").ToString())

                End If
                StrCheck = DtImportedExcel.Rows(RowCounter)("rfatca").ToString().ToUpper()
                ' The flag text is upper-cased and passed through BooleanCheck. The result is
                ' stored back, and UpdateTaxForm sends it as @IsFATCA; @IsSecondTaxIdNoted is
                ' filled the same way from r2notice.
                DtImportedExcel.Rows(RowCounter)("rfatca") = ExcelUtil.BooleanCheck(StrCheck)

                StrCheck = DtImportedExcel.Rows(RowCounter)("r2notice").ToString().ToUpper()
                DtImportedExcel.Rows(RowCounter)("r2notice") = ExcelUtil.BooleanCheck(StrCheck)

                ' Each key must hold a "|" followed by comma-separated field names, because
                ' Split("|"c)(1) is read. For a key such as "x|rfin,rname1" with both columns
                ' present, the message is appended twice.
                Dim errorList As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(RowCounter))
                For Each error1 As KeyValuePair(Of String, String) In errorList
                    For Each fieldName As String In error1.Key.Split("|"c)(1).Split(","c)
                        If DtImportedExcel.Columns.Contains(fieldName) Then
                            StrValidationResult = error1.Value
                            StrErrorResult.Append(StrValidationResult & "|")

                            ' The cell receives the builder's cumulative text, so a row with two
                            ' hits ends as "Error |msg1|msg2|".
                            DtImportedExcel.Rows(RowCounter)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' A row counts as blank only when every name field is empty and it has no
                ' validation error; rows with errors keep their messages instead.
                If DtImportedExcel.Rows(RowCounter)("rname1").ToString() = String.Empty AndAlso DtImportedExcel.Rows(RowCounter)("LastName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(RowCounter)("CompanyName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(RowCounter)("Error").ToString() = String.Empty Then

                    ' These placeholder values mark the row for the removal loop below, so they
                    ' never reach the later save steps.
                    DtImportedExcel.Rows(RowCounter)("Error") = "Blank"
                    DtImportedExcel.Rows(RowCounter)("rfin") = "Blank"
                    DtImportedExcel.Rows(RowCounter)("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(RowCounter)("CompanyName") = "Name_Missing"

                End If

            Next
            Thread.Sleep(100)
            ' Blank rows are removed backward so the indices still to be visited do not shift.
            For RowCounter = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(RowCounter)("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(RowCounter)
                End If
            Next
            ' Every remaining row is stamped with fixed flags. ClientId "1" is the value Modify
            ' and Update test for.
            For RowCounter = 0 To DtImportedExcel.Rows.Count - 1

                DtImportedExcel.Rows(RowCounter)("IsVoid") = "False"
                DtImportedExcel.Rows(RowCounter)("IsCorrected") = "False"
                DtImportedExcel.Rows(RowCounter)("TaxYear") = "2017"
                DtImportedExcel.Rows(RowCounter)("IsPrinted") = "False"
                DtImportedExcel.Rows(RowCounter)("ClientId") = "1"
                DtImportedExcel.Rows(RowCounter)("IsEfile") = "False"
                DtImportedExcel.Rows(RowCounter)("IsFinished") = "True"
                DtImportedExcel.Rows(RowCounter)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(RowCounter)("FileType") = NameOfExcelWorksheet
            Next
            ' Sorting DefaultView changes only the view's order; DtImportedExcel.Rows keeps its
            ' original order, and every loop in this class walks Rows.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"
            Thread.Sleep(100)


            Thread.Sleep(100)

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", MyMsg.FlagType.Msg_Critical + MyMsg.FlagType.Msg_NONE, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = RowCounter To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try
    End Function

    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            ' Clear empties DtError but keeps the columns set up by CreateImportDataErrors.
            DtError.Clear()
            Dim drNew As DataRow = DtError.NewRow
            For RowCounter = 0 To DtImportedExcel.Rows.Count - 1

                Dim Error1 As String = String.Empty
                Error1 = DtImportedExcel.Rows(RowCounter)("Error").ToString

                ' This assumes every non-empty Error value is at least five characters long, as
                ' "Error |..." values are. A shorter value makes Substring throw, and the Catch
                ' shows that message.
                If (Error1.Length > 0) AndAlso (Error1.Substring(0, 5) = "Error") Then
                    drNew = DtError.NewRow
                    drNew("FilerId") = DtImportedExcel.Rows(RowCounter)("FilerId")
                    drNew("rfin") = DtImportedExcel.Rows(RowCounter)("rfin").ToString
                    drNew("rname1") = DtImportedExcel.Rows(RowCounter)("rname1").ToString
                    drNew("LastName") = DtImportedExcel.Rows(RowCounter)("LastName").ToString
                    drNew("CompanyName") = DtImportedExcel.Rows(RowCounter)("CompanyName").ToString
                    drNew("raddress1") = DtImportedExcel.Rows(RowCounter)("raddress1").ToString
                    drNew("raddress2") = DtImportedExcel.Rows(RowCounter)("raddress2").ToString
                    drNew("rcity") = DtImportedExcel.Rows(RowCounter)("rcity").ToString
                    drNew("rstate") = DtImportedExcel.Rows(RowCounter)("rstate").ToString
                    drNew("rzip") = DtImportedExcel.Rows(RowCounter)("rzip").ToString
                    drNew("FileType") = DtImportedExcel.Rows(RowCounter)("FileType").ToString
                    drNew("Error") = DtImportedExcel.Rows(RowCounter)("Error").ToString

                    DtError.Rows.Add(drNew)
                End If
            Next
            ' The ByRef parameter receives a reference to DtError itself, so later changes to
            ' DtError are visible through it.
            excelErrorTable = DtError
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", MyMsg.FlagType.Msg_Critical + MyMsg.FlagType.Msg_NONE, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        Return String.Empty

    End Function

    '' ''Delete Data from Datatable. If its has error, then do not delete that row
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As System.Data.DataTable) As String

        ' Every row with any Error text is removed, including rows flagged by validation, which
        ' should already have been copied to DtError. Going backward keeps the indices valid.
        For RowCount As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(RowCount)("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(RowCount)
            End If
        Next

        For RowCount As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' "1" marks a row as clean and not yet matched; Modify and Update act only on rows
            ' with this value.
            DtImportedExcel.Rows(RowCount)("Error") = "1"

        Next

        Dim rfin As String = String.Empty
        Dim rname1 As String = String.Empty
        Dim LastName As String = String.Empty
        Dim CompanyName As String = String.Empty

        Try

            For RowCounter = 0 To DtImportedExcel.Rows.Count - 1
                rfin = DtImportedExcel.Rows(RowCounter)("rfin").ToString
                rname1 = DtImportedExcel.Rows(RowCounter)("rname1").ToString
                LastName = DtImportedExcel.Rows(RowCounter)("LastName").ToString
                CompanyName = DtImportedExcel.Rows(RowCounter)("CompanyName").ToString

                ' The lookup key is rfin, first name, last name and company name joined by spaces
                ' and trimmed. For rfin "111", rname1 "A", LastName "B" and an empty company name,
                ' the key is "111 A B".
                Dim Name As String = rfin & " " & rname1 & " " & LastName & " " & CompanyName
                Name = Name.Trim
                Dim spParamsRecipient(2) As SqlParameter
                spParamsRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                spParamsRecipient(1) = New SqlParameter("@Number", Name)
                Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spParamsRecipient)

                ' "2" marks a row whose recipient already exists for this filer. Modify and Update
                ' skip it because they only act on "1".
                If dsRecipient.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(RowCounter)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            ' An exception is shown in a message box. Rows after the failing one keep the "1" set
            ' above and are not checked.
            MsgBox(ex.Message)

        End Try

    End Function

    '' ''Put the rows in Datatable which could not validation 
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As System.Data.DataTable) As String
        'Clear All Records first from Table for this Filer
        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)

        'Save Changes
        _Context.SaveChanges()

        Try
            Dim intRecordCounterPerFiler As Integer = 0
            ' DtError is walked from its last row to its first while the counter climbs. With
            ' three error rows, index 2 gets RecordCountPerFiler 1 and index 0 gets 3. The filer's
            ' old ErrorExcels rows are removed and saved before this loop, outside the Try.
            Dim destDT As Integer = DtError.Rows.Count - 1
            For RowCounter As Integer = destDT To 0 Step -1
                intRecordCounterPerFiler += 1

                Dim InsertValue As New ErrorExcel
                InsertValue.FilerId = CurrFilerVm.Id
                InsertValue.RecordCountPerFiler = intRecordCounterPerFiler
                InsertValue.TaxId = DtError.Rows(RowCounter)("rfin").ToString
                InsertValue.FirstName = DtError.Rows(RowCounter)("rname1").ToString
                InsertValue.LastName = DtError.Rows(RowCounter)("LastName").ToString
                InsertValue.CompanyName = DtError.Rows(RowCounter)("CompanyName").ToString
                InsertValue.Address1 = DtError.Rows(RowCounter)("raddress1").ToString
                InsertValue.Address2 = DtError.Rows(RowCounter)("raddress2").ToString
                InsertValue.City = DtError.Rows(RowCounter)("rcity").ToString
                InsertValue.State = DtError.Rows(RowCounter)("rstate").ToString
                InsertValue.Zip = DtError.Rows(RowCounter)("rzip").ToString
                InsertValue.FileType = DtError.Rows(RowCounter)("FileType").ToString
                InsertValue.ValidationError = DtError.Rows(RowCounter)("Error").ToString

                _Context.ErrorExcels.Add(InsertValue)

                ' Each added row is saved on its own, so a failure partway leaves the earlier rows
                ' stored. The Catch then shows the message and stops the loop.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next

            Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    '' ''Modify the string which are imported from Excel to fit in format. Then 
    '' ''Get its corresponding recipientId from database and put it in Datatable in 'ClientId' column
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim DetailFields As New Dictionary(Of String, String)
        Dim rfin As String = String.Empty
        Dim Name As String = String.Empty
        Dim Counter As Integer = 0

        Try
            'get the record and add in form
            For Each rowExcel In DtImportedExcel.Rows
                Dim lstTableRow = rowExcel.ToString.Split("|"c)
                ' Only clean rows still holding the initial "1" in both Error and ClientId are
                ' processed; the rest are left alone.
                If (rowExcel("Error") = "1" AndAlso rowExcel("ClientId") = "1") Then
                    Counter = 0
                    rfin = StringUtil.GetLeft(rowExcel("rfin"), 11)
                    Dim vmRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With vmRecipient
                        .EntityName2 = StringUtil.GetLeft(rowExcel("CompanyName"), 41)

                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rowExcel("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rowExcel("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rowExcel("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rowExcel("CountryCode"), 3)
                        ' The first four characters are compared case-insensitively with "us". US
                        ' rows take rstate and rzip, while every other country takes Province and
                        ' PostalCode.
                        If (StringUtil.GetLeft(rowExcel("CountryCode"), 4).ToLower() = "us") Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowExcel("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowExcel("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowExcel("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowExcel("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rowExcel("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(rowExcel("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rowExcel("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rowExcel("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rowExcel("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rowExcel("Suffix"), 4)
                        Name = rfin & " " & StringUtil.GetLeft(rowExcel("rname1"), 41) & " " & StringUtil.GetLeft(rowExcel("LastName"), 41) & " " & StringUtil.GetLeft(rowExcel("CompanyName"), 41)
                        .Description = Name
                    End With
                    ' The trimmed Name, in the same key format as DeleteExcelErrorData, is what
                    ' the lookup uses. The copy set on Description above is untrimmed.
                    Name = rfin & " " & StringUtil.GetLeft(rowExcel("rname1"), 41) & " " & StringUtil.GetLeft(rowExcel("LastName"), 41) & " " & StringUtil.GetLeft(rowExcel("CompanyName"), 41)
                    Name = Name.Trim
                    Dim spParamsRecipient(2) As SqlParameter
                    spParamsRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    spParamsRecipient(1) = New SqlParameter("@Number", Name)
                    Dim dsRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spParamsRecipient).Tables(0)

                    ' The first result column is the recipient Id and the second the business
                    ' entity Id. Writing the Id into Error replaces the "1" marker for the steps
                    ' that follow.
                    If dsRecipient.Rows.Count > 0 Then
                        rowExcel("Error") = dsRecipient.Rows(0)(0)
                        vmRecipient.Id = dsRecipient.Rows(0)(0)
                        vmRecipient.BusinessEntityId = dsRecipient.Rows(0)(1)
                        vmRecipient.Update()
                    Else
                        ' With no recipient found by the name key, the recipient entity is looked
                        ' up instead by the encrypted tax id together with the names.
                        Dim spParamsRecipientEntityId(5) As SqlParameter

                        spParamsRecipientEntityId(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(rfin))
                        spParamsRecipientEntityId(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(rowExcel("rname1"), 41))
                        spParamsRecipientEntityId(2) = New SqlParameter("@LastName", StringUtil.GetLeft(rowExcel("LastName"), 41))
                        spParamsRecipientEntityId(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(rowExcel("CompanyName"), 41))
                        spParamsRecipientEntityId(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dsRecipientEntityId As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spParamsRecipientEntityId)

                        ' When an entity is found, UpdateRecipient is called and returns the
                        ' recipient Id in its first cell, which replaces the row's "1" marker.
                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim spParamsRecipientUpdate(2) As SqlParameter
                            spParamsRecipientUpdate(0) = New SqlParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            spParamsRecipientUpdate(1) = New SqlParameter("@FullName", Name)
                            Dim dsRecipientUpdate As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", spParamsRecipientUpdate)
                            rowExcel("Error") = dsRecipientUpdate.Tables(0).Rows(0)(0)
                            vmRecipient.Id = dsRecipientUpdate.Tables(0).Rows(0)(0)
                            vmRecipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                        End If
                        ' Update runs whether or not an entity was found; when none is found, the
                        ' row's Error stays "1".
                        vmRecipient.Update()

                    End If
                    Counter += 1
                End If
            Next
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Msg_Critical + MyMsg.FlagType.Msg_NONE, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        ' Nothing adds to errors, so the function reaches its end and returns Nothing.
        If (errors.Count > 0) Then
            Return errors
        End If
    End Function

    'Get and Put Corresponding RecipientIds in Datatable       
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        ' Works like Modify, except that Name is not trimmed before the lookup. Trailing spaces
        ' left by empty name parts therefore stay in @Number.
        Dim errors As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim DetailFields As New Dictionary(Of String, String)
        Dim rfin As String = String.Empty
        Dim Name As String = String.Empty
        Dim Counter As Integer = 0

        Try
            'get the record and add in form
            For Each rowExcel In DtImportedExcel.Rows
                Dim lstTableRow = rowExcel.ToString.Split("|"c)
                If (rowExcel("Error") = "1" AndAlso rowExcel("ClientId") = "1") Then
                    Counter = 0
                    rfin = StringUtil.GetLeft(rowExcel("rfin"), 11)
                    Dim vmRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With vmRecipient
                        .EntityName2 = StringUtil.GetLeft(rowExcel("CompanyName"), 41)

                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(rowExcel("raddress1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(rowExcel("raddress2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(rowExcel("rcity"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(rowExcel("CountryCode"), 3)
                        If (StringUtil.GetLeft(rowExcel("CountryCode"), 4).ToLower() = "us") Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowExcel("rstate"), 4)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowExcel("rzip"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(rowExcel("Province"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(rowExcel("PostalCode"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(rowExcel("rphone"), 16)
                        .TaxId = StringUtil.GetLeft(rowExcel("rfin"), 12)
                        .PersonNameLast = StringUtil.GetLeft(rowExcel("LastName"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(rowExcel("rname1"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(rowExcel("MiddleName"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(rowExcel("Suffix"), 4)
                        Name = rfin & " " & StringUtil.GetLeft(rowExcel("rname1"), 41) & " " & StringUtil.GetLeft(rowExcel("LastName"), 41) & " " & StringUtil.GetLeft(rowExcel("CompanyName"), 41)
                        .Description = Name
                    End With
                    Dim spParamsRecipient(2) As SqlParameter
                    spParamsRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                    spParamsRecipient(1) = New SqlParameter("@Number", Name)
                    Dim dsRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spParamsRecipient).Tables(0)

                    If dsRecipient.Rows.Count > 0 Then
                        rowExcel("Error") = dsRecipient.Rows(0)(0)
                        vmRecipient.Id = dsRecipient.Rows(0)(0)
                        vmRecipient.BusinessEntityId = dsRecipient.Rows(0)(1)
                        vmRecipient.Update()
                    Else
                        Dim spParamsRecipientEntityId(5) As SqlParameter

                        spParamsRecipientEntityId(0) = New SqlParameter("@TaxId", DataEncryption.Encrypt(rfin))
                        spParamsRecipientEntityId(1) = New SqlParameter("@FirstName", StringUtil.GetLeft(rowExcel("rname1"), 41))
                        spParamsRecipientEntityId(2) = New SqlParameter("@LastName", StringUtil.GetLeft(rowExcel("LastName"), 41))
                        spParamsRecipientEntityId(3) = New SqlParameter("@CompanyName", StringUtil.GetLeft(rowExcel("CompanyName"), 41))
                        spParamsRecipientEntityId(4) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                        Dim dsRecipientEntityId As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", spParamsRecipientEntityId)

                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim spParamsRecipientUpdate(2) As SqlParameter
                            spParamsRecipientUpdate(0) = New SqlParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            spParamsRecipientUpdate(1) = New SqlParameter("@FullName", Name)
                            Dim dsRecipientUpdate As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", spParamsRecipientUpdate)
                            rowExcel("Error") = dsRecipientUpdate.Tables(0).Rows(0)(0)
                            vmRecipient.Id = dsRecipientUpdate.Tables(0).Rows(0)(0)
                            vmRecipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                        End If
                        vmRecipient.Update()

                    End If
                    Counter += 1
                End If
            Next
            _Context.SaveChanges()
            Thread.Sleep(100)
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Recipient Records", MyMsg.FlagType.Msg_Critical + MyMsg.FlagType.Msg_NONE, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        If (errors.Count > 0) Then
            Return errors
        End If
    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    '' '' ''Pre step Before saving the data in database
    Public Overrides Sub PrepareData()

        ' Rebuilds each row's lookup key with the rfin encrypted, asks for the recipient Id, and
        ' stores the result in Error for UpdateTaxForm.
        Try
            Dim rfin As String = String.Empty
            Dim rname1 As String = String.Empty
            Dim LastName As String = String.Empty
            Dim CompanyName As String = String.Empty
            Dim Name As String = String.Empty

            For RowCounter = 0 To DtImportedExcel.Rows.Count - 1

                ' Unlike DeleteExcelErrorData and Modify, which put the plain rfin into the key,
                ' this key starts with the encrypted rfin.
                rfin = DataEncryption.Encrypt(DtImportedExcel(RowCounter)("rfin").ToString)
                rname1 = DtImportedExcel(RowCounter)("rname1").ToString
                LastName = DtImportedExcel(RowCounter)("LastName").ToString
                CompanyName = DtImportedExcel(RowCounter)("CompanyName").ToString
                Name = rfin & " " & rname1 & " " & LastName & " " & CompanyName
                Name = Name.Trim
                Dim spParamsRecipient(2) As SqlParameter
                spParamsRecipient(0) = New SqlParameter("@FilerId", CurrFilerVm.Id)
                spParamsRecipient(1) = New SqlParameter("@Number", Name)
                Dim dsRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", spParamsRecipient).Tables(0)
                ' A found recipient's Id in the first column becomes the row's marker.
                If dsRecipient.Rows.Count > 0 Then
                    DtImportedExcel(RowCounter)("Error") = dsRecipient.Rows(0)(0)
                Else
                    ' A row whose recipient is not found gets 0, which UpdateTaxForm skips.
                    DtImportedExcel(RowCounter)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    '' ''Update Form data with corresponding records in Datatable
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each rowExcel In DtImportedExcel.Rows
                ' The Error text is converted implicitly to Integer. A value that is not a number
                ' throws, and the Catch stops the loop, so no later rows are saved.
                Dim RecipientId As Integer = Trim(rowExcel("Error").ToString)
                If RecipientId = 0 Then Continue For

                ' Ordering by length first and then by text finds the largest numeric ClientId
                ' stored as a string. For "9" and "10", length puts "10" first, while text order
                ' alone would pick "9". The next ClientId becomes 11.
                Dim strClientId As String = (From form In _Context.IrsFormData1099Div
                                             Where form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault

                If String.IsNullOrWhiteSpace(strClientId) Then
                    ' When the recipient has no stored forms, numbering starts at "1". A stored
                    ' ClientId that is not numeric makes Integer.Parse throw.
                    strClientId = 1
                Else
                    strClientId = Integer.Parse(strClientId) + 1
                End If
                Dim lstTableRow = rowExcel.ToString.Split("|"c)

                Dim spParams(33) As SqlParameter

                spParams(1) = New SqlParameter("@AccountNumber", StringUtil.GetLeft(rowExcel("raccountno"), 20))
                ' An empty flag is sent as "False", and anything else as its upper-cased text
                ' limited by GetLeft.
                spParams(2) = New SqlParameter("@IsFATCA", StringUtil.GetLeft(If(UCase(rowExcel("rfatca").ToString) = "", "False", UCase(rowExcel("rfatca").ToString)), 5))
                spParams(3) = New SqlParameter("@IsSecondTaxIdNoted", StringUtil.GetLeft(If(UCase(rowExcel("r2notice").ToString) = "", "False", UCase(rowExcel("r2notice").ToString)), 5))
                spParams(4) = New SqlParameter("@AmtTotalDividends", StringUtil.GetLeft(rowExcel("f1a"), 14))
                spParams(5) = New SqlParameter("@AmtQualifiedDividends", StringUtil.GetLeft(rowExcel("f1b"), 14))
                spParams(6) = New SqlParameter("@AmtTotalCapital", StringUtil.GetLeft(rowExcel("f2a"), 14))
                spParams(7) = New SqlParameter("@AmtSec1250Gain", StringUtil.GetLeft(rowExcel("f2b"), 14))
                spParams(8) = New SqlParameter("@AmtSec1202Gain", StringUtil.GetLeft(rowExcel("f2c"), 14))
                spParams(9) = New SqlParameter("@AmtCollectibles", StringUtil.GetLeft(rowExcel("f2d"), 14))
                spParams(10) = New SqlParameter("@AmtNonDividend", StringUtil.GetLeft(rowExcel("f3"), 14))
                spParams(11) = New SqlParameter("@AmtFederalTax", StringUtil.GetLeft(rowExcel("f4"), 14))
                spParams(12) = New SqlParameter("@AmtExpenses", StringUtil.GetLeft(rowExcel("f5"), 14))
                spParams(13) = New SqlParameter("@AmtForeignTax", StringUtil.GetLeft(rowExcel("f6"), 14))
                spParams(14) = New SqlParameter("@CountryPossession", StringUtil.GetLeft(rowExcel("f7"), 20))
                spParams(15) = New SqlParameter("@AmtCashLiquidation", StringUtil.GetLeft(rowExcel("f8"), 14))
                spParams(16) = New SqlParameter("@AmtNonCashLiquidation", StringUtil.GetLeft(rowExcel("f9"), 14))
                spParams(17) = New SqlParameter("@AmtExemptInterest", StringUtil.GetLeft(rowExcel("f10"), 14))
                spParams(18) = New SqlParameter("@AmtBondInterest", StringUtil.GetLeft(rowExcel("f11"), 14))
                spParams(19) = New SqlParameter("@State1", StringUtil.GetLeft(rowExcel("f12a"), 14))
                spParams(20) = New SqlParameter("@State2", StringUtil.GetLeft(rowExcel("f12b"), 14))
                spParams(21) = New SqlParameter("@StateIDNo1", StringUtil.GetLeft(rowExcel("f13a"), 15))
                spParams(22) = New SqlParameter("@StateIDNo2", StringUtil.GetLeft(rowExcel("f13b"), 15))
                spParams(23) = New SqlParameter("@StateTaxWithheld1", StringUtil.GetLeft(rowExcel("f14a"), 14))
                spParams(24) = New SqlParameter("@StateTaxWithheld2", StringUtil.GetLeft(rowExcel("f14b"), 14))

                spParams(25) = New SqlParameter("@IsEFIle", "False")
                spParams(26) = New SqlParameter("@IsCorrected", "False")
                ' The tax year sent to the database comes from SoftwareTaxYear, not from the row's
                ' TaxYear column.
                spParams(27) = New SqlParameter("@TaxYear", SoftwareTaxYear)
                spParams(28) = New SqlParameter("@IsFinished", "True")


                spParams(29) = New SqlParameter("@ClientId", strClientId)
                ' RecipientId is parsed again from the same Error text that was read at the top of
                ' the loop.
                spParams(30) = New SqlParameter("@RecipientId", CInt(Trim(rowExcel("Error").ToString)))


                spParams(31) = New SqlParameter("@IsVoid", "False")
                spParams(32) = New SqlParameter("@IsPrinted", "False")
                spParams(33) = New SqlParameter("@IsEdit", "False")
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, "SaveForm1099DIV", spParams)

            Next
        Catch ex As Exception
            ' An exception is shown once and ends the loop. Forms saved for earlier rows stay in
            ' the database.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Save Tax Data", MyMsg.FlagType.Msg_Critical + MyMsg.FlagType.Msg_NONE, MyMsg.DefaultButton.Button1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
        ' Every path returns Nothing, so callers receive no error dictionary from this method.
        Return Nothing


    End Function

    ''' <summary>
    ''' Builds throwaway recipient and form view models from one row and returns the validator's
    ''' field errors. ValidateExcelData parses these keys to find the columns each message applies
    ''' to.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim vmRecipient As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)

        vmRecipient.TaxId = drImportedExcel("rfin").ToString
        vmRecipient.PersonNameFirst = drImportedExcel("rname1").ToString
        vmRecipient.PersonNameMiddle = drImportedExcel("MiddleName").ToString
        vmRecipient.PersonNameLast = drImportedExcel("LastName").ToString
        vmRecipient.PersonNameSuffix = drImportedExcel("Suffix").ToString

        ' A fresh AddressInfo is assigned before the address fields are set, so the address comes
        ' only from this row.
        vmRecipient.EntityAddress = New AddressInfo
        vmRecipient.EntityAddress.AddressLine1 = drImportedExcel("raddress1").ToString
        vmRecipient.EntityAddress.AddressLine2 = drImportedExcel("raddress2").ToString
        vmRecipient.EntityAddress.City = drImportedExcel("rcity").ToString
        vmRecipient.EntityAddress.CountryCode = drImportedExcel("CountryCode").ToString
        vmRecipient.EntityName2 = drImportedExcel("CompanyName").ToString
        vmRecipient.Phone.Number = drImportedExcel("rphone").ToString
        ' UCase makes the US test case-insensitive, with the same state and zip versus province
        ' and postal code split as in Modify.
        If UCase(vmRecipient.EntityAddress.CountryCode) = "US" Then
            vmRecipient.EntityAddress.StateOrProvince = drImportedExcel("rstate").ToString
            vmRecipient.EntityAddress.PostalCode = drImportedExcel("rzip").ToString
        Else
            vmRecipient.EntityAddress.StateOrProvince = drImportedExcel("Province").ToString
            vmRecipient.EntityAddress.PostalCode = drImportedExcel("PostalCode").ToString
        End If

        Dim vm As New IrsForm1099divVM(vmRecipient)

        vm.TotalDividends = StringUtil.GetLeft(drImportedExcel("f1a").ToString, 14)
        vm.QualifiedDividends = StringUtil.GetLeft(drImportedExcel("f1b").ToString, 14)
        vm.TotalCapital = StringUtil.GetLeft(drImportedExcel("f2a").ToString, 14)
        vm.Sec1250Gain = StringUtil.GetLeft(drImportedExcel("f2b").ToString, 14)
        vm.Sec1202Gain = StringUtil.GetLeft(drImportedExcel("f2c").ToString, 14)

        vm.Collectibles = StringUtil.GetLeft(drImportedExcel("f2d").ToString, 14)
        vm.NonDividend = StringUtil.GetLeft(drImportedExcel("f3").ToString, 14)
        vm.FederalTax = StringUtil.GetLeft(drImportedExcel("f4").ToString, 14)
        vm.Expenses = StringUtil.GetLeft(drImportedExcel("f5").ToString, 14)
        vm.ForeignTax = StringUtil.GetLeft(drImportedExcel("f6").ToString, 14)
        vm.CountryPossession = StringUtil.GetLeft(drImportedExcel("f7").ToString, 15)
        vm.CashLiquidation = StringUtil.GetLeft(drImportedExcel("f8").ToString, 14)
        vm.NonCashLiquidation = StringUtil.GetLeft(drImportedExcel("f9").ToString, 14)
        vm.ExemptInterest = StringUtil.GetLeft(drImportedExcel("f10").ToString, 14)
        vm.BondInterest = StringUtil.GetLeft(drImportedExcel("f11").ToString, 14)
        ' The state codes are passed without GetLeft, while the other amount and id fields go
        ' through it.
        vm.State1 = drImportedExcel("f12a").ToString
        vm.State2 = drImportedExcel("f12b").ToString
        vm.StateIDNo1 = StringUtil.GetLeft(drImportedExcel("f13a").ToString, 16)
        vm.StateIDNo2 = StringUtil.GetLeft(drImportedExcel("f13b").ToString, 16)
        vm.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f14a").ToString, 14)
        vm.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f14b").ToString, 14)

        ' ValidImport's dictionary is returned unchanged; an empty dictionary leaves the row free
        ' of validation errors.
        Dim validator = New FormValidation._1099DivValidator
        Return validator.ValidImport(vm)
    End Function

#End Region
End Class
