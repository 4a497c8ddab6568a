' Imports recipients and Form 1095-C data from a spreadsheet template by passing one shared table,
' DtImportedExcel, through a chain of overrides. GetExcelData reads a fixed range of the "1095C"
' sheet. ValidateExcelData runs ValidateFields on each row and writes "Error |…|" text into the
' Error column, and GetImportErrorData and SaveToErrorExcel keep those failures.
' DeleteExcelErrorData then drops the failed rows and marks the rest "1" or "2", Modify or Update
' saves recipients, PrepareData puts recipient ids into Error, and UpdateTaxForm inserts the
' forms. Error changes meaning at each step, and UpdateTaxForm reads values that vm kept from the
' last ValidateFields call, so the steps depend on this order.
Imports LanraNix.Utilities
Imports System.Data.OleDb
Imports System.IO
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports LanraNix.TaxSoftware.Model
Imports System.Data.Entity

Public Class ExcelImport1095CVM
    Inherits _BaseExcelImport
    ''' <summary>
    ''' Passed as the host argument to every RecipientVM this class constructs, in ValidateFields,
    ''' Modify and Update.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' Holds the IrsForm1095CVM that ValidateFields builds for the row it checks, and each call
    ''' replaces it. UpdateTaxForm reuses whatever instance is left here. It sets only IsCOVERAGE
    ''' per row and reads the L23 to L34 names, the Is23 to Is34 month flags, IsVoid and IsCorrected
    ''' from this object. ValidateFields must therefore have run first, or those reads fail on
    ''' Nothing.
    ''' </summary>
    Private vm As IrsForm1095CVM

    ''' <summary>
    ''' The worksheet name is used three ways: in the OLE DB range "[1095C$…]", in the
    ''' choose-a-template message, and as the FileType written to each imported row and copied to
    ''' DtError.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1095C"
    ''' <summary>
    ''' GetExcelData adds this value to the requested record count to find the last row to read.
    ''' RemoveImportInstructionRows deletes one fewer than this many rows from the top of the filled
    ''' table.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9
    ''' <summary>
    ''' The first and last columns of the range that is read. EndCell gets a row number appended in
    ''' GetExcelData.
    ''' </summary>
    Protected Property StartCell As String = "A"
    Protected Property EndCell As String = "FI"

    Public Shared Property Message As String

    ''' <summary>
    ''' Passes the filer view model to the base constructor and sets up nothing else.
    ''' </summary>
    Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)

    End Sub
    Public Overrides Function IsValid() As System.Collections.Generic.Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException
    End Function
    Public Overrides Function Delete() As String
        Throw New NotImplementedException
    End Function
    Public Overrides Function GetData() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Update() As System.Collections.Generic.Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function
    Protected Overrides Sub SetSettings()
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Loads the workbook at excelFileLocation into DtImportedExcel. It returns an empty string on
    ''' success and a message for the user otherwise. Only OleDbException is caught at this level,
    ''' so a failed FileCopy propagates to the caller, for example when the Temp folder under the
    ''' application directory is missing. CountOfRecordsRequested decides how many data rows are
    ''' read, so rows past that count in the sheet are never seen.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal CountOfRecordsRequested As Integer, ByRef excelDataTable As System.Data.DataTable) As String

        Try
            Dim levelone As String = "Temp"
            ' The copy always goes to the same name, Temp\excel.xlsx beside the executable. The
            ' package check and the OLE DB reads below work on that copy, not on
            ' excelFileLocation.
            Dim strAbsoluteLocation As String = My.Application.Info.DirectoryPath + "\" + levelone + "\"
            FileCopy(excelFileLocation, strAbsoluteLocation + "excel.xlsx")
            strAbsoluteLocation = strAbsoluteLocation + "excel.xlsx"
            Dim excelDocument As SpreadsheetDocument
            Try
                ' Opened read-only only to read the package Title. An unreadable or non-OpenXML
                ' file gets the incorrect-file message instead of throwing.
                excelDocument = SpreadsheetDocument.Open(strAbsoluteLocation, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try

            ' The Title document property must contain "2017". A null Title, or one without that
            ' text, gets the get-the-template message. Each branch closes the package before
            ' returning or before OLE DB opens the same file.
            Dim strYear As String = excelDocument.PackageProperties.Title
            If Not strYear Is Nothing Then
                excelDocument.Close()
                If (strYear.ToString().Contains("2017")) Then

                    ' EndCell is reset to the bare column before the row number is appended, so
                    ' repeated imports on one instance do not stack digits. With 100 records
                    ' requested, 100 + 9 gives 109, and the query reads [1095C$A:FI109].
                    EndCell = "FI"
                    EndCell &= CountOfRecordsRequested + CountOfInstructionRows

                    ' HDR=YES makes the OLE DB provider take column names from the range's first
                    ' row. Every column lookup later (SSN, FIRSTNAME, PART3_17_JAN and so on)
                    ' depends on those header texts.
                    Dim myConnString As String = String.Format("Provider=Microsoft.ACE.OLEDB.12.0;Data Source={0};Extended Properties=""Excel 12.0;HDR=YES;""", strAbsoluteLocation)
                    Dim myConnection As New OleDbConnection(myConnString)
                    ' The zero check comes after the range is computed but before any query runs,
                    ' so no data is read when no count was given.
                    If CountOfRecordsRequested = 0 Then
                        Return "Please enter the total number of records that you want to import."
                    End If

                    Dim cmdString As String = String.Format("SELECT * FROM [{0}${1}:{2}]", NameOfExcelWorksheet, StartCell, EndCell)
                    Dim myDataAdapter As OleDbDataAdapter
                    Try
                        myDataAdapter = New OleDbDataAdapter(cmdString, myConnection)
                        ' Clear drops the rows of an earlier import but keeps its columns. A
                        ' second import therefore reuses the bookkeeping columns that
                        ' CreateImportDataTableFields added the first time.
                        DtImportedExcel.Clear()
                        myDataAdapter.Fill(DtImportedExcel)
                    Catch ex As Exception
                        ' Any exception while building the adapter or filling the table ends here
                        ' with the template message, including an OleDbException. The outer
                        ' handler only sees OLE DB errors raised outside this block.
                        Return "Please choose a " + NameOfExcelWorksheet + " template."
                    End Try
                    ' A range that yields no rows is treated as the wrong file.
                    If (DtImportedExcel.Rows.Count = 0) Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' The returned messages of these three steps are not examined here. A table
                    ' with fewer rows than CountOfInstructionRows keeps all its rows, and the
                    ' import goes on.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()

                    ' The caller receives, through excelDataTable, whatever DeleteExtraNum returns
                    ' for the shared table. The later steps keep working on DtImportedExcel
                    ' itself.
                    excelDataTable = Me.DeleteExtraNum(DtImportedExcel)

                    ' Kill removes the temporary copy only on this path. The early returns above
                    ' leave Temp\excel.xlsx in place.
                    Kill(strAbsoluteLocation)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                excelDocument.Close()
                Return "Please get the template and try again."
            End If
        Catch ex As System.Data.OleDb.OleDbException
            ' Only this one OLE DB error code gets the close-the-file message. Any other
            ' OleDbException is returned as "Error in GetExcelData : " plus its message.
            If ex.ErrorCode = -2147467259 Then
                Return "You must close the file before import."
            End If
            Return String.Format("Error in {0} : {1})", _
                "GetExcelData", ex.Message)
        End Try
        ' The empty string is the success signal for the caller.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes every 1095-C form for the current filer through DeleteFormsByFiler. Exceptions
    ''' are passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim [paramArray](2) As SqlClient.SqlParameter
            [paramArray](0) = New SqlClient.SqlParameter("@FormTable", "IrsFormData1095C")
            [paramArray](1) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
            DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, _
                                    "DeleteFormsByFiler", [paramArray])

        Catch ex As Exception
            Throw
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the rows at indices CountOfInstructionRows - 2 down to 0. With the value 9 that is
    ''' indices 7 to 0, eight rows. A table with fewer than 9 rows is left untouched and an error
    ''' text is returned. With exactly 9 rows, one row survives.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
        End If

        ' Removing from the highest index downward keeps the lower indices pointing at the same
        ' rows. Going upward would shift each following row into a removed slot and skip it.
        For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
            DtImportedExcel.Rows.RemoveAt(i)
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the ten columns the later steps write. Error holds validation results and status,
    ''' FilerId is an integer, and eight string columns get fixed values in ValidateExcelData. The
    ''' presence of Error decides whether any columns are added. A reused table gets nothing twice,
    ''' and a sheet that already has an "Error" header gets none of the ten.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", _
                                                               .DataType = GetType(String)})
            ' Created as "isVoid". ValidateExcelData writes "IsVoid", which still finds this
            ' column because DataTable column lookup falls back to a case-insensitive match.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", _
                                                               .DataType = GetType(String)})

            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", _
                                                               .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", _
                                                            .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines the ten string columns of DtError once, again using Error as the marker.
    ''' GetImportErrorData and SaveToErrorExcel read and write values under exactly these names,
    ''' including "POSTAL CODE" with its space. A column renamed here must also be renamed in those
    ''' two methods.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId",
                                                              .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "SSN",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FIRSTNAME",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "LASTNAME",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "ADDRESS",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "CITY",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "STATE",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "POSTAL CODE",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType",
                                                               .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})


        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks every imported row and leaves its verdict in the Error column. The column is empty
    ''' when the row is clean, and holds "Error |msg|msg|…" when ValidateFields reported problems.
    ''' Rows with no names and no errors are dropped, then every remaining row gets the fixed
    ''' bookkeeping values. Each ValidateFields call queries the database and can call
    ''' UpdateRecipient, so validation also writes.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As System.Data.DataTable) As String
        Dim RecCount As Integer = 0
        Try
            Dim strValue As String
            For RecCount = 0 To DtImportedExcel.Rows.Count - 1
                ' StrErrorResult is a shared builder. It is reset to the "Error |" prefix for each
                ' row, so one row's messages never carry into the next.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                For kk As Integer = 17 To 22
                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "D").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "D") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JAN").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JAN") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_FEB").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_FEB") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_MAR").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_MAR") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_APR").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_APR") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_MAY").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_MAY") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JUNE").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JUNE") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JULY").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_JULY") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_AUG").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_AUG") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_SEPT").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_SEPT") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_OCT").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_OCT") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_NOV").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_NOV") = ExcelUtil.BooleanCheck(strValue)

                    strValue = DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_DEC").ToString.ToUpper
                    DtImportedExcel.Rows(RecCount)("PART3_" & kk & "_DEC") = ExcelUtil.BooleanCheck(strValue)
                Next

                ' ValidateFields and UpdateTaxForm pass this value through BooleanCheck to
                ' Boolean.Parse, which accepts only true or false text. Anything else throws into
                ' the catch below.
                strValue = DtImportedExcel.Rows(RecCount)("PART3_COVERAGE").ToString.ToUpper
                DtImportedExcel.Rows(RecCount)("PART3_COVERAGE") = ExcelUtil.BooleanCheck(strValue)


                Dim strSsnFirstLastName As String = String.Empty
                Dim strCompare As Integer = 0
                ' The duplicate key joins the SSN, first name and last name with single spaces,
                ' cuts each name with GetLeft to FieldLength._41_, and trims the result. For SSN
                ' "111223333", "First" and "Last" the key is "111223333 First Last". With all
                ' three empty the key is the empty string, so fully blank rows all match each
                ' other.
                strSsnFirstLastName = DtImportedExcel.Rows(RecCount)("SSN").ToString & " " & StringUtil.GetLeft(DtImportedExcel.Rows(RecCount)("FIRSTNAME").ToString, FieldLength._41_) & " " & StringUtil.GetLeft(DtImportedExcel.Rows(RecCount)("LASTNAME").ToString, FieldLength._41_)
                strSsnFirstLastName = strSsnFirstLastName.Trim()
                ' strCompare counts how many earlier rows share this key. The first occurrence
                ' gets 0, the second gets 1, and a row repeating rows 0 and 1 gets 2. Every row is
                ' compared with all earlier ones, so the work grows with the square of the row
                ' count.
                If RecCount > 0 Then    ' Add an IF to solve bug 7110
                    For r As Integer = 0 To RecCount - 1
                        Dim strValues As String = String.Empty
                        strValues = DtImportedExcel.Rows(r)("SSN").ToString & " " & StringUtil.GetLeft(DtImportedExcel.Rows(r)("FIRSTNAME").ToString, FieldLength._41_) & " " & StringUtil.GetLeft(DtImportedExcel.Rows(r)("LASTNAME").ToString, FieldLength._41_)
                        strValues = strValues.Trim()
                        If strSsnFirstLastName = strValues Then
                            strCompare += 1
                        End If
                    Next
                End If


                Dim errs As Dictionary(Of String, String)
                ' The count reaches the view model as RowinExcelCount. ValidateFields also
                ' replaces the vm field with this row's view model.
                errs = ValidateFields(DtImportedExcel.Rows(RecCount), strCompare)

                ' Each error key must contain "|". Its second "|"-separated part is split on
                ' commas, and the message is appended once for each listed name that is a column
                ' of the table. A key "x|FIRSTNAME,LASTNAME" adds its message twice, a key naming
                ' no existing column adds nothing, and a key without "|" throws into the catch
                ' below.
                For Each kvp As KeyValuePair(Of String, String) In errs
                    Dim columnName As String = kvp.Key.Split("|")(1)
                    Dim sqlParameterNames() As String = columnName.Split(",")
                    For Each paramName As String In sqlParameterNames
                        If DtImportedExcel.Columns.Contains(paramName) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The cell is rewritten after every append, so it always holds the
                            ' full text so far, such as "Error |msg1|msg2|".
                            DtImportedExcel.Rows(RecCount)("Error") = StrErrorResult

                        End If
                    Next
                Next

                ' A row with empty first and last names that collected no errors is marked "Blank"
                ' and removed below. An unnamed row that did collect errors stays and is reported.
                If DtImportedExcel.Rows(RecCount)("FIRSTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(RecCount)("LASTNAME").ToString = String.Empty AndAlso
                        DtImportedExcel.Rows(RecCount)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(RecCount)("Error") = "Blank"
                    DtImportedExcel.Rows(RecCount)("SSN") = "Blank"
                    DtImportedExcel.Rows(RecCount)("FIRSTNAME") = "Name_Missing"

                End If
            Next
            Threading.Thread.Sleep(100)

            ' Removal runs from the last row back to the first, so the indices of rows not yet
            ' visited stay valid.
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            ' Every surviving row gets the same values, whether clean or not. Modify and Update
            ' act only on rows whose ClientId is "1". TaxYear here is the text "2017", while
            ' UpdateTaxForm sends _BaseVM.SoftwareTaxYear instead. FileType is the sheet name.
            For RecCount = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(RecCount)("IsVoid") = "False"
                DtImportedExcel.Rows(RecCount)("IsCorrected") = "False"
                DtImportedExcel.Rows(RecCount)("TaxYear") = "2017"
                DtImportedExcel.Rows(RecCount)("IsPrinted") = "False"
                DtImportedExcel.Rows(RecCount)("ClientId") = "1"
                DtImportedExcel.Rows(RecCount)("IsEfile") = "False"
                DtImportedExcel.Rows(RecCount)("IsFinished") = "True"
                DtImportedExcel.Rows(RecCount)("FilerId") = CurrFilerVm.Id
                DtImportedExcel.Rows(RecCount)("FileType") = NameOfExcelWorksheet
            Next

            ' DefaultView.Sort orders only the view. DtImportedExcel.Rows keeps the sheet order,
            ' which the later index-based loops use.
            DtImportedExcel.DefaultView.Sort = "FIRSTNAME, ClientId ASC"
            Threading.Thread.Sleep(100)

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            ' Exceptions are shown in a message box and not rethrown. Rows processed before
            ' the failure keep their changes; rows from the failing one on that have no Error
            ' text get the message, so DeleteExcelErrorData drops them.
            Dim sMsg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Excel Data Validation", _
                MyMsg.vbOkOnly + MyMsg.vbSupress, MyMsg.vbDefaultButton1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            For i As Integer = RecCount To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
        End Try

    End Function

    ''' <summary>
    ''' Copies every row whose Error text starts with "Error" into a freshly cleared DtError and
    ''' hands that same table back. It must run before DeleteExcelErrorData, which removes these
    ''' rows from DtImportedExcel. An Error value shorter than five characters makes Substring
    ''' throw, and excelErrorTable then stays as the caller passed it. After ValidateExcelData,
    ''' Error is either empty or at least that long.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As System.Data.DataTable) As String
        Try
            DtError.Clear()
            Dim drError As DataRow = DtError.NewRow()
            Dim strValue As String

            For RecCount As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strValue = String.Empty
                strValue = DtImportedExcel.Rows(RecCount)("Error").ToString
                If strValue.Length > 0 Then
                    ' Only the prefix is tested, so the text the ValidateExcelData catch writes is
                    ' reported the same way as validator messages.
                    If strValue.Substring(0, 5) = "Error" Then
                        drError = DtError.NewRow()
                        ' FilerId comes from the integer column and is stored as text in DtError.
                        drError("FilerId") = DtImportedExcel.Rows(RecCount)("FilerId")
                        drError("SSN") = DtImportedExcel.Rows(RecCount)("SSN").ToString
                        drError("FIRSTNAME") = DtImportedExcel.Rows(RecCount)("FIRSTNAME").ToString
                        drError("LASTNAME") = DtImportedExcel.Rows(RecCount)("LASTNAME").ToString
                        drError("ADDRESS") = DtImportedExcel.Rows(RecCount)("ADDRESS").ToString
                        drError("CITY") = DtImportedExcel.Rows(RecCount)("CITY").ToString
                        drError("STATE") = DtImportedExcel.Rows(RecCount)("STATE").ToString
                        drError("POSTAL CODE") = DtImportedExcel.Rows(RecCount)("POSTAL CODE").ToString
                        drError("FileType") = DtImportedExcel.Rows(RecCount)("FileType").ToString

                        drError("Error") = DtImportedExcel.Rows(RecCount)("Error").ToString

                        DtError.Rows.Add(drError)
                    End If
                End If
            Next

            ' excelErrorTable becomes a reference to DtError itself, not a copy. The next
            ' DtError.Clear in this method therefore also empties the caller's table.
            excelErrorTable = DtError
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim sMsg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Excel Data Error", _
                MyMsg.vbOkOnly + MyMsg.vbSupress, MyMsg.vbDefaultButton1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps only rows with no Error text and turns Error into a status. "1" marks a row that
    ''' Modify and Update will process, and "2" marks a row whose SSN/name key already matches a
    ''' recipient of this filer. The key here uses the full names without GetLeft. A failing lookup
    ''' shows a message box, and the rows not yet checked stay "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As System.Data.DataTable) As String

        ' Walks backwards so removals do not shift rows still to be checked.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If Not DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        For RecCount As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(RecCount)("Error") = "1"
        Next

        Dim strSSN As String = String.Empty
        Dim strFirstName As String = String.Empty
        Dim strLastName As String = String.Empty
        Dim strClientId As String = String.Empty

        Try
            Dim strCompareSsnFirstLastName As String = String.Empty
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                strSSN = DtImportedExcel.Rows(i)("SSN").ToString
                strFirstName = DtImportedExcel.Rows(i)("FIRSTNAME").ToString
                strLastName = DtImportedExcel.Rows(i)("LASTNAME").ToString
                strCompareSsnFirstLastName = strSSN & " " & strFirstName & " " & strLastName
                strCompareSsnFirstLastName = strCompareSsnFirstLastName.Trim()
                Dim parameterArray(2) As SqlClient.SqlParameter
                parameterArray(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                parameterArray(1) = New SqlClient.SqlParameter("@Number", strCompareSsnFirstLastName)

                Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, _
                                   "GetRecipientIdByFilerAndNo", parameterArray)

                ' Any returned row counts as a match; only the row count is read.
                If dsRecipient.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i)("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replaces this filer's stored error records with the current DtError contents. The delete
    ''' runs outside the Try, so a failure there reaches the caller. A failure while adding shows a
    ''' message box and keeps the records already saved. DtError is read from its last row to its
    ''' first, so with three error rows the last row gets RecordCountPerFiler 1 and the first row
    ''' gets 3.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As System.Data.DataTable) As String
        ' RemoveRange receives this filer's ErrorExcels query. Entity Framework loads those rows
        ' and marks them deleted, and the SaveChanges call that follows removes them before any
        ' new record is added.
        _Context.ErrorExcels.RemoveRange(From x In _Context.ErrorExcels Where x.FilerId = CurrFilerVm.Id)
        _Context.SaveChanges()
        Try
            Dim icount As Integer = DtError.Rows.Count - 1
            Dim objError As ErrorExcel
            Dim intCountRecords As Integer = 0
            For icount = icount To 0 Step -1
                intCountRecords += 1
                objError = New ErrorExcel
                objError.FilerId = CurrFilerVm.Id.ToString
                objError.RecordCountPerFiler = intCountRecords

                objError.TaxId = DtError.Rows(icount)("SSN").ToString
                objError.FirstName = DtError.Rows(icount)("FIRSTNAME").ToString
                objError.LastName = DtError.Rows(icount)("LASTNAME").ToString
                objError.Address1 = DtError.Rows(icount)("ADDRESS").ToString
                objError.City = DtError.Rows(icount)("CITY").ToString
                objError.State = DtError.Rows(icount)("STATE").ToString
                objError.Zip = DtError.Rows(icount)("POSTAL CODE").ToString
                objError.FileType = DtError.Rows(icount)("FileType").ToString

                objError.ValidationError = DtError.Rows(icount)("Error").ToString
                _Context.ErrorExcels.Add(objError)
                ' Each Add leaves a pending change, so SaveChanges runs once per record.
                If _Context.ChangeTracker.HasChanges Then
                    _Context.SaveChanges()
                End If
            Next

            Threading.Thread.Sleep(100)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row marked "1" with ClientId "1", fills a new RecipientVM from the row, cutting
    ''' every value to its field length, and saves it through RecipientVM.Update. When the trimmed
    ''' key finds a recipient of this filer, the first two result columns go into Id and
    ''' BusinessEntityId before Update. A failure shows a message box, and rows handled before it
    ''' are not undone here. The method returns Nothing unless ResultList holds entries.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As System.Data.DataTable) As System.Collections.Generic.Dictionary(Of String, String)
        Dim ResultList As New Dictionary(Of String, String)
        Dim InsertResults As New Dictionary(Of String, String)
        Try
            Dim strSSN As String = String.Empty
            Dim fullName As String = String.Empty
            Dim dr As DataRow
            Dim xx As Integer = 0

            For Each dr In DtImportedExcel.Rows
                Dim erroValue = dr.ToString.Split("|")
                ' Rows that DeleteExcelErrorData marked "2" fail this test, so the recipients they
                ' match are not rewritten from the sheet. ClientId is always "1" after
                ' ValidateExcelData.
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    xx = 0
                    ' The SSN part of the key is cut to FieldLength._11_, while TaxId below keeps
                    ' up to FieldLength._12_.
                    strSSN = StringUtil.GetLeft(dr("SSN"), FieldLength._11_)
                    Dim RecipientVM As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With RecipientVM
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS"), FieldLength._41_)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), FieldLength._41_)
                        ' Every recipient's country is set to "US", whatever the sheet's address
                        ' says.
                        .EntityAddress.CountryCode = "US"
                        .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), FieldLength._3_)
                        .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTAL CODE"), FieldLength._11_)
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), FieldLength._16_)
                        .TaxId = StringUtil.GetLeft(dr("SSN"), FieldLength._12_)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MI"), FieldLength._2_)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), FieldLength._4_)

                        ' Description keeps the untrimmed key, while the lookup below uses the
                        ' trimmed one. The two differ only by leading or trailing spaces, for
                        ' example when SSN is empty.
                        fullName = strSSN & " " & StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_) & " " & StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                        .Description = fullName

                    End With

                    fullName = strSSN & " " & StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_) & " " & StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                    fullName = fullName.Trim

                    Dim [paramArray](2) As SqlClient.SqlParameter
                    [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    [paramArray](1) = New SqlClient.SqlParameter("@Number", fullName)

                    Dim tblRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, _
                               "GetRecipientIdByFilerAndNo", [paramArray]).Tables(0)
                    If tblRecipient.Rows.Count > 0 Then
                        ' Error now holds the matched recipient id. PrepareData later sets it
                        ' again from the same kind of lookup.
                        dr("Error") = tblRecipient.Rows(0)(0)
                        RecipientVM.Id = tblRecipient.Rows(0)(0)
                        RecipientVM.BusinessEntityId = tblRecipient.Rows(0)(1)
                        RecipientVM.Update()
                    Else
                        RecipientVM.Update()
                    End If

                    xx = xx + 1
                End If
            Next

            ' One SaveChanges on the shared context after the loop commits whatever changes
            ' _Context is tracking once all rows are handled.
            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim sMsg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Save Recipient Records", _
                MyMsg.vbOkOnly + MyMsg.vbSupress, MyMsg.vbDefaultButton1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If ResultList.Count > 0 Then
            Return ResultList
        End If
    End Function

    ''' <summary>
    ''' Performs the same steps as Modify, row for row. Rows marked "1" with ClientId "1" are saved
    ''' as recipients and matched by the trimmed SSN/name key, and matched rows get the recipient id
    ''' in Error. Failures show a message box with the same title as in Modify.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As System.Data.DataTable) As System.Collections.Generic.Dictionary(Of String, String)
        Dim ResultList As New Dictionary(Of String, String)
        Dim InsertResults As New Dictionary(Of String, String)
        Try
            Dim strSSN As String = String.Empty
            Dim fullName As String = String.Empty
            Dim dr As DataRow
            Dim xx As Integer = 0

            For Each dr In DtImportedExcel.Rows
                Dim erroValue = dr.ToString.Split("|")
                ' The same "1" test as in Modify, so rows marked "2" keep their stored recipient
                ' unchanged.
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    xx = 0
                    strSSN = StringUtil.GetLeft(dr("SSN"), FieldLength._11_)
                    Dim RecipientVM As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With RecipientVM
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS"), FieldLength._41_)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), FieldLength._41_)
                        .EntityAddress.CountryCode = "US"
                        .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), FieldLength._3_)
                        .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTAL CODE"), FieldLength._11_)
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), FieldLength._16_)
                        .TaxId = StringUtil.GetLeft(dr("SSN"), FieldLength._12_)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MI"), FieldLength._2_)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), FieldLength._4_)

                        fullName = strSSN & " " & StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_) & " " & StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                        .Description = fullName

                    End With

                    fullName = strSSN & " " & StringUtil.GetLeft(dr("FIRSTNAME"), FieldLength._41_) & " " & StringUtil.GetLeft(dr("LASTNAME"), FieldLength._41_)
                    fullName = fullName.Trim

                    Dim [paramArray](2) As SqlClient.SqlParameter
                    [paramArray](0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                    [paramArray](1) = New SqlClient.SqlParameter("@Number", fullName)

                    Dim tblRecipient As DataTable = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, _
                               "GetRecipientIdByFilerAndNo", [paramArray]).Tables(0)
                    If tblRecipient.Rows.Count > 0 Then
                        dr("Error") = tblRecipient.Rows(0)(0)
                        RecipientVM.Id = tblRecipient.Rows(0)(0)
                        RecipientVM.BusinessEntityId = tblRecipient.Rows(0)(1)
                        RecipientVM.Update()
                    Else
                        RecipientVM.Update()
                    End If

                    xx = xx + 1
                End If
            Next

            _Context.SaveChanges()
            Threading.Thread.Sleep(100)
        Catch ex As Exception
            Dim sMsg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Save Recipient Records", _
                MyMsg.vbOkOnly + MyMsg.vbSupress, MyMsg.vbDefaultButton1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try

        If ResultList.Count > 0 Then
            Return ResultList
        End If
    End Function

    Public Overrides Function SaveData(ByRef excelDataTable As System.Data.DataTable) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' For every row whose trimmed SSN/name key matches a recipient of this filer, Error is
    ''' replaced with that recipient's id (first column). Rows with no match get 0, so their
    ''' status value is not read as a recipient id. UpdateTaxForm reads this column as the
    ''' recipient id.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            For RecCount As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim strSSN As String = DtImportedExcel.Rows(RecCount)("SSN").ToString
                Dim strFirstName As String = DtImportedExcel.Rows(RecCount)("FIRSTNAME").ToString
                Dim strLastName As String = DtImportedExcel.Rows(RecCount)("LASTNAME").ToString
                ' The names are joined without GetLeft, unlike the keys built in
                ' ValidateExcelData, Modify and Update.
                Dim strCompareSsnFirstLastName As String = strSSN & " " & strFirstName & " " & strLastName
                strCompareSsnFirstLastName = strCompareSsnFirstLastName.Trim()
                Dim parameterArray(2) As SqlClient.SqlParameter
                parameterArray(0) = New SqlClient.SqlParameter("@FilerId", CurrFilerVm.Id)
                parameterArray(1) = New SqlClient.SqlParameter("@Number", strCompareSsnFirstLastName)

                Dim dsRecipient As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, _
                                   "GetRecipientIdByFilerAndNo", parameterArray)
                Dim tblRecipient As DataTable = dsRecipient.Tables(0)
                If tblRecipient.Rows.Count > 0 Then
                    DtImportedExcel.Rows(RecCount)("Error") = tblRecipient.Rows(0)(0)
                Else
                    DtImportedExcel.Rows(RecCount)("Error") = "0"
                End If
            Next
        Catch ex As Exception
            ' A lookup failure shows a message box. Rows after the failing one keep the Error
            ' value they had, and UpdateTaxForm then reads that value as an id.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each row with a nonzero id in Error, works out the next ClientId for that recipient. It
    ''' then fills parameter slots 1 to 391 from the row and from vm and calls CreateForm1095C once.
    ''' Each call stands alone: when a row fails, forms already created stay and the remaining rows
    ''' are skipped after the message box. The method returns Nothing in every case.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As System.Data.DataTable) As System.Collections.Generic.Dictionary(Of String, String)
        Try
            For Each dr In DtImportedExcel.Rows
                ' Error must hold integer text by now. Rows holding 0 are skipped, and non-numeric
                ' text makes CInt throw into the catch.
                Dim RecipientId As Integer = CInt(Trim(dr("Error").ToString))
                If RecipientId = 0 Then Continue For
                ' Picks the largest existing ClientId for the recipient by ordering on length
                ' first and then on text, which matches numeric order for digit strings. Among
                ' "1", "2", "9" and "10", "10" sorts first, so the next value is "11". A recipient
                ' with no 1095-C row yet gets "1".
                Dim dsCurrentClientId As String = _Context.IrsFormData1095C.Where(Function(form) form.RecipientId = RecipientId).OrderByDescending(Function(form) form.ClientId.Length).ThenByDescending(Function(form) form.ClientId).Take(1).Select(Function(form) form.ClientId).FirstOrDefault
                If String.IsNullOrWhiteSpace(dsCurrentClientId) Then
                    dsCurrentClientId = 1
                Else
                    dsCurrentClientId = Integer.Parse(dsCurrentClientId) + 1
                End If

                Dim erroValue = dr.ToString.Split("|")

                vm.IsCOVERAGE = Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_COVERAGE").ToString.ToUpper))

                ' Create the SqlParameters and export the values
                Dim params As SqlClient.SqlParameter() = New SqlClient.SqlParameter(392) {}
                ' Limits applied before sending: the start month and the all-months code get
                ' 14 characters, monthly codes 2, and contribution amounts the 7 ValidateFields
                ' checks.
                params(1) = New SqlClient.SqlParameter("@StartMonth", StringUtil.GetLeft(dr("MONTH_START").ToString, 14).ToUpper)
                params(2) = New SqlClient.SqlParameter("@CoverageAllMonths", StringUtil.GetLeft(dr("CODE_14_ALL").ToString, 14).ToUpper)
                params(3) = New SqlClient.SqlParameter("@CoverageJan", StringUtil.GetLeft(dr("CODE_14_JAN").ToString, 2).ToUpper)
                params(4) = New SqlClient.SqlParameter("@CoverageFeb", StringUtil.GetLeft(dr("CODE_14_FEB").ToString, 2).ToUpper)
                params(5) = New SqlClient.SqlParameter("@CoverageMar", StringUtil.GetLeft(dr("CODE_14_MAR").ToString, 2).ToUpper)
                params(6) = New SqlClient.SqlParameter("@CoverageApril", StringUtil.GetLeft(dr("CODE_14_APR").ToString, 2).ToUpper)
                params(7) = New SqlClient.SqlParameter("@CoverageMay", StringUtil.GetLeft(dr("CODE_14_MAY").ToString, 2).ToUpper)
                params(8) = New SqlClient.SqlParameter("@CoverageJune", StringUtil.GetLeft(dr("CODE_14_JUNE").ToString, 2).ToUpper)
                params(9) = New SqlClient.SqlParameter("@CoverageJuly", StringUtil.GetLeft(dr("CODE_14_JULY").ToString, 2).ToUpper)
                params(10) = New SqlClient.SqlParameter("@CoverageAug", StringUtil.GetLeft(dr("CODE_14_AUG").ToString, 2).ToUpper)
                params(11) = New SqlClient.SqlParameter("@CoverageSep", StringUtil.GetLeft(dr("CODE_14_SEPT").ToString, 2).ToUpper)
                params(12) = New SqlClient.SqlParameter("@CoverageOct", StringUtil.GetLeft(dr("CODE_14_OCT").ToString, 2).ToUpper)
                params(13) = New SqlClient.SqlParameter("@CoverageNov", StringUtil.GetLeft(dr("CODE_14_NOV").ToString, 2).ToUpper)
                params(14) = New SqlClient.SqlParameter("@CoverageDec", StringUtil.GetLeft(dr("CODE_14_DEC").ToString, 2).ToUpper)
                params(15) = New SqlClient.SqlParameter("@ContributionAllMonths", StringUtil.GetLeft(dr("AMT_15_ALL").ToString, 7))
                params(16) = New SqlClient.SqlParameter("@ContributionJan", StringUtil.GetLeft(dr("AMT_15_JAN").ToString, 7))
                params(17) = New SqlClient.SqlParameter("@ContributionFeb", StringUtil.GetLeft(dr("AMT_15_FEB").ToString, 7))
                params(18) = New SqlClient.SqlParameter("@ContributionMar", StringUtil.GetLeft(dr("AMT_15_MAR").ToString, 7))
                params(19) = New SqlClient.SqlParameter("@ContributionApril", StringUtil.GetLeft(dr("AMT_15_APR").ToString, 7))
                params(20) = New SqlClient.SqlParameter("@ContributionMay", StringUtil.GetLeft(dr("AMT_15_MAY").ToString, 7))
                params(21) = New SqlClient.SqlParameter("@ContributionJune", StringUtil.GetLeft(dr("AMT_15_JUNE").ToString, 7))
                params(22) = New SqlClient.SqlParameter("@ContributionJuly", StringUtil.GetLeft(dr("AMT_15_JULY").ToString, 7))
                params(23) = New SqlClient.SqlParameter("@ContributionAug", StringUtil.GetLeft(dr("AMT_15_AUG").ToString, 7))
                params(24) = New SqlClient.SqlParameter("@ContributionSep", StringUtil.GetLeft(dr("AMT_15_SEPT").ToString, 7))
                params(25) = New SqlClient.SqlParameter("@ContributionOct", StringUtil.GetLeft(dr("AMT_15_OCT").ToString, 7))
                params(26) = New SqlClient.SqlParameter("@ContributionNov", StringUtil.GetLeft(dr("AMT_15_NOV").ToString, 7))
                params(27) = New SqlClient.SqlParameter("@ContributionDec", StringUtil.GetLeft(dr("AMT_15_DEC").ToString, 7))
                params(28) = New SqlClient.SqlParameter("@Section4980hAllMonths", StringUtil.GetLeft(dr("CODE_16_ALL").ToString, 2).ToUpper)
                params(29) = New SqlClient.SqlParameter("@Section4980hJan", StringUtil.GetLeft(dr("CODE_16_JAN").ToString, 2).ToUpper)
                params(30) = New SqlClient.SqlParameter("@Section4980hFeb", StringUtil.GetLeft(dr("CODE_16_FEB").ToString, 2).ToUpper)
                params(31) = New SqlClient.SqlParameter("@Section4980hMar", StringUtil.GetLeft(dr("CODE_16_MAR").ToString, 2).ToUpper)
                params(32) = New SqlClient.SqlParameter("@Section4980hApril", StringUtil.GetLeft(dr("CODE_16_APR").ToString, 2).ToUpper)
                params(33) = New SqlClient.SqlParameter("@Section4980hMay", StringUtil.GetLeft(dr("CODE_16_MAY").ToString, 2).ToUpper)
                params(34) = New SqlClient.SqlParameter("@Section4980hJune", StringUtil.GetLeft(dr("CODE_16_JUNE").ToString, 2).ToUpper)
                params(35) = New SqlClient.SqlParameter("@Section4980hJuly", StringUtil.GetLeft(dr("CODE_16_JULY").ToString, 2).ToUpper)
                params(36) = New SqlClient.SqlParameter("@Section4980hAug", StringUtil.GetLeft(dr("CODE_16_AUG").ToString, 2).ToUpper)
                params(37) = New SqlClient.SqlParameter("@Section4980hSep", StringUtil.GetLeft(dr("CODE_16_SEPT").ToString, 2).ToUpper)
                params(38) = New SqlClient.SqlParameter("@Section4980hOct", StringUtil.GetLeft(dr("CODE_16_OCT").ToString, 2).ToUpper)
                params(39) = New SqlClient.SqlParameter("@Section4980hNov", StringUtil.GetLeft(dr("CODE_16_NOV").ToString, 2).ToUpper)
                params(40) = New SqlClient.SqlParameter("@Section4980hDec", StringUtil.GetLeft(dr("CODE_16_DEC").ToString, 2).ToUpper)

                For j = 0 To 5
                    ' IIf evaluates both arms, so the cell is read even when IsCOVERAGE is False,
                    ' and a missing column throws either way. Only the value sent becomes "".
                    params(41 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_FirstName", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "A_a").ToString, 15).Trim, ""))
                Next
                For j = 0 To 5
                    params(47 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_MI", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "A_b").ToString, 1).Trim, ""))
                Next

                For j = 0 To 5
                    params(53 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_LastName", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "A_c").ToString, 20).Trim, ""))
                Next
                For j = 0 To 5
                    params(59 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_Suffix", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "A_d").ToString, 3).Trim, ""))
                Next

                For j = 0 To 5
                    ' The TIN is cut to 11 characters here, while ValidateFields gives the
                    ' validator up to 12.
                    params(65 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_TIN", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "B").ToString, 11), ""))
                Next

                For j = 0 To 5
                    ' The birth date is sent as the cell's raw text cut to 10 characters.
                    ' ValidateFields instead passes the same cell through GetDateTimeStr.
                    params(71 + j) = New SqlClient.SqlParameter("@L" & (j + 17) & "_Dob", IIf(vm.IsCOVERAGE, StringUtil.GetLeft(dr("PART3_" & (j + 17) & "C").ToString, 10), ""))
                Next

                ' The month flags fill thirteen blocks of six. All-months is at 77+j and January
                ' at 83+j, continuing in steps of six to December at 149+j, so j = 5 ends at slot
                ' 154. Because IIf evaluates both arms, Boolean.Parse runs even when IsCOVERAGE is
                ' False, and any value it rejects throws.
                For j = 0 To 5
                    params(77 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "AllMonths", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "D").ToString.ToUpper)), False))
                    params(83 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Jan", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_JAN").ToString.ToUpper)), False))
                    params(89 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Feb", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_FEB").ToString.ToUpper)), False))
                    params(95 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Mar", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_MAR").ToString.ToUpper)), False))
                    params(101 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "April", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_APR").ToString.ToUpper)), False))
                    params(107 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "May", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_MAY").ToString.ToUpper)), False))
                    params(113 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "June", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_JUNE").ToString.ToUpper)), False))
                    params(119 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "July", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_JULY").ToString.ToUpper)), False))
                    params(125 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Aug", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_AUG").ToString.ToUpper)), False))
                    params(131 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Sep", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_SEPT").ToString.ToUpper)), False))
                    params(137 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Oct", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_OCT").ToString.ToUpper)), False))
                    params(143 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Nov", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_NOV").ToString.ToUpper)), False))
                    params(149 + j) = New SqlClient.SqlParameter("@Is" & (j + 17) & "Dec", IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(dr("PART3_" & (j + 17) & "_DEC").ToString.ToUpper)), False))

                Next
                params(155) = New SqlClient.SqlParameter("@L23_FirstName", vm.L23_FirstName)
                params(156) = New SqlClient.SqlParameter("@L23_MI", vm.L23_MI)
                params(157) = New SqlClient.SqlParameter("@L23_LastName", vm.L23_LastName)
                params(158) = New SqlClient.SqlParameter("@L23_Suffix", vm.L23_Suffix)
                params(159) = New SqlClient.SqlParameter("@L23_TIN", vm.L23_TIN)
                params(160) = New SqlClient.SqlParameter("@L23_Dob", vm.L23_Dob)

                params(161) = New SqlClient.SqlParameter("@Is23AllMonths", vm.Is23AllMonths)
                params(162) = New SqlClient.SqlParameter("@Is23Jan", vm.Is23Jan)
                params(163) = New SqlClient.SqlParameter("@Is23Feb", vm.Is23Feb)
                params(164) = New SqlClient.SqlParameter("@Is23Mar", vm.Is23Mar)
                params(165) = New SqlClient.SqlParameter("@Is23April", vm.Is23April)
                params(166) = New SqlClient.SqlParameter("@Is23May", vm.Is23May)
                params(167) = New SqlClient.SqlParameter("@Is23June", vm.Is23June)
                params(168) = New SqlClient.SqlParameter("@Is23July", vm.Is23July)
                params(169) = New SqlClient.SqlParameter("@Is23Aug", vm.Is23Aug)
                params(170) = New SqlClient.SqlParameter("@Is23Sep", vm.Is23Sep)
                params(171) = New SqlClient.SqlParameter("@Is23Oct", vm.Is23Oct)
                params(172) = New SqlClient.SqlParameter("@Is23Nov", vm.Is23Nov)
                params(173) = New SqlClient.SqlParameter("@Is23Dec", vm.Is23Dec)

                params(174) = New SqlClient.SqlParameter("@L24_FirstName", vm.L24_FirstName)
                params(175) = New SqlClient.SqlParameter("@L24_MI", vm.L24_MI)
                params(176) = New SqlClient.SqlParameter("@L24_LastName", vm.L24_LastName)
                params(177) = New SqlClient.SqlParameter("@L24_Suffix", vm.L24_Suffix)
                params(178) = New SqlClient.SqlParameter("@L24_TIN", vm.L24_TIN)
                params(179) = New SqlClient.SqlParameter("@L24_Dob", vm.L24_Dob)
                params(180) = New SqlClient.SqlParameter("@Is24AllMonths", vm.Is24AllMonths)
                params(181) = New SqlClient.SqlParameter("@Is24Jan", vm.Is24Jan)
                params(182) = New SqlClient.SqlParameter("@Is24Feb", vm.Is24Feb)
                params(183) = New SqlClient.SqlParameter("@Is24Mar", vm.Is24Mar)
                params(184) = New SqlClient.SqlParameter("@Is24April", vm.Is24April)
                params(185) = New SqlClient.SqlParameter("@Is24May", vm.Is24May)
                params(186) = New SqlClient.SqlParameter("@Is24June", vm.Is24June)
                params(187) = New SqlClient.SqlParameter("@Is24July", vm.Is24July)
                params(188) = New SqlClient.SqlParameter("@Is24Aug", vm.Is24Aug)
                params(189) = New SqlClient.SqlParameter("@Is24Sep", vm.Is24Sep)
                params(190) = New SqlClient.SqlParameter("@Is24Oct", vm.Is24Oct)
                params(191) = New SqlClient.SqlParameter("@Is24Nov", vm.Is24Nov)
                params(192) = New SqlClient.SqlParameter("@Is24Dec", vm.Is24Dec)

                params(193) = New SqlClient.SqlParameter("@L25_FirstName", vm.L25_FirstName)
                params(194) = New SqlClient.SqlParameter("@L25_MI", vm.L25_MI)
                params(195) = New SqlClient.SqlParameter("@L25_LastName", vm.L25_LastName)
                params(196) = New SqlClient.SqlParameter("@L25_Suffix", vm.L25_Suffix)
                params(197) = New SqlClient.SqlParameter("@L25_TIN", vm.L25_TIN)
                params(198) = New SqlClient.SqlParameter("@L25_Dob", vm.L25_Dob)
                params(199) = New SqlClient.SqlParameter("@Is25AllMonths", vm.Is25AllMonths)
                params(200) = New SqlClient.SqlParameter("@Is25Jan", vm.Is25Jan)
                params(201) = New SqlClient.SqlParameter("@Is25Feb", vm.Is25Feb)
                params(202) = New SqlClient.SqlParameter("@Is25Mar", vm.Is25Mar)
                params(203) = New SqlClient.SqlParameter("@Is25April", vm.Is25April)
                params(204) = New SqlClient.SqlParameter("@Is25May", vm.Is25May)
                params(205) = New SqlClient.SqlParameter("@Is25June", vm.Is25June)
                params(206) = New SqlClient.SqlParameter("@Is25July", vm.Is25July)
                params(207) = New SqlClient.SqlParameter("@Is25Aug", vm.Is25Aug)
                params(208) = New SqlClient.SqlParameter("@Is25Sep", vm.Is25Sep)
                params(209) = New SqlClient.SqlParameter("@Is25Oct", vm.Is25Oct)
                params(210) = New SqlClient.SqlParameter("@Is25Nov", vm.Is25Nov)
                params(211) = New SqlClient.SqlParameter("@Is25Dec", vm.Is25Dec)

                params(212) = New SqlClient.SqlParameter("@L26_FirstName", vm.L26_FirstName)
                params(213) = New SqlClient.SqlParameter("@L26_MI", vm.L26_MI)
                params(214) = New SqlClient.SqlParameter("@L26_LastName", vm.L26_LastName)
                params(215) = New SqlClient.SqlParameter("@L26_Suffix", vm.L26_Suffix)
                params(216) = New SqlClient.SqlParameter("@L26_TIN", vm.L26_TIN)
                params(217) = New SqlClient.SqlParameter("@L26_Dob", vm.L26_Dob)
                params(218) = New SqlClient.SqlParameter("@Is26AllMonths", vm.Is26AllMonths)
                params(219) = New SqlClient.SqlParameter("@Is26Jan", vm.Is26Jan)
                params(220) = New SqlClient.SqlParameter("@Is26Feb", vm.Is26Feb)
                params(221) = New SqlClient.SqlParameter("@Is26Mar", vm.Is26Mar)
                params(222) = New SqlClient.SqlParameter("@Is26April", vm.Is26April)
                params(223) = New SqlClient.SqlParameter("@Is26May", vm.Is26May)
                params(224) = New SqlClient.SqlParameter("@Is26June", vm.Is26June)
                params(225) = New SqlClient.SqlParameter("@Is26July", vm.Is26July)
                params(226) = New SqlClient.SqlParameter("@Is26Aug", vm.Is26Aug)
                params(227) = New SqlClient.SqlParameter("@Is26Sep", vm.Is26Sep)
                params(228) = New SqlClient.SqlParameter("@Is26Oct", vm.Is26Oct)
                params(229) = New SqlClient.SqlParameter("@Is26Nov", vm.Is26Nov)
                params(230) = New SqlClient.SqlParameter("@Is26Dec", vm.Is26Dec)

                params(231) = New SqlClient.SqlParameter("@L27_FirstName", vm.L27_FirstName)
                params(232) = New SqlClient.SqlParameter("@L27_MI", vm.L27_MI)
                params(233) = New SqlClient.SqlParameter("@L27_LastName", vm.L27_LastName)
                params(234) = New SqlClient.SqlParameter("@L27_Suffix", vm.L27_Suffix)
                params(235) = New SqlClient.SqlParameter("@L27_TIN", vm.L27_TIN)
                params(236) = New SqlClient.SqlParameter("@L27_Dob", vm.L27_Dob)
                params(237) = New SqlClient.SqlParameter("@Is27AllMonths", vm.Is27AllMonths)
                params(238) = New SqlClient.SqlParameter("@Is27Jan", vm.Is27Jan)
                params(239) = New SqlClient.SqlParameter("@Is27Feb", vm.Is27Feb)
                params(240) = New SqlClient.SqlParameter("@Is27Mar", vm.Is27Mar)
                params(241) = New SqlClient.SqlParameter("@Is27April", vm.Is27April)
                params(242) = New SqlClient.SqlParameter("@Is27May", vm.Is27May)
                params(243) = New SqlClient.SqlParameter("@Is27June", vm.Is27June)
                params(244) = New SqlClient.SqlParameter("@Is27July", vm.Is27July)
                params(245) = New SqlClient.SqlParameter("@Is27Aug", vm.Is27Aug)
                params(246) = New SqlClient.SqlParameter("@Is27Sep", vm.Is27Sep)
                params(247) = New SqlClient.SqlParameter("@Is27Oct", vm.Is27Oct)
                params(248) = New SqlClient.SqlParameter("@Is27Nov", vm.Is27Nov)
                params(249) = New SqlClient.SqlParameter("@Is27Dec", vm.Is27Dec)

                params(250) = New SqlClient.SqlParameter("@L28_FirstName", vm.L28_FirstName)
                params(251) = New SqlClient.SqlParameter("@L28_MI", vm.L28_MI)
                params(252) = New SqlClient.SqlParameter("@L28_LastName", vm.L28_LastName)
                params(253) = New SqlClient.SqlParameter("@L28_Suffix", vm.L28_Suffix)
                params(254) = New SqlClient.SqlParameter("@L28_TIN", vm.L28_TIN)
                params(255) = New SqlClient.SqlParameter("@L28_Dob", vm.L28_Dob)
                params(256) = New SqlClient.SqlParameter("@Is28AllMonths", vm.Is28AllMonths)
                params(257) = New SqlClient.SqlParameter("@Is28Jan", vm.Is28Jan)
                params(258) = New SqlClient.SqlParameter("@Is28Feb", vm.Is28Feb)
                params(259) = New SqlClient.SqlParameter("@Is28Mar", vm.Is28Mar)
                params(260) = New SqlClient.SqlParameter("@Is28April", vm.Is28April)
                params(261) = New SqlClient.SqlParameter("@Is28May", vm.Is28May)
                params(262) = New SqlClient.SqlParameter("@Is28June", vm.Is28June)
                params(263) = New SqlClient.SqlParameter("@Is28July", vm.Is28July)
                params(264) = New SqlClient.SqlParameter("@Is28Aug", vm.Is28Aug)
                params(265) = New SqlClient.SqlParameter("@Is28Sep", vm.Is28Sep)
                params(266) = New SqlClient.SqlParameter("@Is28Oct", vm.Is28Oct)
                params(267) = New SqlClient.SqlParameter("@Is28Nov", vm.Is28Nov)
                params(268) = New SqlClient.SqlParameter("@Is28Dec", vm.Is28Dec)

                params(269) = New SqlClient.SqlParameter("@L29_FirstName", vm.L29_FirstName)
                params(270) = New SqlClient.SqlParameter("@L29_MI", vm.L29_MI)
                params(271) = New SqlClient.SqlParameter("@L29_LastName", vm.L29_LastName)
                params(272) = New SqlClient.SqlParameter("@L29_Suffix", vm.L29_Suffix)
                params(273) = New SqlClient.SqlParameter("@L29_TIN", vm.L29_TIN)
                params(274) = New SqlClient.SqlParameter("@L29_Dob", vm.L29_Dob)
                params(275) = New SqlClient.SqlParameter("@Is29AllMonths", vm.Is29AllMonths)
                params(276) = New SqlClient.SqlParameter("@Is29Jan", vm.Is29Jan)
                params(277) = New SqlClient.SqlParameter("@Is29Feb", vm.Is29Feb)
                params(278) = New SqlClient.SqlParameter("@Is29Mar", vm.Is29Mar)
                params(279) = New SqlClient.SqlParameter("@Is29April", vm.Is29April)
                params(280) = New SqlClient.SqlParameter("@Is29May", vm.Is29May)
                params(281) = New SqlClient.SqlParameter("@Is29June", vm.Is29June)
                params(282) = New SqlClient.SqlParameter("@Is29July", vm.Is29July)
                params(283) = New SqlClient.SqlParameter("@Is29Aug", vm.Is29Aug)
                params(284) = New SqlClient.SqlParameter("@Is29Sep", vm.Is29Sep)
                params(285) = New SqlClient.SqlParameter("@Is29Oct", vm.Is29Oct)
                params(286) = New SqlClient.SqlParameter("@Is29Nov", vm.Is29Nov)
                params(287) = New SqlClient.SqlParameter("@Is29Dec", vm.Is29Dec)

                params(288) = New SqlClient.SqlParameter("@L30_FirstName", vm.L30_FirstName)
                params(289) = New SqlClient.SqlParameter("@L30_MI", vm.L30_MI)
                params(290) = New SqlClient.SqlParameter("@L30_LastName", vm.L30_LastName)
                params(291) = New SqlClient.SqlParameter("@L30_Suffix", vm.L30_Suffix)
                params(292) = New SqlClient.SqlParameter("@L30_TIN", vm.L30_TIN)
                params(293) = New SqlClient.SqlParameter("@L30_Dob", vm.L30_Dob)
                params(294) = New SqlClient.SqlParameter("@Is30AllMonths", vm.Is30AllMonths)
                params(295) = New SqlClient.SqlParameter("@Is30Jan", vm.Is30Jan)
                params(296) = New SqlClient.SqlParameter("@Is30Feb", vm.Is30Feb)
                params(297) = New SqlClient.SqlParameter("@Is30Mar", vm.Is30Mar)
                params(298) = New SqlClient.SqlParameter("@Is30April", vm.Is30April)
                params(299) = New SqlClient.SqlParameter("@Is30May", vm.Is30May)
                params(300) = New SqlClient.SqlParameter("@Is30June", vm.Is30June)
                params(301) = New SqlClient.SqlParameter("@Is30July", vm.Is30July)
                params(302) = New SqlClient.SqlParameter("@Is30Aug", vm.Is30Aug)
                params(303) = New SqlClient.SqlParameter("@Is30Sep", vm.Is30Sep)
                params(304) = New SqlClient.SqlParameter("@Is30Oct", vm.Is30Oct)
                params(305) = New SqlClient.SqlParameter("@Is30Nov", vm.Is30Nov)
                params(306) = New SqlClient.SqlParameter("@Is30Dec", vm.Is30Dec)

                params(307) = New SqlClient.SqlParameter("@L31_FirstName", vm.L31_FirstName)
                params(308) = New SqlClient.SqlParameter("@L31_MI", vm.L31_MI)
                params(309) = New SqlClient.SqlParameter("@L31_LastName", vm.L31_LastName)
                params(310) = New SqlClient.SqlParameter("@L31_Suffix", vm.L31_Suffix)
                params(311) = New SqlClient.SqlParameter("@L31_TIN", vm.L31_TIN)
                params(312) = New SqlClient.SqlParameter("@L31_Dob", vm.L31_Dob)
                params(313) = New SqlClient.SqlParameter("@Is31AllMonths", vm.Is31AllMonths)
                params(314) = New SqlClient.SqlParameter("@Is31Jan", vm.Is31Jan)
                params(315) = New SqlClient.SqlParameter("@Is31Feb", vm.Is31Feb)
                params(316) = New SqlClient.SqlParameter("@Is31Mar", vm.Is31Mar)
                params(317) = New SqlClient.SqlParameter("@Is31April", vm.Is31April)
                params(318) = New SqlClient.SqlParameter("@Is31May", vm.Is31May)
                params(319) = New SqlClient.SqlParameter("@Is31June", vm.Is31June)
                params(320) = New SqlClient.SqlParameter("@Is31July", vm.Is31July)
                params(321) = New SqlClient.SqlParameter("@Is31Aug", vm.Is31Aug)
                params(322) = New SqlClient.SqlParameter("@Is31Sep", vm.Is31Sep)
                params(323) = New SqlClient.SqlParameter("@Is31Oct", vm.Is31Oct)
                params(324) = New SqlClient.SqlParameter("@Is31Nov", vm.Is31Nov)
                params(325) = New SqlClient.SqlParameter("@Is31Dec", vm.Is31Dec)

                params(326) = New SqlClient.SqlParameter("@L32_FirstName", vm.L32_FirstName)
                params(327) = New SqlClient.SqlParameter("@L32_MI", vm.L32_MI)
                params(328) = New SqlClient.SqlParameter("@L32_LastName", vm.L32_LastName)
                params(329) = New SqlClient.SqlParameter("@L32_Suffix", vm.L32_Suffix)
                params(330) = New SqlClient.SqlParameter("@L32_TIN", vm.L32_TIN)
                params(331) = New SqlClient.SqlParameter("@L32_Dob", vm.L32_Dob)
                params(332) = New SqlClient.SqlParameter("@Is32AllMonths", vm.Is32AllMonths)
                params(333) = New SqlClient.SqlParameter("@Is32Jan", vm.Is32Jan)
                params(334) = New SqlClient.SqlParameter("@Is32Feb", vm.Is32Feb)
                params(335) = New SqlClient.SqlParameter("@Is32Mar", vm.Is32Mar)
                params(336) = New SqlClient.SqlParameter("@Is32April", vm.Is32April)
                params(337) = New SqlClient.SqlParameter("@Is32May", vm.Is32May)
                params(338) = New SqlClient.SqlParameter("@Is32June", vm.Is32June)
                params(339) = New SqlClient.SqlParameter("@Is32July", vm.Is32July)
                params(340) = New SqlClient.SqlParameter("@Is32Aug", vm.Is32Aug)
                params(341) = New SqlClient.SqlParameter("@Is32Sep", vm.Is32Sep)
                params(342) = New SqlClient.SqlParameter("@Is32Oct", vm.Is32Oct)
                params(343) = New SqlClient.SqlParameter("@Is32Nov", vm.Is32Nov)
                params(344) = New SqlClient.SqlParameter("@Is32Dec", vm.Is32Dec)

                params(345) = New SqlClient.SqlParameter("@L33_FirstName", vm.L33_FirstName)
                params(346) = New SqlClient.SqlParameter("@L33_MI", vm.L33_MI)
                params(347) = New SqlClient.SqlParameter("@L33_LastName", vm.L33_LastName)
                params(348) = New SqlClient.SqlParameter("@L33_Suffix", vm.L33_Suffix)
                params(349) = New SqlClient.SqlParameter("@L33_TIN", vm.L33_TIN)
                params(350) = New SqlClient.SqlParameter("@L33_Dob", vm.L33_Dob)
                params(351) = New SqlClient.SqlParameter("@Is33AllMonths", vm.Is33AllMonths)
                params(352) = New SqlClient.SqlParameter("@Is33Jan", vm.Is33Jan)
                params(353) = New SqlClient.SqlParameter("@Is33Feb", vm.Is33Feb)
                params(354) = New SqlClient.SqlParameter("@Is33Mar", vm.Is33Mar)
                params(355) = New SqlClient.SqlParameter("@Is33April", vm.Is33April)
                params(356) = New SqlClient.SqlParameter("@Is33May", vm.Is33May)
                params(357) = New SqlClient.SqlParameter("@Is33June", vm.Is33June)
                params(358) = New SqlClient.SqlParameter("@Is33July", vm.Is33July)
                params(359) = New SqlClient.SqlParameter("@Is33Aug", vm.Is33Aug)
                params(360) = New SqlClient.SqlParameter("@Is33Sep", vm.Is33Sep)
                params(361) = New SqlClient.SqlParameter("@Is33Oct", vm.Is33Oct)
                params(362) = New SqlClient.SqlParameter("@Is33Nov", vm.Is33Nov)
                params(363) = New SqlClient.SqlParameter("@Is33Dec", vm.Is33Dec)

                params(364) = New SqlClient.SqlParameter("@L34_FirstName", vm.L34_FirstName)
                params(365) = New SqlClient.SqlParameter("@L34_MI", vm.L34_MI)
                params(366) = New SqlClient.SqlParameter("@L34_LastName", vm.L34_LastName)
                params(367) = New SqlClient.SqlParameter("@L34_Suffix", vm.L34_Suffix)
                params(368) = New SqlClient.SqlParameter("@L34_TIN", vm.L34_TIN)
                params(369) = New SqlClient.SqlParameter("@L34_Dob", vm.L34_Dob)
                params(370) = New SqlClient.SqlParameter("@Is34AllMonths", vm.Is34AllMonths)
                params(371) = New SqlClient.SqlParameter("@Is34Jan", vm.Is34Jan)
                params(372) = New SqlClient.SqlParameter("@Is34Feb", vm.Is34Feb)
                params(373) = New SqlClient.SqlParameter("@Is34Mar", vm.Is34Mar)
                params(374) = New SqlClient.SqlParameter("@Is34April", vm.Is34April)
                params(375) = New SqlClient.SqlParameter("@Is34May", vm.Is34May)
                params(376) = New SqlClient.SqlParameter("@Is34June", vm.Is34June)
                params(377) = New SqlClient.SqlParameter("@Is34July", vm.Is34July)
                params(378) = New SqlClient.SqlParameter("@Is34Aug", vm.Is34Aug)
                params(379) = New SqlClient.SqlParameter("@Is34Sep", vm.Is34Sep)
                params(380) = New SqlClient.SqlParameter("@Is34Oct", vm.Is34Oct)
                params(381) = New SqlClient.SqlParameter("@Is34Nov", vm.Is34Nov)
                params(382) = New SqlClient.SqlParameter("@Is34Dec", vm.Is34Dec)
                ' IsVoid and IsCorrected come from vm, not from the "False" strings that
                ' ValidateExcelData wrote into the row. The tax year comes from
                ' _BaseVM.SoftwareTaxYear, and the recipient id is parsed from Error a second
                ' time.
                params(383) = New SqlClient.SqlParameter("@IsVoid", vm.IsVoid)
                params(384) = New SqlClient.SqlParameter("@IsCorrected", vm.IsCorrected)
                params(385) = New SqlClient.SqlParameter("@TaxYear", _BaseVM.SoftwareTaxYear)
                params(386) = New SqlClient.SqlParameter("@IsFinished", "True")
                params(387) = New SqlClient.SqlParameter("@ClientId", dsCurrentClientId)
                params(388) = New SqlClient.SqlParameter("@RecipientId", CInt(Trim(dr("Error").ToString)))
                params(389) = New SqlClient.SqlParameter("@IsCOVERAGE", vm.IsCOVERAGE)
                params(390) = New SqlClient.SqlParameter("@IsPrinted", "False")
                params(391) = New SqlClient.SqlParameter("@IsEFIle", "False")

                ' One stored-procedure call per row; this method does not group the rows in a
                ' transaction.
                DBUtils.ExecuteNonQuery(DBConnString, CommandType.StoredProcedure, _
                                     "CreateForm1095C", params)
            Next
        Catch ex As Exception
            Dim sMsg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(sMsg, "Save Tax Data", _
                MyMsg.vbOkOnly + MyMsg.vbSupress, MyMsg.vbDefaultButton1, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string for empty input. A number is read as an OLE Automation day count
    ''' with its fraction dropped, and parseable text is read by DateTime; both give a short date in
    ''' the current culture. Any other input is returned unchanged. For "43101.75", Fix keeps 43101
    ''' before FromOADate. A bare number such as "2018" is also taken as a day count, not a year,
    ''' because the numeric test runs first.
    ''' </summary>
    Private Function GetDateTimeStr(ByRef dtStr As String) As String

        Dim dateTimeStr As String
        Dim dateTime1 As DateTime

        If (String.IsNullOrEmpty(dtStr)) Then
            Return String.Empty
        End If


        If (IsNumeric(dtStr)) Then
            ' Convert from OADate to String
            dateTimeStr = DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr))).ToString("d"))
        ElseIf (DateTime.TryParse(dtStr, dateTime1)) Then
            dateTimeStr = dateTime1.ToString("d")
        Else
            dateTimeStr = dtStr
        End If
        Return dateTimeStr

    End Function

    ''' <summary>
    ''' Builds the form view model for one row, stores it in vm, and returns _1095CValidator's error
    ''' dictionary. When the trimmed key finds a recipient, ExsitingCount is the number of rows
    ''' GetFormTypeByRecipient returns for its "id". Otherwise the recipient entity is looked up by
    ''' encrypted SSN and names. If one exists, the forms are counted for the id that
    ''' UpdateRecipient returns. In every other case ExsitingCount is 0.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow, RowinExcelCount As Integer) As Dictionary(Of String, String)
        Dim strSsnFirstLastName As String = String.Empty
        Dim existErrs As New Dictionary(Of String, String)
        ' The RecipientVM is filled from the raw cells, without GetLeft, and is handed to the
        ' IrsForm1095CVM constructor below.
        Dim RecipientVM As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        RecipientVM.TaxId = drImportedExcel("SSN").ToString
        RecipientVM.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString
        RecipientVM.PersonNameMiddle = drImportedExcel("MI").ToString
        RecipientVM.PersonNameLast = drImportedExcel("LASTNAME").ToString
        RecipientVM.PersonNameSuffix = drImportedExcel("SUFFIX").ToString
        ' A fresh AddressInfo replaces whatever the RecipientVM constructor created, before the
        ' address fields are set.
        RecipientVM.EntityAddress = New AddressInfo()
        RecipientVM.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS").ToString
        RecipientVM.EntityAddress.City = drImportedExcel("CITY").ToString
        RecipientVM.EntityAddress.CountryCode = "US"
        RecipientVM.Phone.Number = drImportedExcel("PHONE").ToString
        RecipientVM.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString
        RecipientVM.EntityAddress.PostalCode = drImportedExcel("POSTAL CODE").ToString

        strSsnFirstLastName = drImportedExcel("SSN").ToString & " " & StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString, FieldLength._41_) & " " & StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString, FieldLength._41_)
        strSsnFirstLastName = strSsnFirstLastName.Trim()
        Dim parameterArray(2) As SqlClient.SqlParameter
        parameterArray(0) = New SqlClient.SqlParameter("@FilerId", RecipientVM.ParentFilerVm.Id)
        parameterArray(1) = New SqlClient.SqlParameter("@Number", strSsnFirstLastName)
        Dim ds As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientIdByFilerAndNo", parameterArray)
        Dim intCount As Integer = ds.Tables(0).Rows.Count

        If intCount > 0 Then
            Dim strId As String = String.Empty
            ' The first lookup's id is read by the column name "id". PrepareData, Modify and
            ' Update read the same procedure's result by position, column 0.
            strId = ds.Tables(0).Rows(0)("id").ToString


            Dim CheckFormparameterArray(2) As SqlClient.SqlParameter
            CheckFormparameterArray(0) = New SqlClient.SqlParameter("@RecipientId", strId)
            CheckFormparameterArray(1) = New SqlClient.SqlParameter("@FormType", "1095-C")

            Dim dsCheckForm As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", CheckFormparameterArray)
            intCount = dsCheckForm.Tables(0).Rows.Count
        Else
            Dim [paramArray](5) As SqlClient.SqlParameter
            ' The SSN is encrypted with DataEncryption before this lookup, so the procedure
            ' receives it in encrypted form. The names are cut to FieldLength._41_, as in the key.
            [paramArray](0) = New SqlClient.SqlParameter("@TaxId", DataEncryption.Encrypt(drImportedExcel("SSN").ToString))
            [paramArray](1) = New SqlClient.SqlParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME").ToString, FieldLength._41_))
            [paramArray](2) = New SqlClient.SqlParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME").ToString, FieldLength._41_))
            [paramArray](3) = New SqlClient.SqlParameter("@CompanyName", "")
            [paramArray](4) = New SqlClient.SqlParameter("@FilerId", RecipientVM.ParentFilerVm.Id)

            Dim dataSetRecipientEntity As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetRecipientEntityIdByTaxId", [paramArray])
            If dataSetRecipientEntity.Tables(0).Rows.Count > 0 Then
                Dim paramArray1(2) As SqlClient.SqlParameter
                paramArray1(0) = New SqlClient.SqlParameter("@RecipientEntityId", dataSetRecipientEntity.Tables(0).Rows(0)(0))
                paramArray1(1) = New SqlClient.SqlParameter("@FullName", strSsnFirstLastName)
                ' Validation writes to the database here. UpdateRecipient runs with the entity id
                ' and the key for every row whose key finds no recipient but whose SSN and names
                ' find a recipient entity.
                Dim dsDel As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "UpdateRecipient", paramArray1)

                If dsDel.Tables(0).Rows.Count > 0 Then
                    Dim CheckFormparameterArray(2) As SqlClient.SqlParameter
                    CheckFormparameterArray(0) = New SqlClient.SqlParameter("@RecipientId", dsDel.Tables(0).Rows(0)(0))
                    CheckFormparameterArray(1) = New SqlClient.SqlParameter("@FormType", "1095-C")
                    Dim dsCheckForm As DataSet = DBUtils.ExecuteDataset(DBConnString, CommandType.StoredProcedure, "GetFormTypeByRecipient", CheckFormparameterArray)
                    intCount = dsCheckForm.Tables(0).Rows.Count
                End If

            End If
        End If

        vm = New IrsForm1095CVM(RecipientVM)

        ' Throws when BooleanCheck does not return true or false text. ValidateExcelData has
        ' already normalised this cell.
        vm.IsCOVERAGE = Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_COVERAGE").ToString.ToUpper))
        Dim StartMonth As Integer
        ' Only the first three characters are tried as a number. "02 " parses to 2, while "Jan"
        ' fails and StartMonth keeps the constructor's value. UpdateTaxForm sends up to 14
        ' characters of the same cell as text.
        If Integer.TryParse(StringUtil.GetLeft(drImportedExcel("MONTH_START").ToString, 3), StartMonth) Then
            vm.StartMonth = StartMonth
        End If


        ' Code columns are cut to three characters here. UpdateTaxForm sends 14 for the all-months
        ' coverage code and 2 for the monthly and section 4980H codes. Contribution amounts are
        ' cut to 7 in both places.
        vm.CoverageAllMonths = StringUtil.GetLeft(drImportedExcel("CODE_14_ALL").ToString, 3).ToUpper
        vm.ContributionAllMonths = StringUtil.GetLeft(drImportedExcel("AMT_15_ALL").ToString, 7)
        vm.Section4980hAllMonths = StringUtil.GetLeft(drImportedExcel("CODE_16_ALL").ToString, 3).ToUpper

        vm.MNameList = New List(Of String)()
        vm.LNameList = New List(Of String)()
        vm.SuffixList = New List(Of String)()
        vm.SSNList = New List(Of String)()
        vm.DOBList = New List(Of String)()
        vm.checkAllMonthList = New List(Of Boolean)()
        vm.CheckMonthList = New List(Of List(Of String))()
        vm.FNameList = New List(Of String)()
        ' ExsitingCount carries the stored-form count found above. RowinExcelCount carries the
        ' number of earlier sheet rows with the same key.
        vm.ExsitingCount = intCount

        vm.RowinExcelCount = RowinExcelCount

        For i As Int32 = 0 To 5
            vm.FNameList.Insert(i, IIf(vm.IsCOVERAGE, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 17) & "A_a").ToString, 15).Trim, ""))
        Next
        For i As Int32 = 0 To 5
            vm.MNameList.Insert(i, IIf(vm.IsCOVERAGE, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 17) & "A_b").ToString, 1).Trim, ""))
        Next

        For i As Int32 = 0 To 5
            vm.LNameList.Insert(i, IIf(vm.IsCOVERAGE, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 17) & "A_c").ToString, 20).Trim, ""))
        Next

        For i As Int32 = 0 To 5
            vm.SuffixList.Insert(i, IIf(vm.IsCOVERAGE, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 17) & "A_d").ToString, 3).Trim, ""))
        Next

        For i As Int32 = 0 To 5
            ' The SSN is kept to 12 characters here.
            vm.SSNList.Insert(i, IIf(vm.IsCOVERAGE, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 17) & "B").ToString, 12), ""))
        Next

        For i As Int32 = 0 To 5
            ' GetDateTimeStr runs for every line even when IsCOVERAGE is False, because IIf
            ' evaluates both arms.
            vm.DOBList.Insert(i, IIf(vm.IsCOVERAGE, GetDateTimeStr(drImportedExcel("PART3_" & (i + 17) & "C").ToString), ""))
        Next

        For i As Int32 = 0 To 5
            vm.checkAllMonthList.Insert(i, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "D").ToString.ToUpper)), False))
        Next

        For i = 0 To 5
            Dim JanMonthMidList As List(Of String) = New List(Of String)()
            JanMonthMidList.Insert(0, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_JAN").ToString.ToUpper)), False))
            JanMonthMidList.Insert(1, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_FEB").ToString.ToUpper)), False))
            JanMonthMidList.Insert(2, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_MAR").ToString.ToUpper)), False))
            JanMonthMidList.Insert(3, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_APR").ToString.ToUpper)), False))
            JanMonthMidList.Insert(4, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_MAY").ToString.ToUpper)), False))
            JanMonthMidList.Insert(5, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_JUNE").ToString.ToUpper)), False))
            JanMonthMidList.Insert(6, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_JULY").ToString.ToUpper)), False))
            JanMonthMidList.Insert(7, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_AUG").ToString.ToUpper)), False))
            JanMonthMidList.Insert(8, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_SEPT").ToString.ToUpper)), False))
            JanMonthMidList.Insert(9, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_OCT").ToString.ToUpper)), False))
            JanMonthMidList.Insert(10, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_NOV").ToString.ToUpper)), False))
            JanMonthMidList.Insert(11, IIf(vm.IsCOVERAGE, Boolean.Parse(ExcelUtil.BooleanCheck(drImportedExcel("PART3_" & (i + 17) & "_DEC").ToString.ToUpper)), False))

            vm.CheckMonthList.Insert(i, JanMonthMidList)
        Next
        ' CoverageList, ContributionList and Section4980hList each hold twelve entries, index 0
        ' for January through 11 for December. They are taken from the CODE_14, AMT_15 and CODE_16
        ' month columns.
        vm.CoverageList = New List(Of String)()

        vm.CoverageList.Insert(0, StringUtil.GetLeft(drImportedExcel("CODE_14_JAN").ToString, 3).ToUpper)
        vm.CoverageList.Insert(1, StringUtil.GetLeft(drImportedExcel("CODE_14_FEB").ToString, 3).ToUpper)
        vm.CoverageList.Insert(2, StringUtil.GetLeft(drImportedExcel("CODE_14_MAR").ToString, 3).ToUpper)
        vm.CoverageList.Insert(3, StringUtil.GetLeft(drImportedExcel("CODE_14_APR").ToString, 3).ToUpper)
        vm.CoverageList.Insert(4, StringUtil.GetLeft(drImportedExcel("CODE_14_MAY").ToString, 3).ToUpper)
        vm.CoverageList.Insert(5, StringUtil.GetLeft(drImportedExcel("CODE_14_JUNE").ToString, 3).ToUpper)
        vm.CoverageList.Insert(6, StringUtil.GetLeft(drImportedExcel("CODE_14_JULY").ToString, 3).ToUpper)
        vm.CoverageList.Insert(7, StringUtil.GetLeft(drImportedExcel("CODE_14_AUG").ToString, 3).ToUpper)
        vm.CoverageList.Insert(8, StringUtil.GetLeft(drImportedExcel("CODE_14_SEPT").ToString, 3).ToUpper)
        vm.CoverageList.Insert(9, StringUtil.GetLeft(drImportedExcel("CODE_14_OCT").ToString, 3).ToUpper)
        vm.CoverageList.Insert(10, StringUtil.GetLeft(drImportedExcel("CODE_14_NOV").ToString, 3).ToUpper)
        vm.CoverageList.Insert(11, StringUtil.GetLeft(drImportedExcel("CODE_14_DEC").ToString, 3).ToUpper)

        vm.ContributionList = New List(Of String)()

        vm.ContributionList.Insert(0, StringUtil.GetLeft(drImportedExcel("AMT_15_JAN").ToString, 7))
        vm.ContributionList.Insert(1, StringUtil.GetLeft(drImportedExcel("AMT_15_FEB").ToString, 7))
        vm.ContributionList.Insert(2, StringUtil.GetLeft(drImportedExcel("AMT_15_MAR").ToString, 7))
        vm.ContributionList.Insert(3, StringUtil.GetLeft(drImportedExcel("AMT_15_APR").ToString, 7))
        vm.ContributionList.Insert(4, StringUtil.GetLeft(drImportedExcel("AMT_15_MAY").ToString, 7))
        vm.ContributionList.Insert(5, StringUtil.GetLeft(drImportedExcel("AMT_15_JUNE").ToString, 7))
        vm.ContributionList.Insert(6, StringUtil.GetLeft(drImportedExcel("AMT_15_JULY").ToString, 7))
        vm.ContributionList.Insert(7, StringUtil.GetLeft(drImportedExcel("AMT_15_AUG").ToString, 7))
        vm.ContributionList.Insert(8, StringUtil.GetLeft(drImportedExcel("AMT_15_SEPT").ToString, 7))
        vm.ContributionList.Insert(9, StringUtil.GetLeft(drImportedExcel("AMT_15_OCT").ToString, 7))
        vm.ContributionList.Insert(10, StringUtil.GetLeft(drImportedExcel("AMT_15_NOV").ToString, 7))
        vm.ContributionList.Insert(11, StringUtil.GetLeft(drImportedExcel("AMT_15_DEC").ToString, 7))

        vm.Section4980hList = New List(Of String)()

        vm.Section4980hList.Insert(0, StringUtil.GetLeft(drImportedExcel("CODE_16_JAN").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(1, StringUtil.GetLeft(drImportedExcel("CODE_16_FEB").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(2, StringUtil.GetLeft(drImportedExcel("CODE_16_MAR").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(3, StringUtil.GetLeft(drImportedExcel("CODE_16_APR").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(4, StringUtil.GetLeft(drImportedExcel("CODE_16_MAY").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(5, StringUtil.GetLeft(drImportedExcel("CODE_16_JUNE").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(6, StringUtil.GetLeft(drImportedExcel("CODE_16_JULY").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(7, StringUtil.GetLeft(drImportedExcel("CODE_16_AUG").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(8, StringUtil.GetLeft(drImportedExcel("CODE_16_SEPT").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(9, StringUtil.GetLeft(drImportedExcel("CODE_16_OCT").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(10, StringUtil.GetLeft(drImportedExcel("CODE_16_NOV").ToString, 3).ToUpper)
        vm.Section4980hList.Insert(11, StringUtil.GetLeft(drImportedExcel("CODE_16_DEC").ToString, 3).ToUpper)

        ' The validator's dictionary is returned unchanged. ValidateExcelData needs every key to
        ' carry a "|" followed by comma-separated column names, so keys from _1095CValidator must
        ' keep that form.
        Dim validator = New _1095CValidator()
        Return validator.ValidImport(vm)
    End Function

End Class
