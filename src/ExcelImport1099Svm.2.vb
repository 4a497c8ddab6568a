' Imports recipient records and 1099-S form data from an Excel workbook into the SQLite store for
' the current filer. Every step works on the shared DtImportedExcel table, whose Error column
' carries each row's state from one step to the next. GetExcelData copies, checks and reads the
' workbook. ValidateExcelData writes validation messages into Error, GetImportErrorData copies
' those rows into DtError, and DeleteExcelErrorData drops them and marks the rest "1" (new
' recipient) or "2" (recipient already stored). Modify writes recipients by that mark, and
' UpdateTaxForm expects Error to hold a numeric recipient id by the time it runs, so the steps
' must run in that order.
Imports System.IO
Imports System.Threading
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports LanraNix.TaxSoftware.Enums
Imports System.Globalization
Imports System.Data.SQLite
Imports System.Windows

Public Class ExcelImport1099Svm
    Inherits BaseExcelImport
#Region "Properties"
    ''' <summary>
    ''' Worksheet name passed to ReadExcelFile. The same value is written into every row's FileType
    ''' by ValidateExcelData and appears in the template error message, so changing it changes all
    ''' three.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1099S"
    ''' <summary>
    ''' Rows above the data that belong to the template. GetExcelData adds this to the requested
    ''' record count to get the number of sheet rows to read. For example, 50 records read 59 rows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9
    ''' <summary>
    ''' Number of worksheet columns read per row. Data columns beyond this count are not loaded into
    ''' DtImportedExcel.
    ''' </summary>
    Protected Property TotalColumns As Integer = 30
    Public Shared Property Message As String
    ''' <summary>
    ''' Its backing field is handed to each RecipientVm that ValidateFields builds, so it should be
    ''' set before validation runs.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
#End Region
#Region "Constructors"
    ''' <summary>
    ''' New
    ''' </summary>
    ''' <param name="currentFilerVm"></param>
    Public Sub New(currentFilerVm As FilerVm)
        ' The filer passed here is kept by the base class; FilerId and CurrFilerVm, used
        ' throughout this class, are read from there.
        MyBase.New(currentFilerVm)
        ' inheriting classes must default NameOfExcelWorksheet
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' GetExcelData
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the outer Catch can still delete the temporary copy when any
        ' later step throws.
        Dim tempExcelPath As String = String.Empty
        Try
            ' Create a copy of the current Excel file
            If File.Exists(BaseVm.TempFolderPath & "excel.xlsx") Then
                File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If

            FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")
            tempExcelPath = BaseVm.TempFolderPath & "excel.xlsx"

            ' Check If Title Of The Excel File Is Correct Or Not
            Dim packageTitle As String
            Dim doc As SpreadsheetDocument
            ' An unreadable or non-OpenXML file makes Open throw. That case returns a friendly
            ' message instead of reaching the outer Catch and its message box.
            Try
                doc = SpreadsheetDocument.Open(tempExcelPath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try
            ' The package title must contain the software tax year. A workbook with no title, or a
            ' title for another year, is rejected as not being the current template.
            packageTitle = doc.PackageProperties.Title
            If Not packageTitle Is Nothing Then
                ' Disposing the package here releases the temporary copy before ReadExcelFile
                ' opens the same file again.
                doc.Dispose()
                If packageTitle.ToString().Contains(BaseVm.SoftwareTaxYear.ToString()) Then

                    ' TotalRows covers the instruction rows plus the requested record count, so
                    ' ReadExcelFile reads no further down the sheet than that.
                    TotalRows = countOfRecords + Me.CountOfInstructionRows

                    ' Load data into Datatable
                    Try
                        ' DtImportedExcel is reused across imports, so old rows are cleared first.
                        ' Otherwise the new sheet's rows would be appended to the previous
                        ' import's rows.
                        DtImportedExcel.Clear()
                        ReadExcelFile(tempExcelPath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' An empty table after reading means the worksheet had no usable rows. This is
                    ' reported the same way as an unreadable file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If

                    ' Remove instruction/comment rows
                    RemoveImportInstructionRows()

                    ' Adds Additional Fields To The DataTable For Import Needs
                    CreateImportDataTableFields()

                    ' Adds Additional Fields To The DataTable For Error Display
                    CreateImportDataErrors()

                    ' Delete extra numbers added by Excel
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                doc.Dispose()
                Return "Please get the template and try again."
            End If
        Catch ex As Exception

            ' Cleanup must not hide the original exception. A failure to delete the temp copy is
            ' ignored so the user still sees the first error.
            Try
                Kill(tempExcelPath)
            Catch
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            ' Callers treat any non-empty return as failure; success falls through to the empty
            ' string at the end. On the early message returns above, the temporary copy stays in
            ' the temp folder.
            Return ex.Message
        Finally
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Strips the leading template rows in place. The Excel reader does not skip them, and without
    ''' this step the instruction rows would be validated as recipients.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' Outright stupid to do this check as now I have to figure out what to do if the export had changed
            ' ideally shouldn't have to do the count for instructions at all
            ' the instruction rows should be static at the top of the form, and any underlying change should just 
            ' move static data lower while adjusting inserted rows as needed

            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format($"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows")
            End If
            ' Counts down from CountOfInstructionRows - 2 to 0, so eight leading rows are removed
            ' when the count is nine. Working backwards keeps each remaining index valid after
            ' every RemoveAt.
            For i As Integer = (CountOfInstructionRows - 2) To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next

        Catch ex As Exception
            ' do we care ?
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the bookkeeping columns that later steps read and write: Error, ClientId, ExistId, the
    ''' status flags, TaxYear, FilerId and FileType.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format($"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set")
        End If
        ' Add extra columns to the datatable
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
                .ColumnName = "ExistId",
                .DataType = GetType(String)
                })
            ' Created as "isVoid" but written as "IsVoid" in ValidateExcelData. DataTable name
            ' lookup falls back to a case-insensitive match, so a rename must keep the two names
            ' unique apart from case.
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
            ' The only integer-typed extra column. ValidateExcelData writes the numeric FilerId
            ' into it, and GetImportErrorData copies it into DtError's string column of the same
            ' name.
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
    End Function

    ''' <summary>
    ''' Builds DtError's layout: the identifying and address fields GetImportErrorData copies for
    ''' each rejected row, plus its Error message.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format($"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set")
        End If
        ' Add extra columns to the error datatable for Lookup purposes
        If Not DtError.Columns.Contains("Error") Then
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "FilerId",
                .DataType = GetType(String)
                })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rfin",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
            .ColumnName = "rname1",
            .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
            .ColumnName = "LastName",
            .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
            .ColumnName = "CompanyName",
            .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
            .ColumnName = "raddress1",
            .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "raddress2",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rcity",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
                .ColumnName = "rstate",
                .DataType = GetType(String)
            })
            DtError.Columns.Add(New DataColumn() With {
            .ColumnName = "rzip",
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
    End Function

    ''' <summary>
    ''' DeleteexcelData
    ''' </summary>
    Public Overrides Sub DeleteData()
        ' Removes every 1099-S record stored for this filer in one statement, with FilerId as the
        ' only parameter.
        Try
            Dim args(2) As SQLiteParameter
            args(0) = New SQLiteParameter("@FilerId", FilerId)
            ' Any failure in the delete is passed on to the caller.
            dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.Delete1099SByFiler, args)
        Catch ex As Exception
            ' The exception is rethrown unchanged, so the caller decides how a failed delete is
            ' reported.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Validate excel data
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the Catch knows which row was being processed when the
        ' exception occurred.
        Dim intCount As Integer = 0
        Try
            Dim strAccountnumber As String
            Dim strState As String
            For intCount = 0 To DtImportedExcel.Rows.Count - 1
                ' Every row starts from the "Error |" prefix. GetImportErrorData later selects
                ' rejected rows by their Error value starting with "Error".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' A blank country code defaults to US. Any other value is normalized by
                ' ValidCountryCode before validation, because the US/non-US choice decides whether
                ' rstate/rzip or Province/PostalCode are checked and later stored.
                If DtImportedExcel.Rows(intCount).Item("CountryCode").ToString() = String.Empty Then
                    DtImportedExcel.Rows(intCount).Item("CountryCode") = "US"
                Else
                    DtImportedExcel.Rows(intCount).Item("CountryCode") = BaseIrsFormVm.ValidCountryCode(DtImportedExcel.Rows(intCount).Item("CountryCode").ToString())
                End If

                ' Make state uppercase
                strState = DtImportedExcel.Rows(intCount).Item("rstate").ToString().ToUpper()
                DtImportedExcel.Rows(intCount).Item("rstate") = strState

                ' Makes Account Number uppercase.
                strAccountnumber = DtImportedExcel.Rows(intCount).Item("raccountno").ToString().ToUpper().Trim()
                DtImportedExcel.Rows(intCount).Item("raccountno") = strAccountnumber

                ' The two checkbox columns are uppercased and passed through BooleanCheck.
                ' UpdateTaxForm later stores them as at most five uppercase characters, with an
                ' empty value treated as False.
                Dim strF6Bit As String = DtImportedExcel.Rows(intCount).Item("f6_bit").ToString().ToUpper()
                DtImportedExcel.Rows(intCount).Item("f6_bit") = ExcelUtil.BooleanCheck(strF6Bit)

                Dim strF7Bit As String = DtImportedExcel.Rows(intCount).Item("f7_bit").ToString().ToUpper()
                DtImportedExcel.Rows(intCount).Item("f7_bit") = ExcelUtil.BooleanCheck(strF7Bit)

                ' ValidateFields returns one entry per failed rule. The text after the first "|"
                ' in each key is a comma-separated list of affected columns, and the value is the
                ' message.
                Dim dictionaryResult As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(intCount))
                For Each keyValue As KeyValuePair(Of String, String) In dictionaryResult
                    Dim strFieldsToValidate As String()
                    ' For example, the key "x|rfin,rname1" names rfin and rname1. The message is
                    ' appended once for each named column that exists, so a rule naming two
                    ' present columns adds its message twice.
                    strFieldsToValidate = keyValue.Key.Split("|")(1).Split(",")
                    For Each strField In strFieldsToValidate
                        If DtImportedExcel.Columns.Contains(strField) Then
                            StrValidationResult = keyValue.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(intCount).Item("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, last name or company name, and no validation error, is
                ' treated as an empty spreadsheet line. It is marked "Blank" and filled with
                ' placeholders until the next loop removes it. A nameless row that does have
                ' errors is kept and reported.
                If DtImportedExcel.Rows(intCount).Item("rname1").ToString() = String.Empty _
                        AndAlso DtImportedExcel.Rows(intCount).Item("LastName").ToString() = String.Empty _
                        AndAlso DtImportedExcel.Rows(intCount).Item("CompanyName").ToString() = String.Empty _
                        AndAlso DtImportedExcel.Rows(intCount).Item("Error").ToString() = String.Empty Then
                    DtImportedExcel.Rows(intCount).Item("Error") = "Blank"
                    DtImportedExcel.Rows(intCount).Item("rfin") = "Blank"
                    DtImportedExcel.Rows(intCount).Item("rname1") = "Name_Missing"
                    DtImportedExcel.Rows(intCount).Item("CompanyName") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            ' delete blank rows
            For intCount = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(intCount).Item("Error").ToString() = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(intCount)
                End If
            Next
            ' Every surviving row gets the same starting state: not void, not corrected, not
            ' printed, not e-filed, finished, the software tax year, this filer and the worksheet
            ' name as file type.
            For intCount = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(intCount).Item("IsVoid") = 0
                DtImportedExcel.Rows(intCount).Item("IsCorrected") = 0
                DtImportedExcel.Rows(intCount).Item("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(intCount).Item("IsPrinted") = 0
                DtImportedExcel.Rows(intCount).Item("ClientId") = "1"
                DtImportedExcel.Rows(intCount).Item("IsEfile") = 0
                DtImportedExcel.Rows(intCount).Item("IsFinished") = 1
                DtImportedExcel.Rows(intCount).Item("FilerId") = FilerId
                DtImportedExcel.Rows(intCount).Item("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting DefaultView only changes what bound views show. DtImportedExcel.Rows keeps
            ' its order, and all later loops read rows in that order.
            DtImportedExcel.DefaultView.Sort = "rfin, ClientId ASC"


            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = intCount To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Gets the Excel Error Data.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        ' Rebuilds DtError from scratch on every call, so it only ever holds the rows that the
        ' latest validation marked with an "Error" prefix.
        Try
            DtError.Clear()

            Dim strErrorType As String
            For intCount = 0 To DtImportedExcel.Rows.Count - 1
                'Error Data

                strErrorType = DtImportedExcel.Rows(intCount).Item("Error").ToString()
                ' At this stage a non-empty Error holds either validation messages or nothing,
                ' because "Blank" rows were already removed. Checking the first five characters
                ' picks out exactly the rows that failed validation.
                If strErrorType.Length > 0 AndAlso strErrorType.Substring(0, 5) = "Error" Then
                    Dim drError As DataRow = DtError.NewRow()
                    drError.Item("FilerId") = DtImportedExcel.Rows(intCount).Item("FilerId")
                    drError.Item("rfin") = DtImportedExcel.Rows(intCount).Item("rfin").ToString()
                    drError.Item("rname1") = DtImportedExcel.Rows(intCount).Item("rname1").ToString()
                    drError.Item("LastName") = DtImportedExcel.Rows(intCount).Item("LastName").ToString()
                    drError.Item("CompanyName") = DtImportedExcel.Rows(intCount).Item("CompanyName").ToString()
                    drError.Item("raddress1") = DtImportedExcel.Rows(intCount).Item("raddress1").ToString()
                    drError.Item("raddress2") = DtImportedExcel.Rows(intCount).Item("raddress2").ToString()
                    drError.Item("rcity") = DtImportedExcel.Rows(intCount).Item("rcity").ToString()

                    ' Non-US rows keep their province and postal code in other columns. They are
                    ' copied into the rstate and rzip columns so the error table has one address
                    ' layout for every country.
                    If DtImportedExcel.Rows(intCount).Item("CountryCode").ToString() = "US" Then
                        drError.Item("rstate") = DtImportedExcel.Rows(intCount).Item("rstate").ToString()
                        drError.Item("rzip") = DtImportedExcel.Rows(intCount).Item("rzip").ToString()
                    Else
                        drError.Item("rstate") = DtImportedExcel.Rows(intCount).Item("Province").ToString()
                        drError.Item("rzip") = DtImportedExcel.Rows(intCount).Item("PostalCode").ToString()
                    End If

                    drError.Item("FileType") = DtImportedExcel.Rows(intCount).Item("FileType").ToString()
                    drError.Item("Error") = DtImportedExcel.Rows(intCount).Item("Error").ToString()
                    DtError.Rows.Add(drError)
                End If

            Next

            ' Return Error Datatable
            excelErrorTable = DtError

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Excel Data Error")
        End Try
        ' Always returns an empty string. A failure is shown only in the message box and leaves
        ' DtError partly filled.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Delete The Existing Error Data
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Delete The Data Which Is Unmatched Or Same With Error In Excel Datatable
        For intCount = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            ' Any row that still has text in Error failed validation and was already copied to
            ' DtError, so it is removed before recipients are written.
            If DtImportedExcel.Rows(intCount).Item("Error").ToString() <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(intCount)
            End If
        Next

        ' Make Error Row To Blank
        For intCount = 0 To DtImportedExcel.Rows.Count - 1
            ' From here on Error is a status code rather than a message: "1" means create a new
            ' recipient, and the lookup below changes it to "2" for a recipient that already
            ' exists. Modify acts only on these two values.
            DtImportedExcel.Rows(intCount).Item("Error") = "1"
        Next

        Try
            ' Initialize Variables
            For intCount = 0 To DtImportedExcel.Rows.Count - 1

                ' set RFIN from previous screen to retain space.
                Dim strRfin As String = StringUtil.GetLeft(DtImportedExcel.Rows(intCount).Item("rfin"), 11).Trim()
                Dim strFirstname As String = StringUtil.GetLeft(DtImportedExcel.Rows(intCount).Item("rname1"), 40).Trim()
                Dim strLastname As String = StringUtil.GetLeft(DtImportedExcel.Rows(intCount).Item("LastName"), 40).Trim()
                Dim strName2 As String = StringUtil.GetLeft(DtImportedExcel.Rows(intCount).Item("CompanyName"), 40).Trim()

                ' This lookup key must be built exactly like the Description that Modify
                ' stores for a new recipient: the encrypted TIN, first name, last name and
                ' company name, cut to 11 and 40 characters and joined by single spaces, with
                ' only the outer spaces trimmed.
                ' Empty middle parts still leave their spaces. For example, a row with only a
                ' TIN and a company name gives three spaces between the two values. Any change
                ' here must also be made in Modify, or re-imports will create duplicate
                ' recipients instead of updating them.
                Dim strEntityName As String = DataEncryption.Encrypt(strRfin) & " " & strFirstname & " " & strLastname & " " & strName2
                strEntityName = strEntityName.Trim()
                ' The lookup is filtered by the row's filer and the Description-style key, so a
                ' recipient stored under another filer does not match.
                Dim params(2) As SQLiteParameter
                params(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(intCount).Item("FilerId").ToString())
                params(1) = New SQLiteParameter("@Number", strEntityName)
                Dim dsEntity As DataSet = dbUtils.ExecuteSqLiteDataset(Base.DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, params)
                ' On a match the row is switched to update mode. The recipient id from the second
                ' column of the first result row is kept in ExistId for Modify to use.
                If dsEntity.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(intCount).Item("Error") = "2"
                    DtImportedExcel.Rows(intCount).Item("ExistId") = dsEntity.Tables(0)(0).Item(1)
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            ' A failure stops the lookup part way. Rows not yet reached keep "1" and will be
            ' inserted as new recipients by Modify.
            MsgBox(ex.Message, vbExclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Save the error data to Error Excel.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' Save The Data Into Error Excel
        Return SaveToErrorExcelWithName2(DtError, FilerId)
    End Function

    ''' <summary>
    ''' Save recipeint from excel.
    ''' </summary>
    ''' <returns>Dictionary of Errors.</returns>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        ' Collects at most one entry, under a fixed key. The first exception ends the loop, so
        ' later rows are not written.
        Dim errors As New Dictionary(Of String, String)

        Dim tinCurrName As String
        ' Province names are lowercased before ToTitleCase because .NET leaves all-uppercase words
        ' unchanged. For example, "ONTARIO" becomes "ontario" and then "Ontario" before
        ' GetProvince maps it for the country code.
        Dim provinceTitleCase As TextInfo = New CultureInfo("en-US", False).TextInfo

        Try
            Dim personCurrVm As New PersonVM()

            For Each objRow In DtImportedExcel.Rows
                ' Rows marked "1" get a new business entity and recipient link. Rows marked "2"
                ' only have the address and phone of their existing entity updated. Rows with any
                ' other value are skipped.
                If objRow("Error") = "1" Then
                    Dim strRfin As String = DataEncryption.Encrypt(StringUtil.GetLeft(objRow("rfin"), 11).Trim())
                    personCurrVm = New PersonVM
                    With personCurrVm
                        ' The TaxId type is decided by the trimmed length of the first 11
                        ' characters. Exactly 10 characters is stored as not an SSN; any other
                        ' length, such as 9 or 11, is stored as an SSN.
                        If StringUtil.GetLeft(objRow("rfin"), 11).Trim().Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If
                        .EntityName2 = StringUtil.GetLeft(objRow("CompanyName"), 40).Trim()
                        .AddressLine1 = StringUtil.GetLeft(objRow("raddress1"), 40).Trim()
                        .AddressLine2 = StringUtil.GetLeft(objRow("raddress2"), 40).Trim()
                        .City = StringUtil.GetLeft(objRow("rcity"), 40).Trim()
                        ' The country code is read from the first two characters. "us" in any case
                        ' takes the state/ZIP branch; everything else uses the province lookup and
                        ' the longer postal code field.
                        .CountryCode = UCase(StringUtil.GetLeft(objRow("CountryCode"), 2)).Trim()
                        If StringUtil.GetLeft(objRow("CountryCode"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(objRow("rstate"), 2))
                            .PostalCode = StringUtil.GetLeft(objRow("rzip"), 10).Trim()
                        Else
                            tinCurrName = StringUtil.GetLeft((objRow("Province")), 25).ToLower.Trim()
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(objRow("CountryCode"), 2).ToUpper, provinceTitleCase.ToTitleCase(tinCurrName))
                            .PostalCode = UCase(StringUtil.GetLeft(objRow("PostalCode"), 15)).Trim()
                        End If
                        .Phone.Number = StringUtil.GetLeft(objRow("rphone"), 20).Trim()
                        ' Only US and Canadian numbers are reformatted by NorthAmericaPhoneNumber.
                        ' Other countries keep the trimmed text of up to 20 characters.
                        If (.CountryCode = "US" OrElse .CountryCode = "CA") AndAlso .Phone.Number.Length > 0 Then
                            .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                        End If
                        .TaxId = strRfin
                        .PersonNameLast = StringUtil.GetLeft(objRow("LastName"), 40).Trim()
                        .PersonNameFirst = StringUtil.GetLeft(objRow("rname1"), 40).Trim()
                        .PersonNameMiddle = StringUtil.GetLeft(objRow("MiddleName"), 1).Trim().ToUpper
                        .PersonNameSuffix = StringUtil.GetLeft(objRow("Suffix"), 3).Trim()

                        'Assign value for Description
                        Dim strTempName As String
                        ' Description uses the same encrypted TIN, truncations and single-space
                        ' joins as the lookup key in DeleteExcelErrorData. A later import of the
                        ' same person then finds this recipient and updates it instead of
                        ' inserting it again.
                        strTempName = strRfin & " " &
                                StringUtil.GetLeft(objRow("rname1"), 40).Trim() & " " &
                                StringUtil.GetLeft((objRow("LastName")), 40).Trim() & " " &
                                StringUtil.GetLeft(objRow("CompanyName"), 40).Trim()
                        strTempName = strTempName.Trim()
                        .Description = strTempName
                    End With

                    ' Insert a record into Businessentity table.
                    Dim parameters(16) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@EntityName2", personCurrVm.EntityName2)
                    parameters(1) = New SQLiteParameter("@EntityType", "P")
                    parameters(2) = New SQLiteParameter("@TaxId", strRfin)
                    parameters(3) = New SQLiteParameter("@PersonNameLast", personCurrVm.PersonNameLast)
                    parameters(4) = New SQLiteParameter("@PersonNameFirst", personCurrVm.PersonNameFirst)
                    parameters(5) = New SQLiteParameter("@PersonNameMiddle", personCurrVm.PersonNameMiddle)
                    parameters(6) = New SQLiteParameter("@PersonNameSuffix", personCurrVm.PersonNameSuffix)
                    parameters(7) = New SQLiteParameter("@AddressStreetLine1", personCurrVm.AddressLine1)
                    parameters(8) = New SQLiteParameter("@AddressStreetLine2", personCurrVm.AddressLine2)
                    parameters(9) = New SQLiteParameter("@AddressCity", personCurrVm.City)
                    parameters(10) = New SQLiteParameter("@AddressStateOrProvince", personCurrVm.StateOrProvince)
                    parameters(11) = New SQLiteParameter("@AddressPostalCode", personCurrVm.PostalCode)
                    parameters(12) = New SQLiteParameter("@AddressCountryCode", personCurrVm.CountryCode)
                    parameters(13) = New SQLiteParameter("@Phone", personCurrVm.Phone.Number)
                    parameters(14) = New SQLiteParameter("@IsSSN", personCurrVm.IsTaxIdSsn)
                    parameters(15) = New SQLiteParameter("@ControlId", String.Empty)
                    dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewImportBusinessRecipient, parameters)
                    ' Runs without parameters after each insert, before the new entity is looked
                    ' up below.
                    dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
                    ' Waits briefly after the insert and the follow-up statement, before the
                    ' lookup for the new id.
                    Thread.Sleep(50)
                    ' Check recipient is created or not. If created, insert corresponding an entry into recipient table. If not return with error message.
                    Dim newlyCratedRecipientId As String = DataAccess.GetNewlyCreatedID(personCurrVm.PersonNameFirst, personCurrVm.PersonNameLast, personCurrVm.EntityName2, strRfin)
                    If Not String.IsNullOrEmpty(newlyCratedRecipientId) Then
                        Dim recipientId As String = newlyCratedRecipientId
                        Dim paramRec(3) As SQLiteParameter
                        paramRec(0) = New SQLiteParameter("@RecipientId", recipientId)
                        paramRec(1) = New SQLiteParameter("@FilerId", FilerId)
                        paramRec(2) = New SQLiteParameter("@Description", personCurrVm.Description)
                        dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.NewRecipient, paramRec)
                    End If

                ElseIf objRow("Error") = "2" Then
                    ' ExistId was set by DeleteExcelErrorData. Names and TaxId are not part of
                    ' this update, so only the address, phone and control id of the stored entity
                    ' change.
                    Dim icurrId As Object = objRow("ExistId")
                    Dim stateCode As String
                    Dim postalCode As String
                    Dim countryCode As String
                    Dim phoneStr As String
                    If StringUtil.GetLeft(objRow("CountryCode"), 2).ToLower = "us" Then
                        stateCode = UCase(StringUtil.GetLeft(objRow("rstate"), 2))
                        postalCode = StringUtil.GetLeft(objRow("rzip"), 10).Trim()
                        countryCode = "US"
                    Else
                        tinCurrName = StringUtil.GetLeft((objRow("Province")), 25).ToLower.Trim()
                        stateCode = GetProvince(StringUtil.GetLeft(objRow("CountryCode"), 2).ToUpper, provinceTitleCase.ToTitleCase(tinCurrName))
                        postalCode = UCase(StringUtil.GetLeft(objRow("PostalCode"), 15)).Trim()
                        countryCode = StringUtil.GetLeft(objRow("CountryCode"), 2).Trim.ToUpper
                    End If
                    phoneStr = StringUtil.GetLeft(objRow("rphone"), 20).Trim()
                    If (countryCode = "US" OrElse countryCode = "CA") AndAlso phoneStr.Length > 0 Then
                        phoneStr = StringUtil.NorthAmericaPhoneNumber(phoneStr)
                    End If
                    Dim args(9) As SQLiteParameter
                    args(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(objRow("raddress1"), 40).Trim())
                    args(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(objRow("raddress2"), 40).Trim())
                    args(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(objRow("rcity"), 40).Trim())
                    args(3) = New SQLiteParameter("@AddressStateOrProvince", stateCode)
                    args(4) = New SQLiteParameter("@AddressCountryCode", UCase(StringUtil.GetLeft(objRow("CountryCode"), 2)).Trim())
                    args(5) = New SQLiteParameter("@AddressPostalCode", postalCode)
                    args(6) = New SQLiteParameter("@Phone", phoneStr)
                    args(7) = New SQLiteParameter("@Id", icurrId)
                    args(8) = New SQLiteParameter("@ControlId", String.Empty)
                    dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, args)
                End If
                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Save Recipient Records")
            errors("Save Recipient Records") = ex.Message
        End Try

        ' Returns Nothing rather than an empty dictionary on success, so callers must test for
        ' Nothing before reading entries.
        If errors.Count > 0 Then
            Return errors
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Enters data into the system using all previously established methods and the free words first methodology.
    ''' The data will all be moved to the database and the displayable data tables will reference that information only.
    ''' </summary>
    Public Overrides Sub PrepareData()
        ' The id is taken from CurrFilerVm here, while the other steps use FilerId. A non-empty
        ' result is shown to the user and is not passed back to the caller.
        Dim errorMessage = PrepareDataWithName2(DtImportedExcel, CurrFilerVm.Id)
        If errorMessage <> String.Empty Then
            MsgBox(errorMessage, MsgBoxStyle.OkOnly, "1099-S Import")
        End If

    End Sub

    ''' <summary>
    ''' Writes one 1099-S record per row that has a recipient id. A row whose id is zero instead has
    ''' its newly created entity removed through RollBackBusinessEntity.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            ' Update into 1099S Form
            For Each dr In DtImportedExcel.Rows
                ' Assign Recipient Id (Error Field Contains Recipient Id)
                Dim recipientId As Integer = CInt(Trim(dr("Error").ToString()))

                ' A zero id means no recipient is linked to this row. The business entity Modify
                ' inserted for it is removed so no unattached entity is left behind.
                If recipientId = Nothing OrElse recipientId = 0 Then
                    RollBackBusinessEntity(dr)
                Else
                    ' Get Maximum Transaction
                    Dim maxTransaction As String = DataAccess.GetMaxTransaction("IrsFormData1099S",
                                                                            recipientId)
                    ' Each recipient's forms are numbered one after another: no earlier form gives
                    ' 1, and a stored maximum of "3" gives 4. The number is stored as @ClientId.
                    If String.IsNullOrWhiteSpace(maxTransaction) Then
                        maxTransaction = 1
                    Else
                        maxTransaction = Integer.Parse(maxTransaction) + 1
                    End If

                    ' Insert Into 1099S
                    Dim args(25) As SQLiteParameter
                    args(1) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(dr("raccountno"), 20).Trim.ToUpper)
                    args(2) = New SQLiteParameter("@ClosingDate", GetDateTimeStr(dr("f1_date").ToString()))
                    args(3) = New SQLiteParameter("@AmtGrossProceeds", CheckImportAmt(StringUtil.GetLeft(dr("f2a"), 16)))
                    args(4) = New SQLiteParameter("@Description1", StringUtil.GetLeft(dr("f3_Line1"), 36).Trim())
                    args(5) = New SQLiteParameter("@Description2", StringUtil.GetLeft(dr("f3_Line2"), 36).Trim())
                    args(6) = New SQLiteParameter("@Description3", StringUtil.GetLeft(dr("f3_Line3"), 36).Trim())
                    ' An empty checkbox cell is saved as "False". Any other value is uppercased
                    ' and cut to five characters, so "true" is saved as "TRUE".
                    args(7) = New SQLiteParameter("@IsServices", StringUtil.GetLeft(If(UCase(dr("f6_bit").ToString) = "", "False", UCase(dr("f6_bit").ToString)), 5))
                    args(8) = New SQLiteParameter("@IsForeigner", StringUtil.GetLeft(If(UCase(dr("f7_bit").ToString) = "", "False", UCase(dr("f7_bit").ToString)), 5))
                    args(9) = New SQLiteParameter("@AmtRealEstateTax", CheckImportAmt(StringUtil.GetLeft(dr("f4"), 16)))
                    args(10) = New SQLiteParameter("@IsEFile", 0)
                    args(11) = New SQLiteParameter("@IsCorrected", 0)
                    args(12) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    args(13) = New SQLiteParameter("@IsFinished", 1)
                    args(14) = New SQLiteParameter("@ClientId", maxTransaction)
                    args(15) = New SQLiteParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                    args(16) = New SQLiteParameter("@IsVoid", 0)
                    args(17) = New SQLiteParameter("@IsPrinted", 0)
                    args(18) = New SQLiteParameter("@FilerId", FilerId)
                    args(19) = New SQLiteParameter("@AmtCashProceeds", CheckImportAmt(StringUtil.GetLeft(dr("f2b"), 16)))
                    args(20) = New SQLiteParameter("@AmtDigitalProceeds", CheckImportAmt(StringUtil.GetLeft(dr("f2c"), 16)))
                    args(21) = New SQLiteParameter("@DigitalAssetCode", StringUtil.GetLeft(dr("f8a"), 9))
                    args(22) = New SQLiteParameter("@DigitalAssetName", StringUtil.GetLeft(dr("f8b"), 36).Trim())
                    args(23) = New SQLiteParameter("@DigitalAssetNumber", CheckImportAmt(StringUtil.GetLeft(dr("f8c"), 34)))
                    args(24) = New SQLiteParameter("@DigitalAssetDate", GetDateTimeStr(dr("f8d_date").ToString()))
                    dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.CreateForm1099S, args)
                    MyMsg.FlushMemory()
                End If
            Next
            ' Runs once after all inserts, not per row, so it applies to every 1099-S record
            ' written in this pass.
            dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.UpdateBoolean1099S, Nothing)

            ' Delete The Error Records From The Datatable
            For intCount = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                ' Rows with recipient id 0 were rolled back above and are removed, so the table
                ' ends with only the rows that were saved. A non-numeric Error value throws here
                ' and ends in the Catch.
                If CDbl(DtImportedExcel.Rows(intCount).Item("Error").ToString()) = 0 Then
                    DtImportedExcel.Rows.RemoveAt(intCount)
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Save Tax Data")
        End Try
        ' Always returns Nothing. Failures are reported only through the message box, and rows
        ' after a failing one are not processed.
        Return Nothing
    End Function

    ' validates data from drImportedExcel data row
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        ' Builds throwaway recipient and form view models from one row only so that Validator1099S
        ' can check them. Nothing here is saved to the database.
        Dim curRecip = New RecipientVm(_CurrMdiHostVm, CurrFilerVm, 0)
        Dim stateCode As String
        Dim provinceTitleCase As TextInfo = New CultureInfo("en-US", False).TextInfo
        curRecip.TaxId = drImportedExcel("rfin").ToString().Trim()
        curRecip.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        curRecip.PersonNameMiddle = drImportedExcel("MiddleName").ToString().Trim()
        curRecip.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        curRecip.PersonNameSuffix = drImportedExcel("Suffix").ToString().Trim()
        curRecip.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        curRecip.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        curRecip.City = drImportedExcel("rcity").ToString().Trim()
        curRecip.CountryCode = drImportedExcel("CountryCode").ToString().Trim()
        curRecip.EntityName2 = drImportedExcel("CompanyName").ToString().Trim()
        curRecip.Phone.Number = drImportedExcel("rphone").ToString()
        ' Matches the country handling used when saving: US rows are checked with rstate and rzip,
        ' all others with the title-cased Province and PostalCode.
        If UCase(curRecip.CountryCode) = "US" Then
            curRecip.StateOrProvince = drImportedExcel("rstate").ToString().ToUpper().Trim()
            curRecip.PostalCode = drImportedExcel("rzip").ToString().Trim()
        Else
            stateCode = drImportedExcel("Province").ToString().ToLower().Trim()
            curRecip.StateOrProvince = provinceTitleCase.ToTitleCase(stateCode)
            curRecip.PostalCode = drImportedExcel("PostalCode").ToString().Trim()
        End If
        Dim f1099 As New IrsForm1099Svm(curRecip)
        f1099.CurrFilerId = FilerId
        ' The field lengths used here apply only to what the validator sees. UpdateTaxForm cuts
        ' the same cells to its own lengths when it saves them.
        f1099.AccountNumber = StringUtil.GetLeft(drImportedExcel("raccountno").ToString(), 22).ToUpper.Trim()
        f1099.ClosingDate = GetDateTimeStr(drImportedExcel("f1_date").ToString())
        f1099.AmtGrossProceeds = StringUtil.GetLeft(drImportedExcel("f2a").ToString(), 16)
        f1099.AmtCashProceeds = StringUtil.GetLeft(drImportedExcel("f2b").ToString(), 16)
        f1099.AmtDigitalProceeds = StringUtil.GetLeft(drImportedExcel("f2c").ToString(), 16)
        f1099.Description1 = StringUtil.GetLeft(drImportedExcel("f3_Line1").ToString(), 37).Trim()
        f1099.Description2 = StringUtil.GetLeft(drImportedExcel("f3_Line2").ToString(), 37).Trim()
        f1099.Description3 = StringUtil.GetLeft(drImportedExcel("f3_Line3").ToString(), 37).Trim()
        f1099.AmtRealEstateTax = StringUtil.GetLeft(drImportedExcel("f4").ToString(), 16)
        f1099.IsServices = drImportedExcel("f6_bit").ToString().ToUpper()
        f1099.IsForeigner = drImportedExcel("f7_bit").ToString().ToUpper()
        f1099.DigitalAssetCode = StringUtil.GetLeft(drImportedExcel("f8a").ToString(), 10)
        f1099.DigitalAssetName = StringUtil.GetLeft(drImportedExcel("f8b").ToString(), 36)
        f1099.DigitalAssetNumber = StringUtil.GetLeft(drImportedExcel("f8c").ToString(), 45)
        f1099.DigitalAssetDate = GetDateTimeStr(drImportedExcel("f8d_date").ToString())
        ' A value with a leading dot gets a zero in front, so ".5" is validated as "0.5".
        If Not String.IsNullOrEmpty(f1099.DigitalAssetNumber) AndAlso f1099.DigitalAssetNumber.First() = "." Then
            f1099.DigitalAssetNumber = "0" & f1099.DigitalAssetNumber
        End If

        MyMsg.FlushMemory()

        Dim validator As New Validator1099S

        ' Returns the validator's result, whose key format ValidateExcelData relies on: rule text,
        ' then "|", then comma-separated column names.
        Return validator.ValidImport(f1099)
    End Function

    ''' <summary>
    ''' Removes the business entity and recipient matching the row's encrypted trimmed TIN, first
    ''' name, last name and company name. These are the values Modify used to insert the entity.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String
        Dim strRfin As Object = DataEncryption.Encrypt(drImport("rfin").ToString().Trim())
        Dim strFirstname As String = drImport("rname1").ToString().Trim()
        Dim strLastname As String = drImport("LastName").ToString().Trim()
        Dim strName2 As String = drImport("CompanyName").ToString().Trim()
        ' roll back the changes done in businessentity and recipient
        Dim args(4) As SQLiteParameter
        args(0) = New SQLiteParameter("@TaxId", strRfin)
        args(1) = New SQLiteParameter("@FirstName", strFirstname)
        args(2) = New SQLiteParameter("@LastName", strLastname)
        args(3) = New SQLiteParameter("@name2", strName2)
        dbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, args)
        ' Always returns Nothing. Any database error propagates to UpdateTaxForm's Catch.
        Return Nothing
    End Function
#End Region 'Methods
End Class
