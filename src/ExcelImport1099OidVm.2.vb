' Imports recipients and 1099-OID form data for the current filer from a spreadsheet into the
' SQLite database, and records the rows that fail validation. GetExcelData copies the workbook to
' the temp folder, accepts it only if its Title property contains the software tax year, reads the
' worksheet into DtImportedExcel and adds bookkeeping columns. ValidateExcelData then normalizes
' cells, writes validation messages into the Error column, drops blank rows and stamps default
' flags. GetImportErrorData and SaveToErrorExcel copy rows whose Error starts with "Error" into
' DtError and the ErrorExcels table, while DeleteExcelErrorData keeps only clean rows and marks
' them "1", or "2" when a recipient with the same number already exists. Modify, Update and
' PrepareData resolve rows to recipients and overwrite Error with the recipient id, which
' UpdateTaxForm reads to insert one form per row, so Error carries validation text, then a status
' code, then an id, and the steps only work in that order.
Imports System.Data.SQLite
Imports System.Globalization
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging


Public Class ExcelImport1099OidVm
    Inherits BaseExcelImport

#Region "Properties"

    ''' <summary>
    ''' Used as the worksheet name handed to ReadExcelFile, inside the wrong-template message, and
    ''' as the FileType stamped on every kept row and copied into error records.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet = "1099OID"
    ''' <summary>
    ''' Added to the requested record count to get the rows to read, so 100 records means reading
    ''' 102 rows; RemoveImportInstructionRows loops from this value minus 2 down to 0, so with 2 it
    ''' removes only the first row read.
    ''' </summary>
    Protected Property CountOfInstructionRows = 2
    ''' <summary>
    ''' Column count passed to ReadExcelFile for the 1099OID template.
    ''' </summary>
    Protected Property TotalColumns As Integer = 36
    Public Shared Property Message As String

    ''' <summary>
    ''' Handed to every RecipientVm this class builds in Modify, Update and ValidateFields.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm

#End Region

#Region "Constructor"

    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

#End Region

#Region "Function"

    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Returns the given code upper-cased when lkupCountries has a row with that Code, and "UN"
    ''' otherwise; the country name the query selects is only used to tell whether a match exists.
    ''' </summary>
    Public Function GetCountry(countryCode As String) As String
        Dim retVal As String

        Try
            Dim strCountryCode = (From form In Context.lkupCountries
                                  Where form.Code = countryCode
                                  Select form.Name).FirstOrDefault

            ' With no match FirstOrDefault gives Nothing and calling ToString on it throws, so an
            ' unknown code reaches the Catch and comes back as "UN", the same as a failed query.
            If strCountryCode.ToString IsNot Nothing Then
                retVal = countryCode.ToUpper
                Return retVal
            Else
                retVal = "UN"
                Return retVal
            End If

        Catch ex As Exception
            retVal = "UN"
            Return retVal
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Copies the chosen workbook to excel.xlsx in TempFolderPath so the user's file is only read,
    ''' checks that it is the current year's template, and loads it into DtImportedExcel; an empty
    ''' return means success and any other return is a message for the user.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String

        Dim bakFilePath          As String = String.Empty
        Dim lastModifiedDateTime As String

        Try

            ' The temp name is fixed, so a copy left by an earlier run is deleted first;
            ' TempFolderPath is joined without a separator, so it must end with one.
            If IO.File.Exists($"{TempFolderPath}excel.xlsx") Then IO.File.Delete($"{TempFolderPath}excel.xlsx")
            FileCopy(excelFileLocation, $"{TempFolderPath}excel.xlsx")
            bakFilePath = $"{TempFolderPath}excel.xlsx"

            Dim document As SpreadsheetDocument

            Try
                ' Opened read-only just to read package properties; a file that is not a valid
                ' Open XML package gets the not-correct-file message.
                document = SpreadsheetDocument.Open(bakFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' Despite the variable name this holds the package Title; a title containing
            ' SoftwareTaxYear marks a template for this year, and a missing or different title
            ' asks the user to get the template.
            lastModifiedDateTime = document.PackageProperties.Title
            document.Close()

            If lastModifiedDateTime IsNot Nothing Then
                If lastModifiedDateTime.ToString.Contains(SoftwareTaxYear) Then
                    ' Rows to read include the instruction rows, e.g. 50 records plus 2 gives 52
                    ' rows.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Clear empties the rows left by an earlier import but keeps the columns,
                        ' which is why the column-adding methods check for an existing Error
                        ' column.
                        DtImportedExcel.Clear()
                        ReadExcelFile(bakFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try


                    ' A sheet that yielded no rows at all is rejected before any row is removed.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    Else
                        ' Order matters: instruction rows go first, then the bookkeeping columns
                        ' are added to DtImportedExcel and the error layout to DtError; the
                        ' strings these three return are not checked here.
                        RemoveImportInstructionRows()
                        CreateImportDataTableFields()
                        CreateImportDataErrors()
                        excelDataTable = DeleteExtraNum(DtImportedExcel)
                    End If

                Else
                    Return "Please get the template and try again."
                End If
            Else
                Return "Please get the template and try again."
            End If

        Catch ex As Exception
            ' On an unexpected failure the temp copy is deleted, and a failure to delete is
            ' ignored so the original message still reaches the user; on the normal path the copy
            ' stays until the next import deletes it.
            Try
                Kill(bakFilePath)
            Catch e As Exception
                ' ignored
            End Try

            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every exit, including the early Returns inside the Try.
            MyMsg.FlushMemory()
        End Try

        Return String.Empty
    End Function


    ''' <summary>
    ''' Returns an error text without touching the table when it is missing or has fewer rows than
    ''' CountOfInstructionRows; GetExcelData ignores that text, so a one-row sheet keeps its only
    ''' row.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return $"Error in {NameOf(RemoveImportInstructionRows)}: The Excel import datatable object is not set or does not have enough rows"
            End If

            ' Removing from the highest index down keeps the lower indexes valid while rows shift
            ' up.
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception
            ' Ignored
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds the columns later steps write into: Error carries status through the whole import, and
    ''' the rest are filled with defaults in ValidateExcelData.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataTableFields)}: The Excel import datatable object is not set"
        End If

        ' Checking for Error makes a second call harmless, since adding a column name that already
        ' exists throws.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
            ' FilerId is the only integer-typed column; the flag columns are strings, so the 0 and
            ' 1 written later are stored as text.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Defines DtError with the columns GetImportErrorData fills and SaveToErrorExcel reads; the
    ''' guard looks at DtImportedExcel although the columns go to DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return $"Error in {NameOf(CreateImportDataErrors)}: The Excel import datatable object is not set"
        End If

        ' Skipped when DtError already has an Error column, so repeated imports do not add
        ' duplicate columns.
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
    End Function

    ''' <summary>
    ''' Removes this filer's stored 1099-OID data with one parameterized query; any failure is
    ''' rethrown unchanged to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try

            ' The array has three slots but only @FilerId is set.
            Dim parameters(2) As SQLiteParameter
            parameters(0) = New SQLiteParameter("@FilerId", FilerId)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Delete1099OidByFiler, parameters)

        Catch ex As Exception
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Normalizes each row in place, runs ValidateFields on it and writes the collected messages to
    ''' Error as "Error |msg|msg|", then drops blank rows and stamps default flags on the rest; rows
    ''' that pass keep an empty Error, which DeleteExcelErrorData relies on to tell clean rows from
    ''' failed ones.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

        Dim rowIndex As Integer = 0
        Try
            Dim rowsCount = DtImportedExcel.Rows.Count - 1
            Dim fieldValue As String
            Dim lowerString As String
            Dim resultError As Dictionary(Of String, String)

            While rowIndex <= rowsCount

                ' StrErrorResult lives on the class, so it is reset for each row before the "Error
                ' |" prefix is added; every message appended below ends with "|".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error" & " |")


                ' A blank country becomes "US"; otherwise GetCountry returns the known code
                ' upper-cased or "UN", so later US checks compare against an upper-case value.
                If DtImportedExcel.Rows(rowIndex).Item("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(rowIndex).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(rowIndex).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(rowIndex).Item("COUNTRYCODE").ToString)
                End If

                fieldValue = DtImportedExcel.Rows(rowIndex).Item("STATE").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex).Item("STATE") = fieldValue


                ' Upper-cased first, then passed through StringUtil.AlphaNumericOnly, so the
                ' validator and the later insert see the same reduced value.
                lowerString = DtImportedExcel.Rows(rowIndex).Item("ACCOUNT_NO").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex).Item("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(lowerString)

                ' FATCA and TIN_2 are upper-cased and passed through ExcelUtil.BooleanCheck;
                ' UpdateTaxForm later maps only "", "0", "FALSE", "1" and "TRUE" to a flag.
                fieldValue = DtImportedExcel.Rows(rowIndex).Item("FATCA").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex).Item("FATCA") = ExcelUtil.BooleanCheck(fieldValue)

                fieldValue = DtImportedExcel.Rows(rowIndex).Item("TIN_2").ToString.ToUpper
                DtImportedExcel.Rows(rowIndex).Item("TIN_2") = ExcelUtil.BooleanCheck(fieldValue)

                ' Each key of the returned dictionary must contain "|" followed by comma-separated
                ' column names; a key without "|" makes the Split index fail and sends the whole
                ' run to the Catch.
                resultError = ValidateFields(DtImportedExcel.Rows(rowIndex))


                For Each kvp As KeyValuePair(Of String, String) In resultError
                    Dim validatedFieldNames As String() = kvp.Key.Split("|")(1).Split(",")
                    For Each validatedFieldName In validatedFieldNames
                        ' A message is appended once per listed name that is a real column, so a
                        ' key listing TIN and ZIP with message M gives "Error |M|M|"; Error is
                        ' rewritten after each append and ends holding the full text.
                        If DtImportedExcel.Columns.Contains(validatedFieldName) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(rowIndex).Item("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first, last or company name and no validation error is treated as
                ' filler and marked Blank; a nameless row that already has errors is kept so it
                ' appears in the error report.
                If DtImportedExcel.Rows(rowIndex)("FIRSTNAME").ToString = String.Empty AndAlso
                DtImportedExcel.Rows(rowIndex)("LASTNAME").ToString = String.Empty AndAlso
                DtImportedExcel.Rows(rowIndex)("NAME2").ToString = String.Empty AndAlso
                DtImportedExcel.Rows(rowIndex)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(rowIndex)("Error") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("TIN") = "Blank"
                    DtImportedExcel.Rows(rowIndex)("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(rowIndex)("NAME2") = "Name_Missing"
                End If

                rowIndex += 1

                MyMsg.FlushMemory()
            End While


            ' Walks backwards so RemoveAt does not shift rows that are still to be checked.
            rowIndex = DtImportedExcel.Rows.Count - 1
            While rowIndex >= 0
                If DtImportedExcel.Rows(rowIndex)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(rowIndex)
                End If
                rowIndex -= 1
            End While

            'Assign filer tax year value.
            rowIndex = 0
            Dim rowsCount2 = DtImportedExcel.Rows.Count - 1
            While rowIndex <= rowsCount2
                ' Written as IsVoid although the column was added as isVoid; DataTable column
                ' lookup by name falls back to a case-insensitive match, so the same column is
                ' set.
                DtImportedExcel.Rows(rowIndex)("IsVoid") = 0
                DtImportedExcel.Rows(rowIndex)("IsCorrected") = 0
                DtImportedExcel.Rows(rowIndex)("TaxYear") = SoftwareTaxYear
                DtImportedExcel.Rows(rowIndex)("IsPrinted") = 0
                ' Every kept row, including rows with errors, gets ClientId "1" and the filer id;
                ' Modify and Update only act on rows whose ClientId is "1".
                DtImportedExcel.Rows(rowIndex)("ClientId") = "1"
                DtImportedExcel.Rows(rowIndex)("IsEfile") = 0
                DtImportedExcel.Rows(rowIndex)("IsFinished") = 1
                DtImportedExcel.Rows(rowIndex)("FilerId") = FilerId
                DtImportedExcel.Rows(rowIndex)("FileType") = NameOfExcelWorksheet
                rowIndex += 1

            End While

            'sorting the tin numbers in blocks
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"


            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For i As Integer = rowIndex To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(i)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(i)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies every row whose Error begins with "Error" into DtError and hands DtError back through
    ''' excelErrorTable, so the caller and SaveToErrorExcel share the same table object.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            ' Clear drops rows from a previous call but keeps the columns made by
            ' CreateImportDataErrors.
            DtError.Clear()

            For intRowIndex As Integer = 0 To DtImportedExcel.Rows.Count - 1
                Dim checkErrorExists = DtImportedExcel.Rows(intRowIndex)("Error").ToString

                If checkErrorExists.Length > 0 Then
                    ' Must run while Error still holds validation text: after DeleteExcelErrorData
                    ' writes "1" or "2", Substring(0, 5) on those one-character values throws and
                    ' the Catch only shows a message.
                    If checkErrorExists.Substring(0, 5) = "Error" Then
                        Dim drError = DtError.NewRow
                        drError("FilerId") = DtImportedExcel.Rows(intRowIndex)("FilerId")
                        drError("TIN") = DtImportedExcel.Rows(intRowIndex)("TIN").ToString
                        drError("FIRSTNAME") = DtImportedExcel.Rows(intRowIndex)("FIRSTNAME").ToString
                        drError("NAME2") = DtImportedExcel.Rows(intRowIndex)("NAME2").ToString
                        drError("LASTNAME") = DtImportedExcel.Rows(intRowIndex)("LASTNAME").ToString
                        drError("ADDRESS1") = DtImportedExcel.Rows(intRowIndex)("ADDRESS1").ToString
                        drError("ADDRESS2") = DtImportedExcel.Rows(intRowIndex)("ADDRESS2").ToString
                        drError("CITY") = DtImportedExcel.Rows(intRowIndex)("CITY").ToString
                        ' COUNTRYCODE was normalized earlier, so only rows set to "US" report
                        ' STATE and ZIP; all others report PROVINCE and POSTALCODE in the same two
                        ' columns.
                        If DtImportedExcel.Rows(intRowIndex)("COUNTRYCODE").ToString = "US" Then
                            drError("STATE") = DtImportedExcel.Rows(intRowIndex)("STATE").ToString
                            drError("ZIP") = DtImportedExcel.Rows(intRowIndex)("ZIP").ToString
                        Else
                            drError("STATE") = DtImportedExcel.Rows(intRowIndex)("PROVINCE").ToString
                            drError("ZIP") = DtImportedExcel.Rows(intRowIndex)("POSTALCODE").ToString
                        End If
                        drError("FileType") = DtImportedExcel.Rows(intRowIndex)("FileType").ToString
                        drError("Error") = DtImportedExcel.Rows(intRowIndex)("Error").ToString

                        DtError.Rows.Add(drError)
                    End If
                End If
            Next
            excelErrorTable = DtError
            MyMsg.FlushMemory()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps only rows with an empty Error, marks them "1", then marks "2" those whose built number
    ''' already matches a recipient of the row's filer; Modify and Update only handle rows still
    ''' marked "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

        Dim tin As String
        Dim firstName As String
        Dim lastName As String
        Dim name2 As String

        ' Walks backwards because RemoveAt shifts the rows after the removed one.
        For intRowIndex As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(intRowIndex).Item("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(intRowIndex)
            End If
        Next

        For intRowIndex As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(intRowIndex).Item("Error") = "1"
        Next


        Try

            For intRowIndex As Integer = 0 To DtImportedExcel.Rows.Count - 1

                tin = DtImportedExcel.Rows(intRowIndex).Item("TIN").ToString
                firstName = DtImportedExcel.Rows(intRowIndex).Item("FIRSTNAME").ToString
                lastName = DtImportedExcel.Rows(intRowIndex).Item("LASTNAME").ToString
                name2 = DtImportedExcel.Rows(intRowIndex).Item("NAME2").ToString
                ' The lookup number is TIN, first, last and company name joined by single spaces
                ' with only the ends trimmed, e.g. "T1", "", "Lee", "Co" gives "T1  Lee Co" with
                ' two inner spaces; the cells are not trimmed one by one here, unlike PrepareData.
                Dim recipientNumber = tin + " " + firstName + " " + lastName + " " + name2
                recipientNumber = recipientNumber.Trim

                Dim parameters(2) As SQLiteParameter
                parameters(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(intRowIndex).Item("FilerId").ToString)
                parameters(1) = New SQLiteParameter("@Number", recipientNumber)

                Dim dsRecipientId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, parameters)

                ' Any returned row means the recipient exists; only the count is used, not the id.
                If dsRecipientId.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(intRowIndex).Item("Error") = "2"
                End If
            Next


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces this filer's saved error rows with the current contents of DtError, then disposes
    ''' DtError.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

        ' Runs before the Try, so a failure while deleting old rows goes straight to the caller
        ' and nothing new is written.
        Context.ErrorExcels.RemoveRange(Context.ErrorExcels.Where(Function(x) x.FilerId = FilerId))
        Context.SaveChanges()

        Try
            Dim index As Integer
            Dim cntPerFiler = DtError.Rows.Count - 1
            Dim errorExcelRecord As ErrorExcel
            Dim count As Integer = 0
            ' Walks DtError from the last row to the first while count rises from 1, so with three
            ' error rows the last row gets RecordCountPerFiler 1 and the first row gets 3.
            While cntPerFiler >= 0

                count = count + 1
                errorExcelRecord = New ErrorExcel()

                errorExcelRecord.FilerId = CurrFilerVm.Id
                errorExcelRecord.RecordCountPerFiler = count
                errorExcelRecord.TaxId = DtError.Rows(cntPerFiler)("TIN").ToString
                errorExcelRecord.FirstName = DtError.Rows(cntPerFiler)("FIRSTNAME").ToString
                errorExcelRecord.LastName = DtError.Rows(cntPerFiler)("LASTNAME").ToString
                errorExcelRecord.CompanyName = DtError.Rows(cntPerFiler)("NAME2").ToString
                errorExcelRecord.Address1 = DtError.Rows(cntPerFiler)("ADDRESS1").ToString
                errorExcelRecord.Address2 = DtError.Rows(cntPerFiler)("ADDRESS2").ToString
                errorExcelRecord.City = DtError.Rows(cntPerFiler)("CITY").ToString
                errorExcelRecord.State = DtError.Rows(cntPerFiler)("STATE").ToString
                errorExcelRecord.Zip = DtError.Rows(cntPerFiler)("ZIP").ToString
                errorExcelRecord.FileType = DtError.Rows(cntPerFiler)("FileType").ToString
                errorExcelRecord.ValidationError = DtError.Rows(cntPerFiler)("Error").ToString

                ' Each record is added and saved through its own short-lived context, one save per
                ' row, so rows saved before a failure stay saved.
                Using errorContext = New TaxSoftwareDBModelContainer()

                    errorContext.ErrorExcels.Add(errorExcelRecord)
                    If errorContext.ChangeTracker.HasChanges Then errorContext.SaveChanges()
                End Using

                cntPerFiler = cntPerFiler - 1

            End While


            MyMsg.FlushMemory()
            ' DtError is the same object handed out by GetImportErrorData, so the caller's
            ' reference points to this disposed table.
            DtError.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row marked "1" with ClientId "1", builds a RecipientVm from cells cut to their
    ''' field lengths and resolves it to a recipient id that replaces the row's Error value for
    ''' UpdateTaxForm; it looks the recipient up by its built number first, and otherwise by
    ''' encrypted TIN and names through an entity query.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)

        Dim ti = New CultureInfo("en-US", False).TextInfo

        Try
            Dim i = 0
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                If drImportedExcel.Item("Error") = "1" AndAlso drImportedExcel.Item("ClientId") = "1" Then
                    ' Cut to 11 characters before trimming, matching the TaxId set below and the
                    ' number built for the lookup.
                    Dim tin = StringUtil.GetLeft(drImportedExcel.Item("TIN"), 11).Trim
                    Dim recipientName As String

                    Dim recipient As New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
                    With recipient

                        .EntityName2 = StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drImportedExcel.Item("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drImportedExcel.Item("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(drImportedExcel.Item("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(drImportedExcel.Item("COUNTRYCODE"), 2)).Trim
                        ' US addresses use the 2-letter STATE and a 10-character ZIP; any other
                        ' country uses PROVINCE, passed to GetProvince with the upper-cased
                        ' country code, and a 15-character POSTALCODE.
                        If StringUtil.GetLeft(drImportedExcel.Item("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel.Item("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel.Item("ZIP"), 10).Trim
                        Else
                            ' Lower-casing first matters because TextInfo.ToTitleCase leaves
                            ' all-capital words as they are; "ONTARIO" becomes "ontario" and then
                            ' "Ontario".
                            Dim resultProvince = StringUtil.GetLeft(drImportedExcel.Item("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToUpper, ti.ToTitleCase(resultProvince))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel.Item("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel.Item("PHONE"), 15).Trim

                        .TaxId = StringUtil.GetLeft(drImportedExcel.Item("TIN"), 11).Trim

                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel.Item("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel.Item("SUFFIX"), 3).Trim

                        ' Description gets the same TIN-and-names string that is sent as @Number
                        ' in the lookup below.
                        recipientName = tin + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim


                        .Description = recipientName.Trim

                    End With

                    recipientName = tin + " " +
                        StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim + " " +
                        StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim + " " +
                        StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim

                    recipientName = recipientName.Trim

                    Dim parameters(2) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    parameters(1) = New SQLiteParameter("@Number", recipientName)

                    Dim dsRecipientId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, parameters)

                    ' A match returns the recipient id in the first column and the business entity
                    ' id in the second; the id goes into Error and the existing recipient is
                    ' updated.
                    If dsRecipientId.Tables(0).Rows.Count > 0 Then
                        drImportedExcel.Item("Error") = dsRecipientId.Tables(0).Rows(0)(0)
                        recipient.Id = dsRecipientId.Tables(0).Rows(0)(0)
                        recipient.BusinessEntityId = dsRecipientId.Tables(0).Rows(0)(1)

                        result = recipient.Update()

                        dsRecipientId.Tables(0).Dispose()

                    Else

                        Dim parametersEntityId(5) As SQLiteParameter
                        ' The TIN is encrypted before being sent, so this match only works when
                        ' Encrypt gives the same output for the same TIN.
                        parametersEntityId(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(tin))
                        parametersEntityId(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim)
                        parametersEntityId(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim)
                        parametersEntityId(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim)
                        parametersEntityId(4) = New SQLiteParameter("@FilerId", FilerId)

                        Dim dsRecipientEntityId As DataSet
                        ' An empty company name picks the query that leaves Name2 out of the
                        ' match.
                        If String.IsNullOrEmpty((StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40)).Trim) Then
                            dsRecipientEntityId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, parametersEntityId)
                        Else
                            dsRecipientEntityId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, parametersEntityId)
                        End If

                        ' When an entity with this TIN exists, UpdateRecipient runs with the built
                        ' full name and the first column of its first result row is taken as the
                        ' recipient id; a result with no rows throws and ends the loop in the
                        ' Catch.
                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim parametersFullName(2) As SQLiteParameter
                            parametersFullName(0) = New SQLiteParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            parametersFullName(1) = New SQLiteParameter("@FullName", recipientName)
                            Dim dsUpdatedRecipient = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, parametersFullName)

                            drImportedExcel.Item("Error") = dsUpdatedRecipient.Tables(0).Rows(0)(0)
                            recipient.Id = dsUpdatedRecipient.Tables(0).Rows(0)(0)
                            recipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                            dsRecipientEntityId.Tables(0).Dispose()
                            dsUpdatedRecipient.Tables(0).Dispose()
                        End If

                        ' Called whether or not an entity was found; result is replaced on every
                        ' row, so what the method returns reflects only the last Update call.
                        result = recipient.Update()
                        ' A recipient still at id 0 after an Update that returned entries is
                        ' marked "0", the value UpdateTaxForm skips.
                        If result.Count > 0 AndAlso recipient.Id = 0 Then drImportedExcel("Error") = "0"

                    End If
                    i += 1
                    MyMsg.FlushMemory()
                End If
            Next

            Using taxSoftwareContext = New TaxSoftwareDBModelContainer
                taxSoftwareContext.SaveChanges()
            End Using


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        ' Returns Nothing rather than an empty dictionary when the last Update returned no entries
        ' or no row was processed.
        If result.Count > 0 Then
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Follows the same steps as Modify; the visible differences are that the encrypted TIN is
    ''' trimmed before the entity query, the company-name emptiness check looks at 41 characters,
    ''' the name cells are read by differently cased names, and the name string built inside With is
    ''' reused.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)

        Dim ti = New CultureInfo("en-US", False).TextInfo

        Try
            Dim i = 0
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                If drImportedExcel.Item("Error") = "1" AndAlso drImportedExcel.Item("ClientId") = "1" Then
                    Dim tin = StringUtil.GetLeft(drImportedExcel.Item("TIN"), 11).Trim
                    Dim recipientName As String

                    Dim recipient As New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
                    With recipient

                        .EntityName2 = StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drImportedExcel.Item("ADDRESS1"), 40).Trim
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drImportedExcel.Item("ADDRESS2"), 40).Trim
                        .EntityAddress.City = StringUtil.GetLeft(drImportedExcel.Item("CITY"), 40).Trim
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(drImportedExcel.Item("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(drImportedExcel.Item("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel.Item("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel.Item("ZIP"), 10).Trim
                        Else
                            Dim resultProvince = StringUtil.GetLeft(drImportedExcel.Item("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel.Item("CountryCode"), 2).ToUpper, ti.ToTitleCase(resultProvince))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drImportedExcel.Item("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel.Item("PHONE"), 15).Trim

                        .TaxId = StringUtil.GetLeft(drImportedExcel.Item("TIN"), 11).Trim

                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel.Item("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel.Item("SUFFIX"), 3).Trim

                        recipientName = tin + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("FIRSTNAME"), 40).Trim + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("LASTNAME"), 40).Trim + " " +
                            StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim


                        .Description = recipientName.Trim

                    End With

                    ' recipientName was built inside the With block above; only its ends are
                    ' trimmed here before it is sent as @Number.
                    recipientName = recipientName.Trim

                    Dim parameters(2) As SQLiteParameter
                    parameters(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    parameters(1) = New SQLiteParameter("@Number", recipientName)

                    Dim dsRecipientId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, parameters)

                    ' A match yields the recipient id in column 0 and the business entity id in
                    ' column 1; the id replaces Error.
                    If dsRecipientId.Tables(0).Rows.Count > 0 Then
                        drImportedExcel.Item("Error") = dsRecipientId.Tables(0).Rows(0)(0)
                        recipient.Id = dsRecipientId.Tables(0).Rows(0)(0)
                        recipient.BusinessEntityId = dsRecipientId.Tables(0).Rows(0)(1)

                        result = recipient.Update()

                    Else

                        Dim parametersEntityId(5) As SQLiteParameter
                        parametersEntityId(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(tin).Trim)
                        parametersEntityId(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drImportedExcel.Item("FirstName"), 40).Trim)
                        parametersEntityId(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drImportedExcel.Item("LastName"), 40).Trim)
                        parametersEntityId(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 40).Trim)
                        parametersEntityId(4) = New SQLiteParameter("@FilerId", FilerId)

                        Dim dsRecipientEntityId As DataSet
                        If String.IsNullOrEmpty((StringUtil.GetLeft(drImportedExcel.Item("NAME2"), 41)).Trim) Then
                            dsRecipientEntityId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, parametersEntityId)
                        Else
                            dsRecipientEntityId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, parametersEntityId)
                        End If

                        ' Same fallback as Modify: an entity found by TIN and names gets its full
                        ' name updated, and the query's first column becomes the recipient id.
                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim parametersFullName(2) As SQLiteParameter
                            parametersFullName(0) = New SQLiteParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            parametersFullName(1) = New SQLiteParameter("@FullName", recipientName)
                            Dim dsUpdatedRecipient = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, parametersFullName)

                            drImportedExcel.Item("Error") = dsUpdatedRecipient.Tables(0).Rows(0)(0)
                            recipient.Id = dsUpdatedRecipient.Tables(0).Rows(0)(0)
                            recipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                            dsRecipientEntityId.Tables(0).Dispose()
                            dsUpdatedRecipient.Tables(0).Dispose()
                        End If

                        result = recipient.Update()
                        ' Rows left at id 0 after an Update that returned entries are set to "0"
                        ' so UpdateTaxForm skips them.
                        If result.Count > 0 AndAlso recipient.Id = 0 Then drImportedExcel("Error") = "0"

                    End If
                    i += 1
                    MyMsg.FlushMemory()
                End If
            Next

            Using taxSoftwareContext = New TaxSoftwareDBModelContainer
                taxSoftwareContext.SaveChanges()
            End Using


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        If result.Count > 0 Then
            Return result
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up every row, whatever its Error value, by the number made from the trimmed TIN,
    ''' first, last and company name, and writes the found recipient id into Error; rows without a
    ''' match keep their value. Each cell is trimmed before joining, so "T1", "Ann ", "Lee" and ""
    ''' give "T1 Ann Lee".
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim tin As String
        Dim firstName As String
        Dim lastName As String
        Dim name2 As String

        Try

            For intRowIndex As Integer = 0 To DtImportedExcel.Rows.Count - 1
                tin = DtImportedExcel(intRowIndex).Item("TIN").ToString.Trim
                firstName = DtImportedExcel(intRowIndex).Item("FIRSTNAME").ToString.Trim
                lastName = DtImportedExcel(intRowIndex).Item("LASTNAME").ToString.Trim
                name2 = DtImportedExcel(intRowIndex).Item("NAME2").ToString.Trim
                Dim recipientNumber = tin + " " + firstName + " " + lastName + " " + name2
                recipientNumber = recipientNumber.Trim

                Dim parameters(2) As SQLiteParameter
                parameters(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                parameters(1) = New SQLiteParameter("@Number", recipientNumber)

                Dim dsRecipientId = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, parameters)

                If dsRecipientId.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel(intRowIndex).Item("Error") = dsRecipientId.Tables(0).Rows(0)(0)
                End If
            Next
        Catch ex As Exception
            ' A failure shows a message and leaves the remaining rows untouched.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one 1099-OID form per row using the recipient id held in Error, then runs three
    ''' parameterless queries and the state-id cleanup once after all inserts; it always returns
    ''' Nothing and reports failures only by message box.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim clientId As String
        Dim isFatca As String
        Dim isSecondTINNotice As String

        Try
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows

                With drImportedExcel
                    ' Error must hold a recipient id at this point, written by Modify, Update
                    ' or PrepareData, or "0" for a row whose recipient could not be saved,
                    ' which is skipped. A value that does not convert to an integer throws, the
                    ' Catch shows it, and the remaining rows are skipped while rows already
                    ' inserted stay in the database.
                    Dim i = CInt(Trim(.Item("Error").ToString))
                    If i = 0 Then Continue For

                    ' Finds the ClientId of this recipient's most recent form by highest Id; the
                    ' new form gets that number plus one, e.g. "3" gives 4, or 1 when the
                    ' recipient has no form yet, and a non-numeric ClientId makes Integer.Parse
                    ' throw into the Catch.
                    Dim maxClientId As String = (From form In Context.IrsFormData1099Oid
                                                 Where form.RecipientId = i
                                                 Order By form.Id Descending
                                                 Take 1
                                                 Select formClientId = form.ClientId).FirstOrDefault

                    If String.IsNullOrWhiteSpace(maxClientId) Then
                        clientId = 1
                    Else

                        clientId = Integer.Parse(maxClientId) + 1
                    End If

                    ' Holds 34 slots; the query parameters use indexes 1 through 30 and slot 0
                    ' stays unset.
                    Dim parameters(33) As SQLiteParameter

                    parameters(1) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(.Item("ACCOUNT_NO"), 20).Trim)

                    Dim strFatca As String = String.Empty
                    ' Only the first five upper-cased characters are compared: "", "0" and "FALSE"
                    ' give "0", "1" and "TRUE" give "1", and anything else, e.g. "YES", leaves an
                    ' empty string.
                    isFatca = StringUtil.GetLeft(UCase(.Item("FATCA").ToString), 5)
                    If isFatca = "" Or isFatca = "0" Or isFatca = "FALSE" Then
                        strFatca = "0"
                    ElseIf isFatca = "1" Or isFatca = "TRUE" Then
                        strFatca = "1"
                    End If
                    parameters(2) = New SQLiteParameter("@IsFATCA", strFatca)

                    Dim tinTwoNotice As String = String.Empty
                    ' Same mapping for the second-TIN-notice flag.
                    isSecondTINNotice = StringUtil.GetLeft(UCase(.Item("TIN_2").ToString), 5)
                    If isSecondTINNotice = "" Or isSecondTINNotice = "0" Or isSecondTINNotice = "FALSE" Then
                        tinTwoNotice = "0"
                    ElseIf isSecondTINNotice = "1" Or isSecondTINNotice = "TRUE" Then
                        tinTwoNotice = "1"
                    End If

                    parameters(3) = New SQLiteParameter("@IsSecondTaxIdNoticed", tinTwoNotice)
                    ' Each amount goes through ExcelUtil.GetAmount, is cut to 13 characters and
                    ' then checked by CheckImportAmt, while ValidateFields validated up to 16
                    ' characters of the raw cell.
                    parameters(4) = New SQLiteParameter("@AmtOriginalIssue", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX1")), 13)))
                    parameters(5) = New SQLiteParameter("@AmtPeriodicInterest", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX2")), 13)))
                    parameters(6) = New SQLiteParameter("@AmtPenalty", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX3")), 13)))
                    parameters(7) = New SQLiteParameter("@AmtFederalTax", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX4")), 13)))
                    parameters(8) = New SQLiteParameter("@AmtMaketDiscount", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX5")), 13)))
                    parameters(9) = New SQLiteParameter("@AmtAcquisition", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX6")), 13)))
                    parameters(10) = New SQLiteParameter("@Description1", StringUtil.GetLeft(.Item("BOX7_1"), 39).Trim)
                    parameters(11) = New SQLiteParameter("@Description2", StringUtil.GetLeft(.Item("BOX7_2"), 39).Trim)
                    parameters(12) = New SQLiteParameter("@AmtUsTreasury", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX8")), 13)))
                    parameters(13) = New SQLiteParameter("@AmtExpenses", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX9")), 13)))
                    parameters(14) = New SQLiteParameter("@AmtBondPremium", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX10")), 13)))
                    parameters(15) = New SQLiteParameter("@AmtExemptOID", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX11")), 13)))
                    ' State codes are cut to 2 characters and state ids to 20, then upper-cased
                    ' and trimmed.
                    parameters(16) = New SQLiteParameter("@State1", (StringUtil.GetLeft(.Item("BOX12_1"), 2)).ToUpper.Trim)
                    parameters(17) = New SQLiteParameter("@State2", StringUtil.GetLeft(.Item("BOX12_2"), 2).ToUpper.Trim)
                    parameters(18) = New SQLiteParameter("@StateIDNo1", (StringUtil.GetLeft(.Item("BOX13_1"), 20)).ToUpper.Trim)
                    parameters(19) = New SQLiteParameter("@StateIDNo2", StringUtil.GetLeft(.Item("BOX13_2"), 20).ToUpper.Trim)
                    parameters(20) = New SQLiteParameter("@StateTaxWithheld1", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX14_1")), 13)))
                    parameters(21) = New SQLiteParameter("@StateTaxWithheld2", CheckImportAmt(StringUtil.GetLeft(ExcelUtil.GetAmount(.Item("BOX14_2")), 13)))
                    parameters(22) = New SQLiteParameter("@IsEFIle", 0)
                    parameters(23) = New SQLiteParameter("@IsCorrected", 0)
                    parameters(24) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                    parameters(25) = New SQLiteParameter("@IsFinished", 1)
                    parameters(26) = New SQLiteParameter("@ClientId", clientId)
                    ' Same integer conversion as the skip check, so it cannot fail here once that
                    ' one succeeded.
                    parameters(27) = New SQLiteParameter("@RecipientId", CInt(Trim(.Item("Error").ToString)))
                    parameters(28) = New SQLiteParameter("@IsVoid", 0)
                    parameters(29) = New SQLiteParameter("@IsPrinted", 0)
                    parameters(30) = New SQLiteParameter("@FilerId", FilerId)

                    DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm1099Oid, parameters)

                End With
            Next

            ' These run once after the loop, in this order, followed by CleanupStateIdTable on a
            ' new MdiHostVm; a failure in any row's insert skips them all, since the Catch is
            ' shared.
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.UpdateBoolean1099Oid, Nothing)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Save1099OidStateId, Nothing)

            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.RemoveBlankStateId, Nothing)

            Dim hostVm As New MdiHostVm
            hostVm.CleanupStateIdTable()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Copies one row's raw cells into a throwaway RecipientVm and IrsForm1099OidVm and returns
    ''' Validator1099Oid.ValidImport's dictionary, whose keys ValidateExcelData splits on "|" and
    ''' "," to find the columns each message belongs to; nothing is saved here.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)

        Dim recipient As New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)
        Dim resultProvince As String
        Dim ti = New CultureInfo("en-US", False).TextInfo


        With recipient
            .TaxId = drImportedExcel("TIN").ToString.Trim
            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString.Trim
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString.Trim
            .PersonNameLast = drImportedExcel("LASTNAME").ToString.Trim
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString.Trim
            ' A fresh AddressInfo is set before the address fields are filled.
            .EntityAddress = New AddressInfo
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString.Trim
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString.Trim
            .EntityAddress.City = drImportedExcel("CITY").ToString.Trim
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim
            .EntityName2 = drImportedExcel("NAME2").ToString.Trim
            .Phone.Number = drImportedExcel("PHONE").ToString

            ' COUNTRYCODE has already been normalized by ValidateExcelData, so a blank country
            ' arrives as "US" and gets the US state and ZIP checks.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim
                .EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim
            Else
                ' Lower-cased then title-cased as Modify and Update do before calling GetProvince,
                ' so validation sees the province in the same form.
                resultProvince = drImportedExcel("PROVINCE").ToString.ToLower.Trim
                .EntityAddress.StateOrProvince = ti.ToTitleCase(resultProvince)
                .EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim
            End If

        End With

        Dim irsFormVm As New IrsForm1099OidVm(recipient)
        With irsFormVm
            .AccountNumber = drImportedExcel("ACCOUNT_NO").ToString.Trim
            .IsFatca = drImportedExcel("FATCA").ToString.ToUpper
            .IsSecondTaxIdNoticed = drImportedExcel("TIN_2").ToString.ToUpper
            ' Amounts are cut to 16 characters and passed without trimming, while descriptions are
            ' cut to 39 and state ids to 20 as in UpdateTaxForm.
            .AmtOriginalIssue = StringUtil.GetLeft(drImportedExcel("BOX1").ToString, 16)
            .AmtPeriodicInterest = StringUtil.GetLeft(drImportedExcel("BOX2").ToString, 16)
            .AmtPenalty = StringUtil.GetLeft(drImportedExcel("BOX3").ToString, 16)
            .AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4").ToString, 16)
            .AmtMaketDiscount = StringUtil.GetLeft(drImportedExcel("BOX5").ToString, 16)
            .AmtAcquisition = StringUtil.GetLeft(drImportedExcel("BOX6").ToString, 16)
            .Description1 = StringUtil.GetLeft(drImportedExcel("BOX7_1").ToString, 39).Trim
            .Description2 = StringUtil.GetLeft(drImportedExcel("BOX7_2").ToString, 39).Trim
            .AmtUsTreasury = StringUtil.GetLeft(drImportedExcel("BOX8").ToString, 16)
            .AmtExpenses = StringUtil.GetLeft(drImportedExcel("BOX9").ToString, 16)
            .AmtBondPremium = StringUtil.GetLeft(drImportedExcel("BOX10").ToString, 16)
            .AmtExemptOid = StringUtil.GetLeft(drImportedExcel("BOX11").ToString, 16)
            .State1 = drImportedExcel("BOX12_1").ToString.ToUpper.Trim
            .State2 = drImportedExcel("BOX12_2").ToString.ToUpper.Trim
            .StateIdNo1 = StringUtil.GetLeft(drImportedExcel("BOX13_1").ToString, 20).ToUpper.Trim
            .StateIdNo2 = StringUtil.GetLeft(drImportedExcel("BOX13_2").ToString, 20).ToUpper.Trim
            .StateTaxWithheld1 = StringUtil.GetLeft(drImportedExcel("BOX14_1").ToString, 16)
            .StateTaxWithheld2 = StringUtil.GetLeft(drImportedExcel("BOX14_2").ToString, 16)
        End With
        MyMsg.FlushMemory()

        Dim validator As New Validator1099Oid
        Return validator.ValidImport(irsFormVm)

    End Function

#End Region

End Class
