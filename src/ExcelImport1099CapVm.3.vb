' Imports 1099-CAP rows from an Excel workbook into the SQLite database for the current filer.
' GetExcelData loads the sheet into DtImportedExcel. ValidateExcelData normalises and checks each
' row, writing error text into its Error column. GetImportErrorData and SaveToErrorExcel copy
' failing rows out through DtError. DeleteExcelErrorData then drops them and marks each surviving
' row "1" for a new recipient or "2" for a known one. Modify or Update saves recipients and
' replaces Error with the recipient Id, and PrepareData does the same lookup alone. UpdateTaxForm
' reads that Id back, so Error carries state from one step to the next and the steps must run in
' that order.
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO

Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

''' <summary>
''' Every method works on the shared tables DtImportedExcel and DtError rather than passing data
''' through parameters, so the ByRef table arguments are mostly left untouched.
''' </summary>
Public Class ExcelImport1099CapVm
    Inherits BaseExcelImport

    Public Shared Property Message As String

    ''' <summary>
    ''' Its backing field, _CurrMdiHostVm, is what each RecipientVm built in this class receives.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

    ''' <summary>
    ''' "1099CAP" serves three purposes: it is the worksheet read, it is the template name shown in
    ''' the error message, and it is the value written into each row's FileType column.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Added to the caller's record count to get the number of sheet rows to read, and it bounds
    ''' the rows removed in RemoveImportInstructionRows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    ''' <summary>
    ''' Passed to ReadExcelFile as the number of sheet columns to read for each row.
    ''' </summary>
    Protected Property TotalColumns As Integer

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)

        NameOfExcelWorksheet = "1099CAP"
        CountOfInstructionRows = 2
        TotalColumns = 22

    End Sub

    Protected Overrides Sub SetSettings()

    End Sub

#Region "1. Validating Excel Data"

    ''' <summary>
    ''' Returns the code upper-cased when lkupCountries holds a row with that exact Code, and "UN"
    ''' otherwise.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String
        Dim countryName As String

        Try
            ' When nothing matches, FirstOrDefault yields Nothing and ToString throws, so an
            ' unknown code reaches the catch and also returns "UN". An input of "ca" is matched
            ' against Code as typed, before upper-casing.
            countryName =
            (From form In Context.lkupCountries
             Where form.Code = countryCode
             Select form.Name).FirstOrDefault.ToString

            If countryName IsNot Nothing Then
                Return countryCode.ToUpper
            Else
                Return "UN"
            End If
        Catch ex As Exception
            Return "UN"
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a message for the user when the file cannot be
    ''' opened, has the wrong template year, or does not match the worksheet layout. On success,
    ''' excelDataTable receives the cleaned rows.
    ''' </summary>
    Public Overrides Function GetExcelData(
ByVal excelFileLocation As String,
ByVal countOfRecords As Integer,
ByRef excelDataTable As DataTable
) As String
        Dim filePath As String = String.Empty

        Try
            ' The import always works on a fixed copy named excel.xlsx in the temp folder, so any
            ' earlier copy is deleted before the new one is written.
            If File.Exists(BaseVm.TempFolderPath + "excel.xlsx") Then
                File.Delete(BaseVm.TempFolderPath + "excel.xlsx")
            End If

            FileCopy(excelFileLocation, BaseVm.TempFolderPath + "excel.xlsx") ' Copy the file so we don't lock the original
            filePath = BaseVm.TempFolderPath + "excel.xlsx"

            Dim excelDoc As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument

            Try
                '' Open the temporary file as read-only.
                excelDoc = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(filePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' The template's tax year is carried in the package Title property. A file with no
            ' Title, or one whose Title does not contain SoftwareTaxYear, is rejected. The
            ' document is closed before ReadExcelFile reopens the same path.
            Dim objTitle As String = excelDoc.PackageProperties.Title
            If objTitle IsNot Nothing Then
                excelDoc.Close()

                If objTitle.ToString.Contains(BaseVm.SoftwareTaxYear) Then
                    ' For example, 100 records plus 2 instruction rows gives 102 sheet rows to
                    ' read.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        ' Cleared first so that rows from an earlier import do not mix with this
                        ' one.
                        DtImportedExcel.Clear()
                        ReadExcelFile(filePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' An empty result means the named sheet held no readable rows.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If

                    ' remove instruction rows from DtImportedExcel
                    RemoveImportInstructionRows()

                    ' Create DtImportedExcel datatable fields
                    CreateImportDataTableFields()

                    ' Create DtError datatable fields
                    CreateImportDataErrors()

                    ' The later steps treat this returned table as the data to show the user;
                    ' DtImportedExcel stays the working copy for validation and saving.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)

                Else
                    Return "Please get tax year " & BaseVm.SoftwareTaxYear &
                           " Excel template and try again."

                End If
            Else
                excelDoc.Close()
                Return "Please get tax year " & BaseVm.SoftwareTaxYear &
                       " Excel template and try again."
            End If

        Catch ex As Exception
            ' FileSystem.Kill occasionally fails
            Try
                ' Any other failure deletes the temp copy, shows the message, and still falls
                ' through to return an empty string.
                FileSystem.Kill(filePath)
            Catch killEx As Exception
            End Try

            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
        Finally
            LanraNix.Utilities.MyMsg.FlushMemory()
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns a message when there are too few rows; any failure while removing rows is swallowed
    ''' and an empty string is returned.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            ' Rows are removed from the highest index down so that earlier indexes stay valid.
            ' With CountOfInstructionRows = 2 the loop runs from 0 to 0, so only row 0 is removed.
            For iCtr As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(iCtr)
            Next
        Catch ex As Exception

        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' The check on the Error column makes this safe to call on every import, because the ten extra
    ''' columns are added only once per table.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only integer column; the flag columns hold 0 or 1 as strings.
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Gives DtError the column layout that GetImportErrorData fills and SaveToErrorExcel reads,
    ''' again only if no Error column exists yet.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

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
    ''' Deletes this filer's stored rows through the Delete1099CapByFiler query, keyed on
    ''' CurrFilerVm.Id. Any database error is rethrown to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            Dim oConn(2) As SQLiteParameter
            oConn(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Delete1099CapByFiler, oConn)

        Catch exception As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Modifies the DataSet which is composed of the Excel Sheet data and
    ''' identifies invalid data.
    ''' </summary>
    ''' <returns>Status Message</returns>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' currRowCtr is declared outside the Try so that the catch knows which row failed.
        Dim currRowCtr As Integer = 0
        Try
            Dim addressValue As String
            Dim zipvalue As String
            Dim rowCount As Integer
            rowCount = DtImportedExcel.Rows.Count - 1

            For currRowCtr = 0 To rowCount
                ' The builder is reset for each row. A row's Error becomes "Error |" followed by
                ' one "message|" for each error, and stays empty when no error is found.
                StrErrorResult.Clear()

                StrErrorResult.Append("Error |")

                ' Ensure a Country Code was specified
                If DtImportedExcel.Rows(currRowCtr)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(currRowCtr)("COUNTRYCODE") = "US"
                Else
                    ' A blank code becomes "US". Any other code becomes its upper-case form when
                    ' lkupCountries knows it, or "UN" when it does not.
                    DtImportedExcel.Rows(currRowCtr)("COUNTRYCODE") = Me.GetCountry(DtImportedExcel.Rows(currRowCtr)("COUNTRYCODE").ToString())
                End If

                ' STATE is stored upper-cased before validation, so a value such as "ny" is
                ' checked and saved as "NY".
                addressValue = DtImportedExcel.Rows(currRowCtr)("STATE").ToString.ToUpper
                DtImportedExcel.Rows(currRowCtr)("STATE") = addressValue
                ' ACCOUNT_NO is upper-cased and reduced by StringUtil.AlphaNumericOnly before
                ' validation.
                zipvalue = DtImportedExcel.Rows(currRowCtr)("ACCOUNT_NO").ToString.ToUpper
                DtImportedExcel.Rows(currRowCtr)("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(zipvalue)

                ' Validate all fields in the current row and update Error field with
                ' possible errors.
                Dim currValidationErrors As Dictionary(Of String, String)
                ' ValidateFields returns one entry per failed check. The key's text after the
                ' first "|" lists the affected columns, separated by commas.
                currValidationErrors = ValidateFields(DtImportedExcel.Rows(currRowCtr))

                For Each currError As KeyValuePair(Of String, String) In currValidationErrors
                    ' For example, the key "x|TIN,NAME2" yields the columns TIN and NAME2. Because
                    ' each listed column found in the table appends the message again, the same
                    ' message can appear twice in Error.
                    For Each currColumn As String In currError.Key.Split(CChar("|"))(1).Split(","c)
                        If DtImportedExcel.Columns.Contains(currColumn) Then
                            StrValidationResult = currError.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            ' The whole accumulated string is rewritten on each append, so Error
                            ' ends up holding every message found for the row.
                            DtImportedExcel.Rows(currRowCtr)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, last name or NAME2, and no validation error, is
                ' treated as an empty sheet line. It is tagged "Blank" here and removed below.
                If DtImportedExcel.Rows(currRowCtr)("FIRSTNAME").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(currRowCtr)("LASTNAME").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(currRowCtr)("NAME2").ToString = String.Empty _
                    AndAlso DtImportedExcel.Rows(currRowCtr)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(currRowCtr)("Error") = "Blank"
                    DtImportedExcel.Rows(currRowCtr)("TIN") = "Blank"
                    DtImportedExcel.Rows(currRowCtr)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(currRowCtr)("NAME2") = "Name_Missing"
                End If
                LanraNix.Utilities.MyMsg.FlushMemory()
            Next

            ' The loop runs backwards so that removing a row does not shift the rows still to be
            ' checked.
            For currRowCtr = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(currRowCtr)("Error").ToString = "Blank" Then DtImportedExcel.Rows.RemoveAt(currRowCtr)
            Next

            ' Every kept row gets default flags, the software tax year, ClientId "1", the filer's
            ' Id and the FileType. Modify and Update later select rows by ClientId "1".
            For currRowCtr = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(currRowCtr)("IsVoid") = 0
                DtImportedExcel.Rows(currRowCtr)("IsCorrected") = 0
                DtImportedExcel.Rows(currRowCtr)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(currRowCtr)("IsPrinted") = 0
                DtImportedExcel.Rows(currRowCtr)("ClientId") = "1"
                DtImportedExcel.Rows(currRowCtr)("IsEfile") = 0
                DtImportedExcel.Rows(currRowCtr)("IsFinished") = 1
                DtImportedExcel.Rows(currRowCtr)("FilerId") = FilerId
                DtImportedExcel.Rows(currRowCtr)("FileType") = NameOfExcelWorksheet
            Next

            ' Sort
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            LanraNix.Utilities.MyMsg.FlushMemory()
        Catch eX As Exception
            MsgBox(eX.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = currRowCtr To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & eX.Message & "|"
                End If
            Next
            ' The message is returned after the unvalidated rows have been tagged, so callers can
            ' tell that validation failed.
            Return eX.Message
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' DtError is rebuilt from scratch. Only rows whose Error text begins with "Error", which is
    ''' the prefix ValidateExcelData writes, are copied into it.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim ErrorString As String
            Dim currDataRow As DataRow

            For currRowCtr As Integer = 0 To DtImportedExcel.Rows.Count - 1
                ErrorString = DtImportedExcel.Rows(currRowCtr)("Error").ToString
                If ErrorString.Length > 0 AndAlso ErrorString.Substring(0, 5) = "Error" Then
                    currDataRow = DtError.NewRow
                    currDataRow("FilerId") = DtImportedExcel.Rows(currRowCtr)("FilerId")
                    currDataRow("TIN") = DtImportedExcel.Rows(currRowCtr)("TIN").ToString
                    currDataRow("FIRSTNAME") = DtImportedExcel.Rows(currRowCtr)("FIRSTNAME").ToString
                    currDataRow("NAME2") = DtImportedExcel.Rows(currRowCtr)("NAME2").ToString
                    currDataRow("LASTNAME") = DtImportedExcel.Rows(currRowCtr)("LASTNAME").ToString
                    currDataRow("ADDRESS1") = DtImportedExcel.Rows(currRowCtr)("ADDRESS1").ToString
                    currDataRow("ADDRESS2") = DtImportedExcel.Rows(currRowCtr)("ADDRESS2").ToString
                    currDataRow("CITY") = DtImportedExcel.Rows(currRowCtr)("CITY").ToString
                    ' US rows report STATE and ZIP; rows for any other country report PROVINCE and
                    ' POSTALCODE in the same two columns.
                    If DtImportedExcel.Rows(currRowCtr)("COUNTRYCODE").ToString = "US" Then
                        currDataRow("STATE") = DtImportedExcel.Rows(currRowCtr)("STATE").ToString
                        currDataRow("ZIP") = DtImportedExcel.Rows(currRowCtr)("ZIP").ToString
                    Else
                        currDataRow("STATE") = DtImportedExcel.Rows(currRowCtr)("PROVINCE").ToString
                        currDataRow("ZIP") = DtImportedExcel.Rows(currRowCtr)("POSTALCODE").ToString
                    End If
                    currDataRow("FileType") = DtImportedExcel.Rows(currRowCtr)("FileType").ToString
                    currDataRow("Error") = DtImportedExcel.Rows(currRowCtr)("Error").ToString

                    DtError.Rows.Add(currDataRow)
                End If
            Next

            excelErrorTable = DtError
            LanraNix.Utilities.MyMsg.FlushMemory()
        Catch eX As Exception
            MsgBox(eX.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' Drops every row that still has any Error text, so only rows that passed validation remain.
    ''' It then records for each remaining row whether its recipient already exists.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim currTIN As String
        Dim currFirstName As String
        Dim currLastName As String
        Dim currCompanyName As String
        For currRowCtr As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(currRowCtr)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(currRowCtr)
            End If
        Next

        ' Initialize Error field if blank to distinguish between valid and invalid RecipientIds
        For currRowCtr As Integer = 0 To DtImportedExcel.Rows.Count - 1
            ' "1" marks a row whose recipient was not found. The loop below changes it to "2" when
            ' a recipient exists, and Modify and Update act only on rows still marked "1".
            DtImportedExcel.Rows(currRowCtr)("Error") = "1"
        Next

        Try
            For currRowCtr As Integer = 0 To DtImportedExcel.Rows.Count - 1
                currTIN = DtImportedExcel.Rows(currRowCtr)("TIN").ToString
                currFirstName = DtImportedExcel.Rows(currRowCtr)("FIRSTNAME").ToString
                currLastName = DtImportedExcel.Rows(currRowCtr)("LASTNAME").ToString
                currCompanyName = DtImportedExcel.Rows(currRowCtr)("NAME2").ToString
                ' The lookup key is the tax Id, first name, last name and NAME2 joined by spaces
                ' and trimmed. For example, TIN "T", first "Ann", last "Lee" and a blank NAME2
                ' give "T Ann Lee". Modify, Update and PrepareData build the same key for the same
                ' query.
                Dim currFullName As String = currTIN + " " + currFirstName + " " + currLastName + " " + currCompanyName
                currFullName = currFullName.Trim()
                Dim currParams(2) As SQLiteParameter
                currParams(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(currRowCtr)("FilerId").ToString)
                currParams(1) = New SQLiteParameter("@Number", currFullName)
                Dim currDs As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, currParams)
                Dim dt As DataTable = currDs.Tables(0)

                If dt.Rows.Count > 0 Then
                    ' A match on FilerId and the key means this recipient is already stored for
                    ' the filer.
                    DtImportedExcel.Rows(currRowCtr)("Error") = "2"
                End If
            Next
        Catch eX As Exception
            MsgBox(eX.Message)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Replaces the filer's stored error records with the current contents of DtError.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' Existing ErrorExcel records are removed by Me.FilerId and saved before any new record is
        ' added.
        Context.ErrorExcels.RemoveRange(Context.ErrorExcels.Where(Function(x) x.FilerId = Me.FilerId))
        Context.SaveChanges()

        Try
            Dim excelRowCount As Integer = DtError.Rows.Count - 1
            Dim recordCountPerFiler As Integer = 0
            Dim errorExcel As ErrorExcel

            ' DtError is walked from its last row to its first, so RecordCountPerFiler 1 goes to
            ' the last error row. For example, three rows are numbered 3, 2 and 1 in table order.
            For currRowCtr As Integer = excelRowCount To 0 Step -1
                recordCountPerFiler += 1
                errorExcel = New ErrorExcel
                errorExcel.FilerId = CurrFilerVm.Id
                errorExcel.RecordCountPerFiler = recordCountPerFiler
                errorExcel.TaxId = DtError.Rows(currRowCtr)("TIN").ToString
                errorExcel.FirstName = DtError.Rows(currRowCtr)("FIRSTNAME").ToString
                errorExcel.LastName = DtError.Rows(currRowCtr)("LASTNAME").ToString
                errorExcel.CompanyName = DtError.Rows(currRowCtr)("NAME2").ToString
                errorExcel.Address1 = DtError.Rows(currRowCtr)("ADDRESS1").ToString
                errorExcel.Address2 = DtError.Rows(currRowCtr)("ADDRESS2").ToString
                errorExcel.City = DtError.Rows(currRowCtr)("CITY").ToString
                errorExcel.State = DtError.Rows(currRowCtr)("STATE").ToString
                errorExcel.Zip = DtError.Rows(currRowCtr)("ZIP").ToString
                errorExcel.FileType = DtError.Rows(currRowCtr)("FileType").ToString
                errorExcel.ValidationError = DtError.Rows(currRowCtr)("Error").ToString
                ' Each record is added and saved through its own short-lived container, so a
                ' failure stops the loop but keeps the records already saved.
                Using errorContext = New TaxSoftwareDBModelContainer
                    errorContext.ErrorExcels.Add(errorExcel)
                    If errorContext.ChangeTracker.HasChanges Then errorContext.SaveChanges()
                End Using
            Next

            LanraNix.Utilities.MyMsg.FlushMemory()

            ' DtError is disposed after the records are written, so later calls work on a disposed
            ' table.
            DtError.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Saves a recipient for each row still marked "1" and writes that recipient's Id into the
    ''' row's Error column for UpdateTaxForm. The method returns the validation result of the last
    ''' RecipientVm.Update that ran, or Nothing if that result was empty.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)
        Dim province As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        Dim fullName As String
        Dim currCount As Integer

        Try
            currCount = 0

            For Each currExcelDataRow In DtImportedExcel.Rows
                ' ValidateExcelData sets ClientId to "1" on every kept row, so in practice the
                ' Error flag "1" alone decides which rows are processed.
                If currExcelDataRow("Error") = "1" AndAlso currExcelDataRow("ClientId") = "1" Then
                    ' The tax Id is cut to 11 characters. The same value goes into the lookup key
                    ' and, once encrypted, into the entity search.
                    Dim businessEntityTaxId = StringUtil.GetLeft(currExcelDataRow("TIN"), 11).Trim
                    ' Id 0 makes this a new recipient unless a lookup below assigns an existing
                    ' Id.
                    Dim currRecipientVM As New RecipientVm(Me._CurrMdiHostVm, Me.CurrFilerVm, 0)
                    With currRecipientVM
                        'Entity
                        .EntityName2 = StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(currExcelDataRow("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(currExcelDataRow("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(currExcelDataRow("CITY"), 40).Trim
                        ' Only the first two characters of the country code are kept. The US test
                        ' ignores case, so "us" and "US" both take the state and ZIP branch.
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(currExcelDataRow("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(currExcelDataRow("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(currExcelDataRow("STATE"), 2)).Trim()
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currExcelDataRow("ZIP"), 10).Trim
                        Else
                            ' Non-US provinces are lower-cased, then title-cased (for example
                            ' "BRITISH COLUMBIA" becomes "British Columbia"), and then mapped by
                            ' GetProvince using the country code.
                            province = StringUtil.GetLeft(currExcelDataRow("Province"), 25).ToLower().Trim()
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(currExcelDataRow("CountryCode"), 2).ToUpper(), ti.ToTitleCase(province))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currExcelDataRow("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(currExcelDataRow("PHONE"), 15).Trim

                        'Recipient
                        .TaxId = StringUtil.GetLeft(currExcelDataRow("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(currExcelDataRow("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(currExcelDataRow("SUFFIX"), 3).Trim

                        ' Description holds the same space-joined key that
                        ' GetRecipientIdByFilerAndNo searches on, which is what lets a later
                        ' import find this recipient again.
                        fullName = businessEntityTaxId + " " + StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim
                        .Description = fullName.Trim
                    End With

                    fullName = businessEntityTaxId + " " + StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim
                    fullName = fullName.Trim

                    Dim currParams(2) As SQLiteParameter
                    currParams(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    currParams(1) = New SQLiteParameter("@Number", fullName)

                    ' Column 0 of the result is the recipient Id and column 1 is its business
                    ' entity Id.
                    Dim currDs As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, currParams)
                    Dim dt As DataTable = currDs.Tables(0)

                    If dt.Rows.Count > 0 Then
                        ' From here on, Error holds a recipient Id instead of a flag.
                        DtImportedExcel(currCount)("Error") = dt.Rows(0)(0)
                        ' Found Recipient
                        currRecipientVM.Id = dt.Rows(0)(0)
                        currRecipientVM.BusinessEntityId = dt.Rows(0)(1)
                        returnValue = currRecipientVM.Update
                        dt.Dispose()
                    Else
                        'Recipient entry not found, create new Recipient and update
                        Dim cmdParams(5) As SQLiteParameter
                        ' The tax Id is passed encrypted, so the entity search compares encrypted
                        ' values.
                        cmdParams(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(businessEntityTaxId))
                        cmdParams(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim())
                        cmdParams(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim())
                        cmdParams(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim())
                        cmdParams(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim recipientDS As DataSet
                        ' A blank NAME2 selects the query that leaves NAME2 out of the match.
                        If String.IsNullOrEmpty(StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim) Then
                            recipientDS = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, cmdParams)
                        Else
                            recipientDS = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, cmdParams)
                        End If
                        ' If no entity matches, currRecipientVM keeps the Id it was
                        ' constructed with, and Error keeps "1", or "0" if the recipient
                        ' cannot be saved, which UpdateTaxForm skips.
                        If recipientDS.Tables(0).Rows.Count > 0 Then
                            Dim currParam(2) As SQLiteParameter
                            currParam(0) = New SQLiteParameter("@RecipientEntityId", recipientDS.Tables(0).Rows(0)(0))
                            currParam(1) = New SQLiteParameter("@FullName", fullName)
                            ' UpdateRecipient is given the entity Id and the full-name key, and
                            ' column 0 of its result is taken as the recipient Id.
                            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, currParam)
                            DtImportedExcel(currCount)("Error") = ds.Tables(0).Rows(0)(0)

                            ' Found Recipient
                            currRecipientVM.Id = ds.Tables(0).Rows(0)(0)
                            currRecipientVM.BusinessEntityId = recipientDS.Tables(0).Rows(0)(0)

                            ' Dispose tables
                            recipientDS.Tables(0).Dispose()
                            ds.Tables(0).Dispose()
                        End If
                        ' The update runs whether or not an entity was found. With no match the
                        ' recipient keeps Id 0.
                        returnValue = currRecipientVM.Update
                        ' "0" tells UpdateTaxForm to skip this row, because no recipient Id exists
                        ' for it.
                        If returnValue.Count > 0 AndAlso currRecipientVM.Id = 0 Then currExcelDataRow("Error") = "0"

                    End If

                    LanraNix.Utilities.MyMsg.FlushMemory()
                End If
                ' currCount tracks the index of currExcelDataRow, so DtImportedExcel(currCount)
                ' refers to the same row.
                currCount += 1
            Next
            Using TSC = New TaxSoftwareDBModelContainer
                TSC.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")

        End Try
        ' An empty dictionary is turned into Nothing, so callers see Nothing when the last update
        ' reported nothing.
        If returnValue.Count > 0 Then
            Return returnValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps and limits as Modify, with the same result in the Error column; only
    ''' the variable names differ.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim returnValue As New Dictionary(Of String, String)
        Dim province As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        Dim fullName As String
        Dim currCount As Integer

        Try
            currCount = 0

            For Each currExcelDataRow In DtImportedExcel.Rows
                ' As in Modify, only rows still marked "1" are saved.
                If currExcelDataRow("Error") = "1" AndAlso currExcelDataRow("ClientId") = "1" Then
                    Dim businessEntityTaxId = StringUtil.GetLeft(currExcelDataRow("TIN"), 11).Trim
                    Dim currRecipientVM As New RecipientVm(Me._CurrMdiHostVm, Me.CurrFilerVm, 0)
                    With currRecipientVM
                        'Entity
                        .EntityName2 = StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(currExcelDataRow("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(currExcelDataRow("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(currExcelDataRow("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(currExcelDataRow("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(currExcelDataRow("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(currExcelDataRow("STATE"), 2)).Trim()
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currExcelDataRow("ZIP"), 10).Trim
                        Else
                            province = StringUtil.GetLeft(currExcelDataRow("Province"), 25).ToLower().Trim()
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(currExcelDataRow("CountryCode"), 2).ToUpper(), ti.ToTitleCase(province))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(currExcelDataRow("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(currExcelDataRow("PHONE"), 15).Trim

                        'Recipient
                        .TaxId = StringUtil.GetLeft(currExcelDataRow("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(currExcelDataRow("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(currExcelDataRow("SUFFIX"), 3).Trim

                        fullName = businessEntityTaxId + " " + StringUtil.GetLeft(currExcelDataRow("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("LASTNAME"), 40).Trim + " " + StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim
                        .Description = fullName.Trim
                    End With

                    Dim currParams(2) As SQLiteParameter
                    currParams(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    currParams(1) = New SQLiteParameter("@Number", fullName)

                    Dim currDs As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, currParams)
                    Dim dt As DataTable = currDs.Tables(0)

                    If dt.Rows.Count > 0 Then
                        ' Error is overwritten with the recipient Id (column 0 of the lookup).
                        DtImportedExcel(currCount)("Error") = currDs.Tables(0).Rows(0)(0)

                        ' Found Recipient
                        currRecipientVM.Id = dt.Rows(0)(0)
                        ' Column 1 of the lookup gives the business entity Id, so Update can
                        ' change an existing recipient instead of adding one.
                        currRecipientVM.BusinessEntityId = dt.Rows(0)(1)
                        returnValue = currRecipientVM.Update
                    Else
                        'Recipient entry not found, create new Recipient and update
                        Dim cmdParams(5) As SQLiteParameter
                        cmdParams(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(businessEntityTaxId))
                        cmdParams(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(currExcelDataRow("FirstName"), 40).Trim())
                        cmdParams(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(currExcelDataRow("LastName"), 40).Trim())
                        cmdParams(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim())
                        cmdParams(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim recipientDS As DataSet
                        ' A blank NAME2 selects the search that leaves NAME2 out of the match.
                        If String.IsNullOrEmpty(StringUtil.GetLeft(currExcelDataRow("NAME2"), 40).Trim) Then
                            recipientDS = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, cmdParams)
                        Else
                            recipientDS = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, cmdParams)
                        End If
                        If recipientDS.Tables(0).Rows.Count > 0 Then
                            Dim currParam(2) As SQLiteParameter
                            currParam(0) = New SQLiteParameter("@RecipientEntityId", recipientDS.Tables(0).Rows(0)(0))
                            currParam(1) = New SQLiteParameter("@FullName", fullName)
                            Dim ds As DataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, currParam)
                            DtImportedExcel(currCount)("Error") = ds.Tables(0).Rows(0)(0)

                            ' Found Recipient
                            currRecipientVM.Id = ds.Tables(0).Rows(0)(0)
                            currRecipientVM.BusinessEntityId = recipientDS.Tables(0).Rows(0)(0)

                            ' Dispose tables
                            recipientDS.Tables(0).Dispose()
                            ds.Tables(0).Dispose()
                        End If
                        returnValue = currRecipientVM.Update
                        ' A failed update for a recipient that never got an Id leaves "0", and
                        ' UpdateTaxForm skips those rows.
                        If returnValue.Count > 0 AndAlso currRecipientVM.Id = 0 Then currExcelDataRow("Error") = "0"
                    End If

                    LanraNix.Utilities.MyMsg.FlushMemory()
                End If
                currCount += 1
            Next
            Using TSC = New TaxSoftwareDBModelContainer
                TSC.SaveChanges()

            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If returnValue.Count > 0 Then
            Return returnValue
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Writes the stored recipient Id into Error for every row whose key matches a recipient of the
    ''' filer. Rows with no match keep whatever Error value they already had.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim currentBusinessEntityTaxId As String
            Dim currentFirstName As String
            Dim currentLastName As String
            Dim currentCompanyName As String
            For currRowCtr As Integer = 0 To DtImportedExcel.Rows.Count - 1
                currentBusinessEntityTaxId = DtImportedExcel(currRowCtr)("TIN").ToString().Trim()
                currentFirstName = DtImportedExcel(currRowCtr)("FIRSTNAME").ToString().Trim()
                currentLastName = DtImportedExcel(currRowCtr)("LASTNAME").ToString().Trim()
                currentCompanyName = DtImportedExcel(currRowCtr)("NAME2").ToString().Trim()
                Dim currFullName As String = currentBusinessEntityTaxId + " " + currentFirstName + " " + currentLastName + " " + currentCompanyName
                currFullName = currFullName.Trim()
                Dim currParams(2) As SQLiteParameter
                currParams(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                currParams(1) = New SQLiteParameter("@Number", currFullName)
                ' The key is built from trimmed column values, without the length limits that
                ' Modify and Update apply.
                Dim dt As DataTable = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, currParams).Tables(0)

                If dt.Rows.Count > 0 Then
                    DtImportedExcel(currRowCtr)("Error") = dt.Rows(0)(0)
                    dt.Dispose()
                End If
            Next

            LanraNix.Utilities.MyMsg.FlushMemory()
        Catch exception As Exception
            MsgBox(exception.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one form row per imported row, through CreateForm1099Cap, for the recipient Id held
    ''' in Error. The method always returns Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each value In DtImportedExcel.Rows
                ' By this point the Error column no longer holds error text: it holds the
                ' recipient Id written by Modify, Update or PrepareData, or "0" for a row
                ' whose recipient could not be saved, which is skipped. CInt throws on
                ' anything non-numeric, and the catch below then skips every remaining row.
                Dim recipientId As Integer = CInt(Trim(value("Error").ToString))
                If recipientId = 0 Then Continue For

                ' retrieve the client id of the recipient's latest form
                Dim clientId As String
                ' Takes the ClientId of the recipient's newest form, where newest means the
                ' highest form Id.
                clientId = (From form In Context.IrsFormData1099Cap
                            Where form.RecipientId = recipientId
                            Order By form.Id Descending
                            Take 1
                            Select formClientId = form.ClientId).FirstOrDefault
                ' A recipient with no forms starts at 1; otherwise the latest ClientId is
                ' incremented, so "3" becomes "4". A ClientId that is not numeric makes
                ' Integer.Parse throw.
                If String.IsNullOrWhiteSpace(clientId) Then
                    clientId = 1
                Else
                    clientId = Integer.Parse(clientId) + 1
                End If

                Dim cmdParams(19) As SQLiteParameter
                cmdParams(0) = New SQLiteParameter("@IsEFIle", 0)
                cmdParams(1) = New SQLiteParameter("@RecipientId", CInt(Trim(value("Error").ToString)))
                ' BOX1 is converted by GetDateTimeStr, the same conversion ValidateFields applied.
                cmdParams(2) = New SQLiteParameter("@ExchangeDate", GetDateTimeStr(value("BOX1").ToString))
                ' BOX2 is cut to 16 characters before CheckImportAmt and BOX3 to 10, as
                ' ValidateFields cuts them, and BOX4 is upper-cased and cut to 10.
                cmdParams(3) = New SQLiteParameter("@AmtAggregate", CheckImportAmt(StringUtil.GetLeft(value("BOX2"), 16)))
                cmdParams(4) = New SQLiteParameter("@NumberOfShares", StringUtil.GetLeft(value("BOX3"), 10).Trim())
                cmdParams(5) = New SQLiteParameter("@StockClass", StringUtil.GetLeft(value("BOX4"), 10).ToUpper().Trim())
                cmdParams(6) = New SQLiteParameter("@Desc1", StringUtil.GetLeft(value("BOX5_1"), 35).Trim())
                cmdParams(7) = New SQLiteParameter("@Desc2", StringUtil.GetLeft(value("BOX5_2"), 30).Trim())
                cmdParams(8) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                cmdParams(9) = New SQLiteParameter("@IsFinished", 1)
                cmdParams(10) = New SQLiteParameter("@ClientId", clientId)
                cmdParams(11) = New SQLiteParameter("@IsVoid", 0)
                cmdParams(12) = New SQLiteParameter("@IsPrinted", 0)
                cmdParams(13) = New SQLiteParameter("@IsCorrected", 0)
                ' The account number, already made alphanumeric during validation, is cut to 20
                ' characters.
                cmdParams(14) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(value("ACCOUNT_NO"), 20).Trim())
                cmdParams(15) = New SQLiteParameter("@FilerId", FilerId)
                ' Each row is inserted as a separate command, so a failure stops the loop and
                ' keeps the forms already inserted.
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Cap, cmdParams)
                LanraNix.Utilities.MyMsg.FlushMemory()
            Next
        Catch exception As Exception
            MsgBox(exception.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try

        Return Nothing
    End Function

#End Region
#Region "Validators"
    ''' <summary>
    ''' Copies a row into a RecipientVm and an IrsForm1099CapVm, with the box values cut to the same
    ''' lengths UpdateTaxForm saves. It then returns Validator1099Cap's errors, where each key's
    ''' text after "|" names the affected columns.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim currRecipient As New RecipientVm(Me._CurrMdiHostVm, Me.CurrFilerVm, 0)
        Dim province As String
        Dim ti As TextInfo = New CultureInfo("en-US", False).TextInfo
        ' Recipient
        With currRecipient
            .TaxId = drImportedExcel("TIN").ToString.Trim
            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString.Trim
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString.Trim
            .PersonNameLast = drImportedExcel("LASTNAME").ToString.Trim
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString.Trim

            ' Entity
            .EntityAddress = New AddressInfo
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString.Trim
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString.Trim
            .EntityAddress.City = drImportedExcel("CITY").ToString.Trim

            'country-code
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim
            ' Unlike the other fields, PHONE is passed through without trimming.
            .Phone.Number = drImportedExcel("PHONE").ToString
            .EntityName2 = drImportedExcel("NAME2").ToString.Trim
        End With

        'address-line
        If UCase(currRecipient.EntityAddress.CountryCode) = "US" Then
            ' COUNTRYCODE has already been normalised by ValidateExcelData, so the US test here
            ' matches the one used when saving.
            currRecipient.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim
            currRecipient.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim
        Else
            ' Non-US provinces are only title-cased here; GetProvince is applied later, when the
            ' recipient is saved.
            province = drImportedExcel("PROVINCE").ToString.ToLower().Trim()
            currRecipient.EntityAddress.StateOrProvince = ti.ToTitleCase(province)
            currRecipient.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim
        End If


        Dim iRs1099CapVm As New IrsForm1099CapVm(currRecipient)

        With iRs1099CapVm
            .ExchangeDate = GetDateTimeStr(drImportedExcel("BOX1").ToString)
        End With
        With iRs1099CapVm
            ' BOX2 is cut to 16 characters but not trimmed, and the amount is validated as text.
            .AmtAggregate = StringUtil.GetLeft(drImportedExcel("BOX2"), 16)
        End With
        With iRs1099CapVm
            .NumberOfShares = StringUtil.GetLeft(drImportedExcel("BOX3"), 10).Trim
        End With
        With iRs1099CapVm
            .StockClass = StringUtil.GetLeft(drImportedExcel("BOX4"), 10).Trim
        End With

        With iRs1099CapVm
            .Description1 = StringUtil.GetLeft(drImportedExcel("BOX5_1"), 35).Trim
        End With
        With iRs1099CapVm
            .Description2 = StringUtil.GetLeft(drImportedExcel("BOX5_2"), 30).Trim
        End With

        LanraNix.Utilities.MyMsg.FlushMemory()
        Dim validator As New Validator1099Cap
        Return validator.ValidImport(iRs1099CapVm)

    End Function

#End Region

End Class
