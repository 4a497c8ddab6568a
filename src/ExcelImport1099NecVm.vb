' Imports a 1099-NEC Excel worksheet for one filer. A temporary copy of the workbook must carry a
' template title naming the software tax year; it is then read into DtImportedExcel, stripped of
' instruction rows and widened with bookkeeping columns. Later steps normalize and validate each
' row, collect rows with messages into DtError, tag clean rows as new ("1") or existing ("2")
' recipients, write recipient records and insert one 1099-NEC form per row. The Error column
' carries each row's state between steps, so GetImportErrorData must run before
' DeleteExcelErrorData drops the rows it reports, and Modify and UpdateTaxForm read codes written
' earlier.
Imports System.IO
Imports System.Globalization
Imports LanraNix.Utilities
Imports System.Data.SQLite
Imports System.Windows.Forms
Imports System.ComponentModel
Imports DocumentFormat.OpenXml.Packaging
Imports LanraNix.TaxSoftware.Enums.TaxEnums1099
Public Class ExcelImport1099NecVm
    Inherits BaseExcelImport

#Region "Properties"

    ''' <summary>
    ''' Names the worksheet read by ReadExcelFile, is written into every row's FileType column by
    ''' ValidateExcelData, and appears in the wrong-template message returned by GetExcelData.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099NEC"

    ''' <summary>
    ''' Added to the caller's record count to size the read in GetExcelData, and bounds the rows
    ''' deleted by RemoveImportInstructionRows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9

    Protected Property FirstRow As String = "A1:AE1"

    ''' <summary>
    ''' Column count handed to ReadExcelFile together with TotalRows.
    ''' </summary>
    Protected Property TotalColumns As Integer = 35

    Public Shared Property Message As String
    ''' <summary>
    ''' Handed to every RecipientVm that ValidateFields builds for a row.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

#End Region

#Region "New"

    ''' <summary>
    ''' Passes the filer to the base class; FilerId and CurrFilerVm, used by the save steps, come
    ''' from there.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns an empty string on success and puts the prepared table in excelDataTable; every
    ''' failure path returns user-facing text instead. Template checks run first, so a wrong
    ''' workbook is never loaded into DtImportedExcel.
    ''' </summary>
    Public Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim excel_FileName As String = String.Empty
        Dim title As String
        Try
            ' Any earlier copy is deleted first so FileCopy always writes a fresh excel.xlsx under
            ' the temp folder, and the user's own file is never opened.
            If File.Exists(BaseVm.TempFolderPath & "excel.xlsx") Then
                File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If
            FileSystem.FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")

            excel_FileName = BaseVm.TempFolderPath & "excel.xlsx"
            Dim pkg As SpreadsheetDocument

            Try
                ' Opens the copy read-only; a file that is not a valid Open XML package fails here
                ' and the method returns at once without reading any data.
                pkg = SpreadsheetDocument.Open(excel_FileName, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' The package Title serves as the template marker: a missing title or one that lacks
            ' the software tax year's digits is rejected as not being the current template.
            title = pkg.PackageProperties.Title
            If title Is Nothing Then
                ' The package is disposed on both branches before ReadExcelFile opens the same
                ' file again.
                pkg.Dispose()
                Return "Please get the template and try again."
            Else
                pkg.Dispose()
                If title.ToString.Contains(BaseVm.SoftwareTaxYear.ToString) Then
                    ' For example, 100 records with 9 instruction rows makes ReadExcelFile read
                    ' 109 rows, so the data below the instructions is covered.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        'This method reads the excel data 
                        DtImportedExcel.Clear()
                        ReadExcelFile(excel_FileName, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    ' Zero rows after a read that did not throw still means the workbook does not
                    ' fit the expected layout.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    Else
                        'This method removes the instruction rows
                        RemoveImportInstructionRows()

                        'This method add more column i.e Error
                        CreateImportDataTableFields()

                        'This method required for validation import data
                        CreateImportDataErrors()

                        ' The caller receives whatever DeleteExtraNum returns for DtImportedExcel,
                        ' not the member table itself.
                        excelDataTable = DeleteExtraNum(DtImportedExcel)
                    End If
                Else
                    Return "Please get the template and try again."
                End If
            End If
        Catch ex As Exception
            ' Removing the temp copy is best effort; a failure here is swallowed so the original
            ' exception's message is what gets shown and returned.
            Try
                'File is already open, give msg and exit
                FileSystem.Kill(excel_FileName)
            Catch
            End Try
            MsgBox(ex.Message, vbCritical Or vbOKOnly, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every exit, including the early returns inside the Try.
            MyMsg.FlushMemory()
        End Try
        ' An empty return means success; errors shown in a message box also return their text.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Deletes from index CountOfInstructionRows - 2 down to 0; with 9 that removes rows 7 through
    ''' 0, eight rows in all. Going downward keeps each remaining index valid after a removal. Any
    ''' exception is swallowed and an empty string is returned.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try

            ' Ensure the import datatable object is set to a valid datatable object that is complete
            If DtImportedExcel Is Nothing OrElse
                    DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                ' A table with fewer rows than CountOfInstructionRows cannot hold the instruction
                ' block, so nothing is removed.
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            'Clean-up instruction line
            For i As Integer = CInt(CountOfInstructionRows - 2) To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the bookkeeping columns that later steps fill: Error carries the row state, ExistId the
    ''' matched recipient, and the rest the defaults set in ValidateExcelData.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        ' Ensure the import datatable object is set to a valid datatable object that is complete
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' The presence of Error serves as the marker that all columns were already added, so a
        ' second call on the same table adds nothing.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            Dim newError As DataColumn = New DataColumn With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newError)

            Dim newClientId As DataColumn = New DataColumn With {
                .ColumnName = "ClientId",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newClientId)

            Dim newExistId As DataColumn = New DataColumn With {
                .ColumnName = "ExistId",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newExistId)

            Dim newisVoid As DataColumn = New DataColumn With {
                .ColumnName = "isVoid",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newisVoid)
            Dim newIsCorrected As DataColumn = New DataColumn With {
                .ColumnName = "IsCorrected",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newIsCorrected)
            Dim newTaxYear As DataColumn = New DataColumn With {
                .ColumnName = "TaxYear",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newTaxYear)
            Dim newIsPrinted As DataColumn = New DataColumn With {
                .ColumnName = "IsPrinted",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newIsPrinted)

            Dim newIsEfile As DataColumn = New DataColumn With {
                .ColumnName = "IsEfile",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newIsEfile)

            Dim newIsFinished As DataColumn = New DataColumn With {
                .ColumnName = "IsFinished",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newIsFinished)

            Dim newFilerId As DataColumn = New DataColumn With {
                .ColumnName = "FilerId",
                .DataType = GetType(Integer)
            }
            ' FilerId is the only integer column; all the others take strings, including the
            ' numeric flags written later.
            DtImportedExcel.Columns.Add(newFilerId)

            Dim newFileType As DataColumn = New DataColumn With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            }
            DtImportedExcel.Columns.Add(newFileType) 'add 11 columns
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the DtError schema once, using the presence of Error as the marker.
    ''' GetImportErrorData fills exactly these columns and SaveToErrorExcelWithName2 writes them
    ''' out.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        ' Ensure the import datatable object is set to a valid datatable object that is complete
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        If Not DtError.Columns.Contains("Error") Then

            Dim newFilerId As DataColumn = New DataColumn With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)
            }

            ' Kept as a string here, unlike the integer FilerId column of DtImportedExcel.
            DtError.Columns.Add(newFilerId)
            Dim rFinColumn As DataColumn = New DataColumn With {
                .ColumnName = "rfin",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(rFinColumn)
            Dim rName1Column As DataColumn = New DataColumn With {
                .ColumnName = "rname1",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(rName1Column)

            Dim rLastNameColumn As DataColumn = New DataColumn With {
                .ColumnName = "LastName",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(rLastNameColumn)

            Dim rCompanyNameColumn As DataColumn = New DataColumn With {
                .ColumnName = "CompanyName",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(rCompanyNameColumn)

            Dim raddress1Column As DataColumn = New DataColumn With {
                .ColumnName = "raddress1",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(raddress1Column)

            Dim raddress2Column As DataColumn = New DataColumn With {
                .ColumnName = "raddress2",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(raddress2Column)

            Dim rcityColumn As DataColumn = New DataColumn With {
                .ColumnName = "rcity",
                .DataType = GetType(String)
            }

            DtError.Columns.Add(rcityColumn)

            Dim rstateColumn As DataColumn = New DataColumn With {
                .ColumnName = "rstate",
                .DataType = GetType(String)
            }
            DtError.Columns.Add(rstateColumn)

            Dim rzipColumn As DataColumn = New DataColumn With {
                .ColumnName = "rzip",
                .DataType = GetType(String)
            }
            DtError.Columns.Add(rzipColumn)

            Dim newFileType As DataColumn = New DataColumn With {
                .ColumnName = "FileType",
                .DataType = GetType(String)
            }
            DtError.Columns.Add(newFileType)

            Dim newError As DataColumn = New DataColumn With {
                .ColumnName = "Error",
                .DataType = GetType(String)
            }
            DtError.Columns.Add(newError)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' This removes every 1099-NEC form of this filer; an error is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()

        ' Deletes by filer id alone, so every 1099-NEC form of this filer is affected, not only
        ' those from an earlier import.
        Try
            '  delete data
            Dim sqlLiteParameters1099_NEC(2) As SQLiteParameter

            sqlLiteParameters1099_NEC(0) = New SQLiteParameter("@FilerId", Me.FilerId)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099NecByFiler, sqlLiteParameters1099_NEC)
        Catch
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Normalizes every row in place, writes validation messages into Error, drops rows with no
    ''' name and no message, and then fills the default columns. Any exception shows a message box
    ''' and returns its text, leaving later rows unprocessed.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim dataIndicator As String

        Try
            ' Update the Excel data - all data
            Dim nitialLoadRows As Integer = DtImportedExcel.Rows.Count - 1

            For i As Integer = 0 To nitialLoadRows
                ' The builder is shared across rows, so it is reset for each row; messages then
                ' accumulate as "Error |first|second|", and that leading "Error" is what
                ' GetImportErrorData looks for.
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                'check if countrycode is empty     
                If DtImportedExcel.Rows(i)("CountryCode").ToString = String.Empty Then
                    ' An empty country is taken as US, which sends the row down the US state and
                    ' ZIP branches in every later step.
                    DtImportedExcel.Rows(i)("CountryCode") = "US"
                Else
                    ' Non-empty codes are replaced by whatever ValidCountryCode returns for them.
                    DtImportedExcel.Rows(i)("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(i)("CountryCode").ToString)
                End If
                ' Convert state code to upper case
                Dim state As String = DtImportedExcel.Rows(i)("rstate").ToString.ToUpper
                DtImportedExcel.Rows(i)("rstate") = state

                Dim accountNo As String = DtImportedExcel.Rows(i)("raccountno").ToString.ToUpper.Trim
                ' The account number is stored trimmed and upper-cased before validation reads it.
                DtImportedExcel.Rows(i)("raccountno") = accountNo
                ' Convert 2ndNotice into valid boolean string (2ndNotice)

                dataIndicator = DtImportedExcel.Rows(i)("r2notice").ToString.ToUpper
                ' Each indicator column is upper-cased and passed through ExcelUtil.BooleanCheck
                ' before validation, so UpdateTaxForm later sees the checked form.
                DtImportedExcel.Rows(i)("r2notice") = ExcelUtil.BooleanCheck(dataIndicator)

                '2ndNotice 
                ' Convert f2__bit into valid boolean string (f2__bit)

                dataIndicator = DtImportedExcel.Rows(i)("f2_bit").ToString.ToUpper
                DtImportedExcel.Rows(i)("f2_bit") = ExcelUtil.BooleanCheck(dataIndicator)

                '1099NEC-2
                ' Convert f6a_bit into valid boolean string (f6a_bit)

                dataIndicator = DtImportedExcel.Rows(i)("f6a_bit").ToString.ToUpper
                DtImportedExcel.Rows(i)("f6a_bit") = ExcelUtil.BooleanCheck(dataIndicator)

                'State
                ' Convert f6b_bit into valid boolean string (f6b_bit)

                dataIndicator = DtImportedExcel.Rows(i)("f6b_bit").ToString.ToUpper
                DtImportedExcel.Rows(i)("f6b_bit") = ExcelUtil.BooleanCheck(dataIndicator)

                'State
                '*************************************************************************************************************
                'check the field requirement one by one; and get the excel source column names and down line error message.
                Dim dicOrderedField As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))
                For Each item In dicOrderedField
                    Dim arrExcelSourceFld As String() = item.Key.Split("|")(1).Split(",")
                    ' The message is appended once for every listed column that exists in the
                    ' table, so a key naming two present columns adds it twice.
                    For Each strCol As String In arrExcelSourceFld
                        If DtImportedExcel.Columns.Contains(strCol) Then
                            StrValidationResult = item.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(i)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, last name or company name and no validation message is
                ' taken as an empty sheet line and tagged "Blank" for removal below.
                If DtImportedExcel.Rows(i)("rname1").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(i)("LastName").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(i)("CompanyName").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(i)("Error") = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Blank"
                    DtImportedExcel.Rows(i)("rfin") = "Blank"
                    DtImportedExcel.Rows(i)("rname1") = "Name_Missing"

                    DtImportedExcel.Rows(i)("CompanyName") = "Name_Missing"

                End If
                MyMsg.FlushMemory()
            Next i

            'Remove import blank rows
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Walking backward keeps the indexes of unvisited rows valid while tagged rows are
                ' removed.
                If DtImportedExcel.Rows(i)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

            'Add default values for data
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ' The table's column is named isVoid; DataTable column lookup falls back to a
                ' case-insensitive match, so this resolves to it.
                DtImportedExcel.Rows(i)("IsVoid") = 0
                DtImportedExcel.Rows(i)("IsCorrected") = 0
                DtImportedExcel.Rows(i)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(i)("IsPrinted") = 0
                ' Every row starts with ClientId "1"; the real form ClientId is computed in
                ' UpdateTaxForm.
                DtImportedExcel.Rows(i)("ClientId") = "1"
                DtImportedExcel.Rows(i)("IsEfile") = 0
                DtImportedExcel.Rows(i)("IsFinished") = 1
                DtImportedExcel.Rows(i)("FilerId") = Me.FilerId
                ' FileType receives the worksheet name, "1099NEC".
                DtImportedExcel.Rows(i)("FileType") = NameOfExcelWorksheet
            Next i

            ' Save - all data
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation Or vbOKOnly, "Excel Data Validation")
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies every row whose Error starts with "Error" into DtError and hands back DtError itself
    ''' through excelErrorTable. An exception shows a message box but the method still returns an
    ''' empty string.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clear empties the rows but keeps the columns built by CreateImportDataErrors.
            DtError.Clear()
            'Prepare Recipient Error
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim StrErrorCode As String = DtImportedExcel.Rows(i)("Error").ToString
                If StrErrorCode.Length > 0 Then
                    ' Error texts are non-empty and begin with "Error" only for rows that
                    ' ValidateExcelData gave messages, so this picks out exactly the invalid rows;
                    ' other non-empty codes are skipped.
                    If StrErrorCode.Substring(0, 5) = "Error" Then
                        Dim rrowError As DataRow = DtError.NewRow()
                        rrowError("FilerId") = DtImportedExcel.Rows(i)("FilerId")
                        rrowError("rfin") = DtImportedExcel.Rows(i)("rfin").ToString
                        rrowError("rname1") = DtImportedExcel.Rows(i)("rname1").ToString
                        rrowError("LastName") = DtImportedExcel.Rows(i)("LastName").ToString
                        rrowError("CompanyName") = DtImportedExcel.Rows(i)("CompanyName").ToString
                        rrowError("raddress1") = DtImportedExcel.Rows(i)("raddress1").ToString
                        rrowError("raddress2") = DtImportedExcel.Rows(i)("raddress2").ToString
                        rrowError("rcity") = DtImportedExcel.Rows(i)("rcity").ToString
                        ' Foreign rows report Province and PostalCode in the rstate and rzip
                        ' columns, so the error sheet always has one state and one postal field.
                        If DtImportedExcel.Rows(i)("CountryCode").ToString = "US" Then
                            rrowError("rstate") = DtImportedExcel.Rows(i)("rstate").ToString
                            rrowError("rzip") = DtImportedExcel.Rows(i)("rzip").ToString
                        Else
                            rrowError("rstate") = DtImportedExcel.Rows(i)("Province").ToString
                            rrowError("rzip") = DtImportedExcel.Rows(i)("PostalCode").ToString
                        End If
                        rrowError("FileType") = DtImportedExcel.Rows(i)("FileType").ToString
                        rrowError("Error") = DtImportedExcel.Rows(i)("Error").ToString
                        DtError.Rows.Add(rrowError)
                    End If
                End If
            Next i
            excelErrorTable = DtError
            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation Or vbOKOnly, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Drops every row that still has Error text, which by then means a validation message, and
    ''' tags each remaining row "1" (new recipient). Rows that match a stored recipient for the
    ''' filer are retagged "2" with their id in ExistId. Lookup failures show a message box and keep
    ''' the tags set so far.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim firstName As String
        Dim lastName As String
        Dim companyName As String

        'Check Excel data -  all data
        'remove rows with errors
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' Removing from the end keeps the indexes of rows not yet visited valid.
            If DtImportedExcel.Rows(i)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next
        'add default values for data
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i)("Error") = "1"
        Next i

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim businessTin As String = DtImportedExcel.Rows(i)("rfin").ToString.Trim
                firstName = DtImportedExcel.Rows(i)("rname1").ToString.Trim
                lastName = DtImportedExcel.Rows(i)("LastName").ToString.Trim
                companyName = DtImportedExcel.Rows(i)("CompanyName").ToString.Trim
                ' This key must equal the Description that Modify stores for a new recipient:
                ' the encrypted TIN, first name, last name and company name, joined by single
                ' spaces and trimmed. A change to the parts, their order or the separators on
                ' one side stops existing recipients from being found, and they are inserted
                ' again as new.
                Dim recipientKey As String = DataEncryption.Encrypt(businessTin) & " " & firstName & " " & lastName & " " & companyName

                recipientKey = recipientKey.Trim()
                ' Check if the recipient is an existing recipient
                Dim sqlLiteParameters(2) As SQLiteParameter
                sqlLiteParameters(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(i)("FilerId").ToString())
                sqlLiteParameters(1) = New SQLiteParameter("@Number", recipientKey) ' for some reason the excel import can add a trailing space to the recipient key so we will remove it
                Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, sqlLiteParameters)
                ' A match only needs one row; the id is read from the second column of the first
                ' returned row.
                If ds.Tables(0).Rows.Count > 0 Then
                    ' which means recipent is already exists in the DB, set the result as 2 
                    DtImportedExcel.Rows(i)("Error") = "2"
                    DtImportedExcel.Rows(i)("ExistId") = ds.Tables(0)(0)(1)
                End If
            Next i
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation Or vbOKOnly, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return SaveToErrorExcelWithName2(DtError, Me.FilerId)
    End Function

    ''' <summary>
    ''' Acts on the Error tags set by DeleteExcelErrorData: "1" inserts a new business entity and
    ''' links it to the filer as a recipient, and "2" updates the address and phone of the entity
    ''' whose id is in ExistId. Rows with any other tag are skipped. An exception shows a message
    ''' box and stops the remaining rows.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim DicError As Dictionary(Of String, String) = New Dictionary(Of String, String)

        Dim businessProvince As String
        ' en-US title casing turns a province such as "british columbia" into "British Columbia"
        ' before GetProvince maps it.
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        Try

            Dim currPersonVM As PersonVM = New PersonVM()

            For Each rRow As Object In DtImportedExcel.Rows
                If rRow("Error") = "1" Then
                    ' The TIN is cut to 11 characters, trimmed and encrypted; that one value
                    ' becomes both TaxId and the start of Description.
                    Dim businessTin As String = DataEncryption.Encrypt(StringUtil.GetLeft(rRow("rfin"), 11).Trim())
                    currPersonVM = New PersonVM
                    With currPersonVM
                        ' A trimmed TIN of exactly 10 characters is stored as not an SSN; any
                        ' other length, 11 for example, is stored as an SSN.
                        If StringUtil.GetLeft(rRow("rfin"), 11).Trim.Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If
                        .EntityName2 = StringUtil.GetLeft(rRow("CompanyName"), 40).Trim
                        .AddressLine1 = StringUtil.GetLeft(rRow("raddress1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(rRow("raddress2"), 40).Trim
                        .City = StringUtil.GetLeft(rRow("rcity"), 40).Trim
                        .CountryCode = UCase(StringUtil.GetLeft(rRow("CountryCode"), 2)).Trim()
                        ' US rows take a two-letter state and a 10-character ZIP; every other
                        ' country uses the Province column mapped by GetProvince and a
                        ' 15-character upper-cased postal code.
                        If StringUtil.GetLeft(rRow("CountryCode"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(rRow("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(rRow("rzip"), 10).Trim
                        Else
                            businessProvince = StringUtil.GetLeft(rRow("Province"), 25).ToLower.Trim
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(rRow("CountryCode"), 2).ToUpper, ti.ToTitleCase(businessProvince))
                            .PostalCode = UCase(StringUtil.GetLeft(rRow("PostalCode"), 15)).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(rRow("rphone"), 20).Trim
                        ' Only US and Canadian numbers are reformatted, and only when a number was
                        ' given.
                        If .CountryCode = "US" OrElse .CountryCode = "CA" Then
                            If .Phone.Number.Length > 0 Then
                                .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                            End If
                        End If
                        .TaxId = businessTin
                        .PersonNameLast = StringUtil.GetLeft(rRow("LastName"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(rRow("rname1"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(rRow("MiddleName"), 1).Trim.ToUpper
                        .PersonNameSuffix = StringUtil.GetLeft(rRow("Suffix"), 3).Trim

                        Dim descript As String = businessTin & " " & StringUtil.GetLeft(rRow("rname1"), 40).Trim & " " & StringUtil.GetLeft(rRow("LastName"), 40).Trim & " " & StringUtil.GetLeft(rRow("CompanyName"), 40).Trim

                        descript = descript.Trim

                        .Description = descript
                    End With
                    Dim sqlLiteParameters1(16) As SQLiteParameter
                    sqlLiteParameters1(0) = New SQLiteParameter("@EntityName2", currPersonVM.EntityName2)
                    ' Every imported recipient is stored with entity type "P".
                    sqlLiteParameters1(1) = New SQLiteParameter("@EntityType", "P")
                    sqlLiteParameters1(2) = New SQLiteParameter("@TaxId", businessTin)
                    sqlLiteParameters1(3) = New SQLiteParameter("@PersonNameLast", currPersonVM.PersonNameLast)
                    sqlLiteParameters1(4) = New SQLiteParameter("@PersonNameFirst", currPersonVM.PersonNameFirst)
                    sqlLiteParameters1(5) = New SQLiteParameter("@PersonNameMiddle", currPersonVM.PersonNameMiddle)
                    sqlLiteParameters1(6) = New SQLiteParameter("@PersonNameSuffix", currPersonVM.PersonNameSuffix)
                    sqlLiteParameters1(7) = New SQLiteParameter("@AddressStreetLine1", currPersonVM.AddressLine1)
                    sqlLiteParameters1(8) = New SQLiteParameter("@AddressStreetLine2", currPersonVM.AddressLine2)
                    sqlLiteParameters1(9) = New SQLiteParameter("@AddressCity", currPersonVM.City)
                    sqlLiteParameters1(10) = New SQLiteParameter("@AddressStateOrProvince", currPersonVM.StateOrProvince)
                    sqlLiteParameters1(11) = New SQLiteParameter("@AddressPostalCode", currPersonVM.PostalCode)
                    sqlLiteParameters1(12) = New SQLiteParameter("@AddressCountryCode", currPersonVM.CountryCode)
                    sqlLiteParameters1(13) = New SQLiteParameter("@Phone", currPersonVM.Phone.Number)
                    sqlLiteParameters1(14) = New SQLiteParameter("@IsSSN", currPersonVM.IsTaxIdSsn)
                    sqlLiteParameters1(15) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, sqlLiteParameters1)
                    ' Runs with no parameters right after each insert.
                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
                    Threading.Thread.Sleep(50)

                    ' The new entity id is looked up by the same first name, last name, company
                    ' name and encrypted TIN just inserted; when the lookup comes back empty, no
                    ' recipient link is created for the row.
                    Dim newBusinessRecipientId As String = DataAccess.GetNewlyCreatedID(currPersonVM.PersonNameFirst, currPersonVM.PersonNameLast, currPersonVM.EntityName2, businessTin)

                    If Not String.IsNullOrEmpty(newBusinessRecipientId) Then
                        Dim sContactId As String = newBusinessRecipientId
                        Dim sqlLiteParameters2(3) As SQLiteParameter

                        sqlLiteParameters2(0) = New SQLiteParameter("@RecipientId", sContactId)
                        sqlLiteParameters2(1) = New SQLiteParameter("@FilerId", Me.FilerId)
                        sqlLiteParameters2(2) = New SQLiteParameter("@Description", currPersonVM.Description)

                        ' The link carries the Description that DeleteExcelErrorData compares
                        ' against on later imports to find existing recipients.
                        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, sqlLiteParameters2)
                    End If
                ElseIf rRow("Error") = "2" Then
                    Dim provinceCode As String
                    Dim businessPostalCode As String
                    Dim businessCountry As String
                    Dim businessPhone As String
                    Dim recipientId As Object = rRow("ExistId")
                    ' Mirrors the country branching of the new-recipient path, so an update writes
                    ' the same normalized forms an insert would.
                    If StringUtil.GetLeft(rRow("CountryCode"), 2).ToLower = "us" Then
                        provinceCode = UCase(StringUtil.GetLeft(rRow("rstate"), 2))
                        businessPostalCode = StringUtil.GetLeft(rRow("rzip"), 10).Trim
                        businessCountry = "US"
                    Else
                        businessProvince = StringUtil.GetLeft(rRow("Province"), 25).ToLower.Trim
                        provinceCode = GetProvince(StringUtil.GetLeft(rRow("CountryCode"), 2).ToUpper, ti.ToTitleCase(businessProvince))
                        businessPostalCode = UCase(StringUtil.GetLeft(rRow("PostalCode"), 15)).Trim
                        businessCountry = StringUtil.GetLeft(rRow("CountryCode"), 2).Trim.ToUpper
                    End If
                    businessPhone = StringUtil.GetLeft(rRow("rphone"), 20).Trim
                    If businessCountry = "US" OrElse businessCountry = "CA" Then
                        If businessPhone.Length > 0 Then
                            businessPhone = StringUtil.NorthAmericaPhoneNumber(businessPhone)
                        End If
                    End If

                    Dim sqlLiteParameters2(9) As SQLiteParameter
                    sqlLiteParameters2(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(rRow("raddress1"), 40).Trim)
                    sqlLiteParameters2(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(rRow("raddress2"), 40).Trim)
                    sqlLiteParameters2(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(rRow("rcity"), 40).Trim)
                    sqlLiteParameters2(3) = New SQLiteParameter("@AddressStateOrProvince", provinceCode)
                    sqlLiteParameters2(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(rRow("CountryCode"), 2)).Trim())
                    sqlLiteParameters2(5) = New SQLiteParameter("@AddressPostalCode", businessPostalCode)
                    sqlLiteParameters2(6) = New SQLiteParameter("@Phone", businessPhone)
                    sqlLiteParameters2(7) = New SQLiteParameter("@Id", recipientId)
                    sqlLiteParameters2(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, sqlLiteParameters2)

                End If
                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation Or vbOKOnly, "Save Recipient Records")
        End Try

        If DicError.Count > 0 Then
            Return DicError
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Sub PrepareData()
        ' PrepareDataWithName2 works on DtImportedExcel and the filer's id; a non-empty result is
        ' shown to the user.
        Dim result As String = PrepareDataWithName2(Me.DtImportedExcel, Me.CurrFilerVm.Id)
        If result <> String.Empty Then
            MsgBox(result, vbOKOnly, "1099-NEC Import")
        End If
    End Sub

    ''' <summary>
    ''' By this point each row's Error text is read as an integer. Zero rolls back the business
    ''' entity matching the row; any other value is used as the recipient id for a new 1099-NEC
    ''' form. Follow-up queries then fix flags and state ids, and rows with zero are removed. Always
    ''' returns Nothing; an exception shows a message box.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try

            For Each rRow As Object In DtImportedExcel.Rows
                Dim result As Integer = CInt(Trim(rRow("Error").ToString))

                If result = 0 Then
                    RollBackBusinessEntity(rRow)
                Else
                    ' The new form's ClientId is one past the largest transaction found for this
                    ' recipient; for example "4" gives 5, and nothing found gives 1.
                    Dim maxId As String = DataAccess.GetMaxTransaction("IrsFormData1099Nec", result)
                    If String.IsNullOrWhiteSpace(maxId) Then
                        maxId = 1
                    Else
                        maxId = Integer.Parse(maxId) + 1
                    End If
                    Dim sql_Parameters1099_NEC(30) As SQLiteParameter

                    sql_Parameters1099_NEC(0) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(rRow("raccountno"), 20).Trim.ToUpper)

                    Dim issoldresaleproducts5000plus As String = String.Empty
                    ' Checkbox text maps as follows: empty, "0" or "FALSE" give "0"; "1" or "TRUE"
                    ' give "1"; anything else, such as "YES", leaves an empty string for
                    ' UpdateBoolean1099Nec to handle. The same mapping is repeated for the
                    ' second-notice and both state-filing flags.
                    Dim sssoldresaleproducts5000plus As String = StringUtil.GetLeft(UCase(rRow("f2_bit").ToString), 5)

                    If sssoldresaleproducts5000plus = "" OrElse sssoldresaleproducts5000plus = "0" OrElse sssoldresaleproducts5000plus = "FALSE" Then
                        issoldresaleproducts5000plus = "0"
                    ElseIf sssoldresaleproducts5000plus = "1" OrElse sssoldresaleproducts5000plus = "TRUE" Then
                        issoldresaleproducts5000plus = "1"
                    End If
                    sql_Parameters1099_NEC(1) = New SQLiteParameter("@IsSoldResaleProducts5000Plus", issoldresaleproducts5000plus)
                    Dim isSecondTaxIdNoticed As String = String.Empty
                    Dim ssisSecondTaxIdNoticed As String = StringUtil.GetLeft(UCase(rRow("r2notice").ToString), 5)

                    If ssisSecondTaxIdNoticed = "" OrElse ssisSecondTaxIdNoticed = "0" OrElse ssisSecondTaxIdNoticed = "FALSE" Then
                        isSecondTaxIdNoticed = "0"

                    ElseIf ssisSecondTaxIdNoticed = "1" OrElse ssisSecondTaxIdNoticed = "TRUE" Then
                        isSecondTaxIdNoticed = "1"

                    End If
                    sql_Parameters1099_NEC(2) = New SQLiteParameter("@IsSecondTaxIdNoted", isSecondTaxIdNoticed)
                    ' Amounts are cut to the 16 characters ValidateFields checked before
                    ' CheckImportAmt.
                    sql_Parameters1099_NEC(3) = New SQLiteParameter("@AmtNonECompensation", CheckImportAmt(StringUtil.GetLeft(rRow("f1a"), 16)))
                    sql_Parameters1099_NEC(4) = New SQLiteParameter("@AmtExcessGoldParachutePmt", CheckImportAmt(StringUtil.GetLeft(rRow("f3"), 16)))
                    sql_Parameters1099_NEC(5) = New SQLiteParameter("@AmtFederalIncomeTaxWithheld", CheckImportAmt(StringUtil.GetLeft(rRow("f4"), 16)))
                    sql_Parameters1099_NEC(6) = New SQLiteParameter("@AmtTaxWithheldState01", CheckImportAmt(StringUtil.GetLeft(rRow("f5a"), 16)))
                    ' State codes are cut to two characters and payer state numbers to 20, both
                    ' upper-cased.
                    sql_Parameters1099_NEC(7) = New SQLiteParameter("@StateCode01", UCase(StringUtil.GetLeft(rRow("f6a"), 2)).Trim)
                    sql_Parameters1099_NEC(8) = New SQLiteParameter("@PayerStateCode01", UCase(StringUtil.GetLeft(rRow("f6aNum"), 20)).Trim)

                    Dim isStateFiling01 As String = String.Empty
                    Dim ssisStateFiling01 As String = StringUtil.GetLeft(UCase(rRow("f6a_bit").ToString), 5)
                    If ssisStateFiling01 = "" OrElse ssisStateFiling01 = "0" OrElse ssisStateFiling01 = "FALSE" Then
                        isStateFiling01 = "0"
                    ElseIf ssisStateFiling01 = "1" OrElse ssisStateFiling01 = "TRUE" Then
                        isStateFiling01 = "1"
                    End If
                    sql_Parameters1099_NEC(9) = New SQLiteParameter("@IsStateFiling1", isStateFiling01)

                    sql_Parameters1099_NEC(10) = New SQLiteParameter("@AmtIncomeState01", CheckImportAmt(StringUtil.GetLeft(rRow("f7a"), 16)))
                    sql_Parameters1099_NEC(11) = New SQLiteParameter("@AmtTaxWithheldState02", CheckImportAmt(StringUtil.GetLeft(rRow("f5b"), 16)))
                    sql_Parameters1099_NEC(12) = New SQLiteParameter("@StateCode02", UCase(StringUtil.GetLeft(rRow("f6b"), 2)).Trim)
                    sql_Parameters1099_NEC(13) = New SQLiteParameter("@PayerStateCode02", UCase(StringUtil.GetLeft(rRow("f6bNum"), 20)).Trim)

                    Dim isStateFiling02 As String = String.Empty
                    Dim ssisStateFiling02 As String = StringUtil.GetLeft(UCase(rRow("f6b_bit").ToString), 5)
                    If ssisStateFiling02 = "" OrElse ssisStateFiling02 = "0" OrElse ssisStateFiling02 = "FALSE" Then
                        isStateFiling02 = "0"
                    ElseIf ssisStateFiling02 = "1" OrElse ssisStateFiling02 = "TRUE" Then
                        isStateFiling02 = "1"
                    End If
                    sql_Parameters1099_NEC(14) = New SQLiteParameter("@IsStateFiling2", isStateFiling02)

                    sql_Parameters1099_NEC(15) = New SQLiteParameter("@AmtIncomeState02", CheckImportAmt(StringUtil.GetLeft(rRow("f7b"), 16)))
                    sql_Parameters1099_NEC(16) = New SQLiteParameter("@IsCorrected", 0)
                    sql_Parameters1099_NEC(17) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    sql_Parameters1099_NEC(18) = New SQLiteParameter("@IsFinished", 1)
                    sql_Parameters1099_NEC(19) = New SQLiteParameter("@ClientId", maxId)
                    ' The recipient id is the same integer already parsed into result.
                    sql_Parameters1099_NEC(20) = New SQLiteParameter("@RecipientId", CInt(Trim(rRow("Error").ToString)))
                    sql_Parameters1099_NEC(21) = New SQLiteParameter("@IsVoid", 0)
                    sql_Parameters1099_NEC(22) = New SQLiteParameter("@IsPrinted", 0)
                    sql_Parameters1099_NEC(23) = New SQLiteParameter("@IsEFile", 0)
                    sql_Parameters1099_NEC(24) = New SQLiteParameter("@FilerId", Me.FilerId)
                    sql_Parameters1099_NEC(25) = New SQLiteParameter("@IsFATCA", 0)
                    sql_Parameters1099_NEC(26) = New SQLiteParameter("@AmtCashTips", CheckImportAmt(StringUtil.GetLeft(rRow("f1b"), 16)))
                    ' Codes are passed untrimmed and cut to three characters.
                    sql_Parameters1099_NEC(27) = New SQLiteParameter("@TTOC1", StringUtil.GetLeft(rRow("f1c_1"), 3))
                    sql_Parameters1099_NEC(28) = New SQLiteParameter("@TTOC2", StringUtil.GetLeft(rRow("f1c_2"), 3))
                    sql_Parameters1099_NEC(29) = New SQLiteParameter("@AmtOverTime", CheckImportAmt(StringUtil.GetLeft(rRow("f1d"), 16)))

                    DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099Nec, sql_Parameters1099_NEC)
                    MyMsg.FlushMemory()
                End If
            Next

            'update in optional and optional with empty true or false
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099Nec, Nothing)

            ' Both state-id queries run once, after every form row has been inserted.
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Save1099NecStateId, Nothing)
            DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RemoveBlankStateId, Nothing)

            Dim tempMdiHostVm As MdiHostVm = New MdiHostVm
            ' A fresh MdiHostVm is created just to run CleanupStateIdTable.
            tempMdiHostVm.CleanupStateIdTable

            'Remove Error data and prepare other data
            For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' The string is compared numerically with 0, so "0" matches; only rows that
                ' produced a form stay in the table.
                If DtImportedExcel.Rows(i)("Error").ToString = 0 Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation Or vbOKOnly, "Save Tax Data")
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Copies one row into a RecipientVm and an IrsForm1099NecVm and returns what
    ''' Validator1099Nec.ValidImport reports for them. ValidateExcelData reads each key's part after
    ''' "|" as source column names and each value as the message.
    ''' </summary>
    Private Overloads Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' The recipient is built with id 0 and the current MDI host and filer, for validation
        ' only; nothing is saved here.
        Dim personVm As RecipientVm = New RecipientVm(CurrMdiHostVm, Me.CurrFilerVm, 0)
        Dim entityProvince As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        personVm.TaxId = drImportedExcel("rfin").ToString().Trim
        personVm.PersonNameFirst = drImportedExcel("rname1").ToString().Trim
        personVm.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        personVm.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        personVm.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        personVm.EntityName2 = drImportedExcel("CompanyName").ToString().Trim
        personVm.AddressLine1 = drImportedExcel("raddress1").ToString().Trim
        personVm.AddressLine2 = drImportedExcel("raddress2").ToString().Trim
        personVm.City = drImportedExcel("rcity").ToString().Trim
        personVm.CountryCode = drImportedExcel("CountryCode").ToString().Trim
        personVm.Phone.Number = drImportedExcel("rphone").ToString()
        ' Foreign provinces are lower-cased and then title-cased, so "QUEBEC" is validated as
        ' "Quebec".
        If UCase(personVm.CountryCode) = "US" Then
            personVm.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            personVm.PostalCode = drImportedExcel("rzip").ToString().Trim
        Else
            entityProvince = drImportedExcel("Province").ToString().ToLower.Trim
            personVm.StateOrProvince = ti.ToTitleCase(entityProvince)
            personVm.PostalCode = drImportedExcel("PostalCode").ToString().Trim()
        End If

        Dim currIrsForm1099_NEC As IrsForm1099NecVm = New IrsForm1099NecVm(personVm)
        currIrsForm1099_NEC.CurrFilerId = Me.FilerId
        ' Account numbers are cut to 22 characters and upper-cased before validation.
        currIrsForm1099_NEC.AccountNumber = StringUtil.GetLeft(drImportedExcel("raccountno").ToString(), 22).ToUpper.Trim
        currIrsForm1099_NEC.IsSecondTaxIdNotice = drImportedExcel("r2notice").ToString().Trim()
        currIrsForm1099_NEC.IsStateFiling1 = drImportedExcel("f6a_bit").ToString().Trim()
        currIrsForm1099_NEC.IsStateFiling2 = drImportedExcel("f6b_bit").ToString().Trim()
        ' Amounts are cut to 16 characters before validation, the same length UpdateTaxForm passes
        ' to CheckImportAmt.
        currIrsForm1099_NEC.NonEmployeeCompensation = StringUtil.GetLeft(drImportedExcel("f1a").ToString(), 16)
        currIrsForm1099_NEC.CashTips = StringUtil.GetLeft(drImportedExcel("f1b").ToString(), 16)
        currIrsForm1099_NEC.TTOC1 = StringUtil.GetLeft(drImportedExcel("f1c_1").ToString(), 4)
        currIrsForm1099_NEC.TTOC2 = StringUtil.GetLeft(drImportedExcel("f1c_2").ToString(), 4)
        currIrsForm1099_NEC.Overtime = StringUtil.GetLeft(drImportedExcel("f1d").ToString(), 16)
        currIrsForm1099_NEC.HasPayerMadeDirectSalesGt5000 = drImportedExcel("f2_bit").ToString()
        currIrsForm1099_NEC.PmtExcessGoldenParachute = StringUtil.GetLeft(drImportedExcel("f3").ToString(), 16)
        currIrsForm1099_NEC.FederalTaxWithheld = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 16)
        currIrsForm1099_NEC.StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("f5a").ToString(), 16)
        currIrsForm1099_NEC.StateCode1 = drImportedExcel("f6a").ToString.ToUpper.Trim()
        currIrsForm1099_NEC.StateId1 = drImportedExcel("f6aNum").ToString.ToUpper.Trim()
        currIrsForm1099_NEC.StateIncome1 = StringUtil.GetLeft(drImportedExcel("f7a").ToString(), 16)
        currIrsForm1099_NEC.StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("f5b").ToString(), 16)
        currIrsForm1099_NEC.StateCode2 = drImportedExcel("f6b").ToString.ToUpper.Trim()
        currIrsForm1099_NEC.StateId2 = drImportedExcel("f6bNum").ToString.ToUpper.Trim()
        currIrsForm1099_NEC.StateIncome2 = StringUtil.GetLeft(drImportedExcel("f7b").ToString(), 16)

        MyMsg.FlushMemory()
        Dim validator1099_NEC As Validator1099Nec = New Validator1099Nec()
        Return validator1099_NEC.ValidImport(currIrsForm1099_NEC)
    End Function

    ''' <summary>
    ''' Undoes a business entity for a row whose recipient id came back as zero, matching it by
    ''' encrypted TIN, first name, last name and company name. The returned Nothing is ignored by
    ''' UpdateTaxForm.
    ''' </summary>
    Private Function RollBackBusinessEntity(ByVal drImport As DataRow) As String
        Dim businessTin As Object = DataEncryption.Encrypt(drImport("rfin").ToString().Trim)
        Dim recipientFirstName As String = drImport("rname1").ToString().Trim()
        Dim recipientLastName As String = drImport("LastName").ToString().Trim()
        Dim businessName As String = drImport("CompanyName").ToString().Trim()

        Dim sqlLiteParameters(4) As SQLiteParameter
        sqlLiteParameters(0) = New SQLiteParameter("@TaxId", businessTin)
        sqlLiteParameters(1) = New SQLiteParameter("@FirstName", recipientFirstName)
        sqlLiteParameters(2) = New SQLiteParameter("@LastName", recipientLastName)
        sqlLiteParameters(3) = New SQLiteParameter("@name2", businessName)
        DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, sqlLiteParameters)
        Return Nothing
    End Function

#End Region

End Class
