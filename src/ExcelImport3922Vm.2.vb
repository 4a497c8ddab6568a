' Imports a Form 3922 Excel workbook into the tax database for the current filer. GetExcelData
' copies the chosen workbook to a temp file and checks its package title against the software tax
' year. It then loads the sheet into the shared DtImportedExcel table and adds bookkeeping columns
' and an error table. ValidateExcelData normalizes, validates and stamps each row,
' GetImportErrorData copies rows holding "Error" text into DtError, and DeleteExcelErrorData drops
' those rows and marks the rest "1" or "2". Modify or Update and PrepareData then turn the Error
' column into recipient ids, which UpdateTaxForm reads to insert one form per row, so Error means
' something different at each stage.
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports System.Linq
''' <summary>
''' Every public step reads and writes the inherited DtImportedExcel and DtError tables, so the
''' steps depend on one another's column layout and must run in order on the same instance.
''' </summary>
Public Class ExcelImport3922Vm
    Inherits BaseExcelImport

#Region "ReCreate3922 Properties"
    ''' <summary>
    ''' The worksheet read by ReadExcelFile, shown in the template message and written to each row's
    ''' FileType; the constructor sets it to "3922".
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Leading sheet rows that hold instructions; they are added to the record count to size the
    ''' read and used by RemoveImportInstructionRows.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object
    Protected Property TotalColumns As Integer
    Shared Property Message As String
    ''' <summary>
    ''' Passed through its backing field to every RecipientVm this class creates.
    ''' </summary>
    Public Property CurrMdiHostVm As MdiHostVm
#End Region
#Region "Constructors"
    ''' <summary>
    ''' Fixes the worksheet name, the 2 instruction rows and the 23 columns before any import method
    ''' runs.
    ''' </summary>
    Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "3922"
        CountOfInstructionRows = 2
        TotalColumns = 23
    End Sub
#End Region

#Region "Public Methods"
    Protected Overrides Sub SetSettings()

    End Sub
    ''' <summary>
    ''' Looks the code up in lkupCountries. When a name is found, the input code comes back
    ''' upper-cased, e.g. "ca" gives "CA". When none is found, FirstOrDefault gives Nothing, calling
    ''' ToString on it throws, and the catch returns "UN", as it does for any query failure.
    ''' </summary>
    Public Function GetCountry(ByVal countryCode As String) As String
        Try
            Dim result = (From form In Context.lkupCountries
                          Where form.Code = countryCode
                          Select form.Name).FirstOrDefault

            If result.ToString IsNot Nothing Then
                Return countryCode.ToUpper
            Else
                Return "UN"
            End If

        Catch ex As Exception
            Return "UN"
        End Try
    End Function
    ''' <summary>
    ''' Returns String.Empty on success with the processed table in excelDataTable, and a user
    ''' message otherwise.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim strTempFilePath As String = String.Empty
        Try
            ' The workbook is always read from one fixed temp copy, so a copy left by an earlier
            ' import is removed first.
            If IO.File.Exists(BaseVm.TempFolderPath & "excel.xlsx") Then
                IO.File.Delete(BaseVm.TempFolderPath & "excel.xlsx")
            End If

            FileSystem.FileCopy(excelFileLocation, BaseVm.TempFolderPath & "excel.xlsx")
            strTempFilePath = BaseVm.TempFolderPath + "excel.xlsx"

            Dim title As String
            Dim spreadSheetDoc As SpreadsheetDocument
            Try
                ' Opened read-only just to read the package title; a file that is not an Open XML
                ' spreadsheet fails here and gets the "not a correct file" message.
                spreadSheetDoc = SpreadsheetDocument.Open(strTempFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            title = spreadSheetDoc.PackageProperties.Title
            ' Closed before ReadExcelFile so this document no longer holds the temp file when the
            ' sheet is read.
            spreadSheetDoc.Close()
            If title IsNot Nothing Then
                ' The title must contain the software tax year, which ties the workbook to this
                ' year's template; any other title, or none, asks the user to get the template.
                If title.ToString.Contains(BaseVm.SoftwareTaxYear) Then
                    ' The read covers the instruction rows as well: 50 records with 2 instruction
                    ' rows reads 52 rows.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        ' Clear removes only the rows of an earlier import, so columns added then
                        ' remain and CreateImportDataTableFields skips adding them again.
                        DtImportedExcel.Clear()
                        ReadExcelFile(strTempFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    End If

                    'Remove the import instruction rows at the top of the data
                    RemoveImportInstructionRows()

                    'Create additional table fields to group errors
                    'Add the error column at the end of the data table
                    CreateImportDataTableFields()

                    'This data table object temporary used to for data group error of the errors
                    CreateImportDataErrors()

                    ' The caller receives the table returned by DeleteExtraNum, not
                    ' DtImportedExcel itself.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            Else
                Return "Please get the template and try again."
            End If
        Catch ex As Exception
            ' The temp copy is removed on an unexpected failure. After the message, the
            ' error text is returned, so the caller does not take it for success.
            Try
                Kill(strTempFilePath)
            Catch
            End Try

            MsgBox(ex.Message, 16, "Data Import")
            Return ex.Message
        Finally
            ' Runs on every path, including the early Return statements inside the Try.
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' A missing table or too few rows is reported as an error string without throwing. The loop
    ''' runs from CountOfInstructionRows - 2 down to 0, so with the value 2 it runs once and removes
    ''' only row 0. Going downward keeps the lower indices valid while rows are removed. Exceptions
    ''' are swallowed and String.Empty returned.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            Else
                For rindex As Integer = CountOfInstructionRows - 2 To 0 Step -1
                    DtImportedExcel.Rows.RemoveAt(rindex)
                Next
            End If
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Adds the ten columns that ValidateExcelData, Modify, Update and UpdateTaxForm write. Only
    ''' Error is tested, so all ten are added together once and a second call on the same table adds
    ''' nothing. FilerId is the only Integer column.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        Else
            If DtImportedExcel.Columns.Contains("Error") = False Then
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
                DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            End If
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the DtError layout that GetImportErrorData fills and SaveToErrorExcel reads. The null
    ''' test is on DtImportedExcel while the Error test is on DtError, so the columns are added once
    ''' per DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        Else
            If DtError.Columns.Contains("Error") = False Then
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
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes all Form 3922 records of the current filer. A failure reaches the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim args(2) As SQLiteParameter
            args(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.Delete3922ByFiler, args)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Makes three passes over DtImportedExcel: clean and validate each row, drop blank rows, then
    ''' stamp the bookkeeping columns. Afterwards a row's Error is empty when valid and starts with
    ''' "Error |" when a check failed, which GetImportErrorData and DeleteExcelErrorData rely on.
    ''' index is declared outside the Try so the catch knows where the passes stopped.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim index As Integer
        Try
            Dim strContent As String
            Dim strContentNoSpace As String

            For index = 0 To DtImportedExcel.Rows.Count - 1
                'Remember to use the ToString method to avoid error when a field is empty
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                'If countryCode is empty then input default US
                If DtImportedExcel.Rows(index)("COUNTRYCODE").ToString = String.Empty Then
                    DtImportedExcel.Rows(index)("COUNTRYCODE") = "US"
                Else
                    'Else use that country
                    DtImportedExcel.Rows(index)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(index)("COUNTRYCODE").ToString)
                End If

                strContent = DtImportedExcel.Rows(index)("STATE").ToString.ToUpper
                DtImportedExcel.Rows(index)("STATE") = strContent



                strContent = DtImportedExcel.Rows(index)("ACCOUNT_NO").ToString.ToUpper
                ' Account numbers are upper-cased and reduced to letters and digits before
                ' validation and storage.
                strContentNoSpace = StringUtil.AlphaNumericOnly(strContent)
                DtImportedExcel.Rows(index)("ACCOUNT_NO") = strContentNoSpace

                ' Each key from ValidateFields is split on "|" and its second part on ",", giving
                ' the field names the message concerns. The message is appended once for every
                ' name that is a column, so key "k|TIN,ZIP" with value "Bad" gives "Error
                ' |Bad|Bad|". A key without "|" throws IndexOutOfRange and sends control to the
                ' catch.
                For Each kvp As KeyValuePair(Of String, String) In ValidateFields(DtImportedExcel.Rows(index))
                    Dim fieldNames = kvp.Key.Split("|"c)(1).Split(","c)

                    For Each fieldName In fieldNames
                        If DtImportedExcel.Columns.Contains(fieldName) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult + "|")
                            DtImportedExcel.Rows(index)("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, no last name and no error is marked "Blank", with TIN
                ' and FIRSTNAME overwritten too, so the next pass can remove it. A nameless row
                ' that already has an error keeps it and is reported instead.
                If DtImportedExcel.Rows(index)("FIRSTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(index)("LASTNAME").ToString = String.Empty AndAlso DtImportedExcel.Rows(index)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(index)("Error") = "Blank"
                    DtImportedExcel.Rows(index)("TIN") = "Blank"
                    DtImportedExcel.Rows(index)("FIRSTNAME") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            ' Runs downward so RemoveAt does not shift rows not yet checked.
            For index = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(index)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(index)
                End If
            Next

            ' Every surviving row gets the same defaults. ClientId "1" is the mark that Modify,
            ' Update and UpdateTaxForm look for, so a row stamped here is one whose validation
            ' finished.
            For index = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(index)("IsVoid") = 0
                DtImportedExcel.Rows(index)("IsCorrected") = 0
                DtImportedExcel.Rows(index)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(index)("IsPrinted") = 0
                DtImportedExcel.Rows(index)("ClientId") = "1"
                DtImportedExcel.Rows(index)("IsEfile") = 0
                DtImportedExcel.Rows(index)("IsFinished") = 1
                ' Comes from the inherited FilerId property; GetImportErrorData and
                ' DeleteExcelErrorData read it back from the row.
                DtImportedExcel.Rows(index)("FilerId") = FilerId
                DtImportedExcel.Rows(index)("FileType") = NameOfExcelWorksheet
            Next

            ' Only the DefaultView is sorted; DtImportedExcel.Rows keeps its order, which every
            ' later index loop uses.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = index To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Rebuilds DtError from rows whose Error starts with "Error", so it must run after
    ''' ValidateExcelData and before DeleteExcelErrorData writes "1" or "2". A non-empty Error
    ''' shorter than five characters makes Substring throw; the catch shows a message and still
    ''' returns String.Empty. excelErrorTable receives DtError itself.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim errorContent As String

            Dim dataRow As DataRow
            For index As Integer = 0 To DtImportedExcel.Rows.Count - 1
                errorContent = DtImportedExcel.Rows(index)("Error").ToString
                If errorContent.Length > 0 Then
                    If errorContent.Substring(0, 5) = "Error" Then
                        dataRow = DtError.NewRow
                        dataRow("FilerId") = DtImportedExcel.Rows(index)("FilerId")
                        dataRow("TIN") = DtImportedExcel.Rows(index)("TIN").ToString
                        dataRow("FIRSTNAME") = DtImportedExcel.Rows(index)("FIRSTNAME").ToString
                        dataRow("LASTNAME") = DtImportedExcel.Rows(index)("LASTNAME").ToString
                        dataRow("ADDRESS1") = DtImportedExcel.Rows(index)("ADDRESS1").ToString
                        dataRow("ADDRESS2") = DtImportedExcel.Rows(index)("ADDRESS2").ToString
                        dataRow("CITY") = DtImportedExcel.Rows(index)("CITY").ToString
                        ' US rows report STATE and ZIP, and other countries report PROVINCE and
                        ' POSTALCODE in the same two columns. The exact "US" compare works because
                        ' ValidateExcelData upper-cases the code or sets "US".
                        If DtImportedExcel.Rows(index)("COUNTRYCODE").ToString = "US" Then
                            dataRow("STATE") = DtImportedExcel.Rows(index)("STATE").ToString
                            dataRow("ZIP") = DtImportedExcel.Rows(index)("ZIP").ToString
                        Else
                            dataRow("STATE") = DtImportedExcel.Rows(index)("PROVINCE").ToString
                            dataRow("ZIP") = DtImportedExcel.Rows(index)("POSTALCODE").ToString
                        End If

                        dataRow("FileType") = DtImportedExcel.Rows(index)("FileType").ToString
                        dataRow("Error") = DtImportedExcel.Rows(index)("Error").ToString
                        DtError.Rows.Add(dataRow)
                    End If
                End If

            Next

            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes every row holding any Error text, then reuses Error as a status: "1" for a new
    ''' recipient and "2" when a recipient with the same key already exists for the filer. The key
    ''' is TIN, first name and last name joined by spaces and trimmed only at the ends, so TIN
    ''' "111", first "" and last "Lee" give "111  Lee" with two spaces. A query failure shows a
    ''' message and leaves the remaining rows at "1".
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Runs downward so RemoveAt does not shift rows not yet checked.
        For index As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(index)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(index)
            End If
        Next

        For index As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(index)("Error") = "1"
        Next

        Try
            Dim recId As String
            Dim recFirstName As String
            Dim recLastName As String
            Dim recNo As String
            Dim args(2) As SQLiteParameter

            For index As Integer = 0 To DtImportedExcel.Rows.Count - 1
                recId = DtImportedExcel.Rows(index)("TIN").ToString
                recFirstName = DtImportedExcel.Rows(index)("FIRSTNAME").ToString
                recLastName = DtImportedExcel.Rows(index)("LASTNAME").ToString
                recNo = recId + " " + recFirstName + " " + recLastName
                recNo = recNo.Trim()

                ' The filer id is read from the row, where ValidateExcelData stored it.
                args(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(index)("FilerId").ToString)
                args(1) = New SQLiteParameter("@Number", recNo)

                Dim dataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, args)
                ' A match marks the row "2"; PrepareData can later replace that status with the
                ' recipient id.
                If dataSet.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(index)("Error") = "2"
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Old ErrorExcels rows for the filer are removed and saved before the Try, so a failure there
    ''' reaches the caller, while failures in the loop only show a message. DtError is read from its
    ''' last row upward with RecordCountPerFiler counting from 1, so of three error rows the last
    ''' gets 1 and the first gets 3. Each record is added and saved in its own context, so records
    ''' saved before a failure stay saved. DtError is disposed at the end.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Context.ErrorExcels.RemoveRange(From x In Context.ErrorExcels Where x.FilerId = CType(FilerId, Long))
        Context.SaveChanges()

        Try
            Dim errorExcelItem As ErrorExcel
            Dim recordCountPerFiler As Integer = 0
            For index As Integer = DtError.Rows.Count - 1 To 0 Step -1
                recordCountPerFiler = recordCountPerFiler + 1
                errorExcelItem = New ErrorExcel
                errorExcelItem.FilerId = CurrFilerVm.Id
                errorExcelItem.RecordCountPerFiler = recordCountPerFiler
                errorExcelItem.TaxId = DtError.Rows(index)("TIN").ToString
                errorExcelItem.FirstName = DtError.Rows(index)("FIRSTNAME").ToString
                errorExcelItem.LastName = DtError.Rows(index)("LASTNAME").ToString
                errorExcelItem.Address1 = DtError.Rows(index)("ADDRESS1").ToString
                errorExcelItem.Address2 = DtError.Rows(index)("ADDRESS2").ToString
                errorExcelItem.City = DtError.Rows(index)("CITY").ToString
                errorExcelItem.State = DtError.Rows(index)("STATE").ToString
                errorExcelItem.Zip = DtError.Rows(index)("ZIP").ToString
                errorExcelItem.FileType = DtError.Rows(index)("FileType").ToString
                errorExcelItem.ValidationError = DtError.Rows(index)("Error").ToString
                Using db = New TaxSoftwareDBModelContainer
                    db.ErrorExcels.Add(errorExcelItem)

                    If db.ChangeTracker.HasChanges() Then

                        db.SaveChanges()
                    End If
                End Using
            Next
            MyMsg.FlushMemory()
            DtError.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Excel Data Error")
        End Try
        Return String.Empty
    End Function
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Try
            Dim recipientVm As RecipientVm
            Dim rowIndex As Integer = 0
            ' Only cell values change inside the loop, so enumerating Rows with For Each is not
            ' disturbed.
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                If drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1" Then
                    ' The 11-character TIN builds the lookup key and, encrypted, searches by tax
                    ' id.
                    Dim strTIN As String = StringUtil.GetLeft(drImportedExcel("TIN"), 11).Trim
                    recipientVm = New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)

                    With recipientVm.EntityAddress
                        .AddressLine1 = StringUtil.GetLeft(drImportedExcel("ADDRESS1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(drImportedExcel("ADDRESS2"), 40).Trim
                        .City = StringUtil.GetLeft(drImportedExcel("CITY"), 40).Trim
                        .CountryCode = UCase(StringUtil.GetLeft(drImportedExcel("COUNTRYCODE"), 2)).Trim
                        ' The first two characters of the country are compared without case to
                        ' choose state and ZIP or province and postal code.
                        If StringUtil.GetLeft(drImportedExcel("COUNTRYCODE"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel("STATE"), 2)).Trim
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("ZIP"), 10).Trim
                        Else
                            Dim strProvince As String = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower.Trim
                            ' The province is cut to 25 characters, lower-cased, trimmed and
                            ' title-cased before GetProvince maps it with the country code, so "
                            ' NEW SOUTH WALES" becomes "New South Wales".
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper, New Globalization.CultureInfo("en-US", False).TextInfo.ToTitleCase(strProvince))
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("POSTALCODE"), 15).Trim
                        End If
                    End With

                    With recipientVm
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(drImportedExcel("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("SUFFIX"), 3).Trim
                        ' Description gets the same TIN-first-last shape that DeleteExcelErrorData
                        ' and PrepareData search by.
                        Dim strFullName As String = strTIN + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                        .Description = strFullName.Trim
                    End With

                    Dim strOldFullName As String = strTIN + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                    strOldFullName = strOldFullName.Trim

                    Dim args(2) As SQLiteParameter
                    args(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    args(1) = New SQLiteParameter("@Number", strOldFullName)
                    Dim dataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, args)
                    Dim data = dataSet.Tables(0)
                    ' On a key match, the recipient id from column 0 goes into Error, where
                    ' UpdateTaxForm reads it, and the business entity id from column 1 goes to the
                    ' RecipientVm before Update.
                    If data.Rows.Count > 0 Then
                        drImportedExcel("Error") = data.Rows(0)(0)
                        recipientVm.Id = CType(data.Rows(0)(0), Integer)
                        recipientVm.BusinessEntityId = CType(data.Rows(0)(1), Integer)
                        results = recipientVm.Update
                        data.Dispose()
                    Else
                        ' With no key match, the entity is searched with the encrypted TIN, first
                        ' name, last name and filer id as parameters. On a hit, UpdateRecipient
                        ' runs with the key, and the id it returns goes into Error and
                        ' recipientVm.Id.
                        Dim args2(5) As SQLiteParameter
                        args2(0) = New SQLiteParameter("@TaxId", LanraNix.Utilities.DataEncryption.Encrypt(strTIN))
                        args2(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim)
                        args2(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim)
                        args2(3) = New SQLiteParameter("@FilerId", recipientVm.ParentFilerVm.Id)
                        Dim dataSet2 = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, args2)
                        Dim data2 = dataSet2.Tables(0)

                        If data2.Rows.Count > 0 Then
                            Dim args3(2) As SQLiteParameter
                            args3(0) = New SQLiteParameter("@RecipientEntityId", data2.Rows(0)(0))
                            args3(1) = New SQLiteParameter("@FullName", strOldFullName)
                            Dim dataSet3 = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, args3)
                            Dim data3 = dataSet3.Tables(0)
                            ' UpdateRecipient is run as a dataset query, and its first cell is
                            ' taken as the recipient id.
                            drImportedExcel("Error") = data3.Rows(0)(0)
                            recipientVm.Id = CType(data3.Rows(0)(0), Integer)
                            recipientVm.BusinessEntityId = CType(data2.Rows(0)(0), Integer)
                            data2.Dispose()
                            data3.Dispose()
                        End If
                        ' Update runs whether or not the entity search matched; without a match,
                        ' Error keeps its "1".
                        results = recipientVm.Update
                    End If
                    rowIndex += 1
                    MyMsg.FlushMemory()
                End If
            Next


            Using db = New TaxSoftwareDBModelContainer
                db.SaveChanges()
            End Using

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Save Recipient Records")

        End Try
        Return If(results.Count > 0, results, Nothing)
    End Function
    ''' <summary>
    ''' Follows the same steps as Modify row for row, except that the province is title-cased
    ''' without a trim. results again holds only the last Update dictionary, or Nothing when it is
    ''' empty.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim results As New Dictionary(Of String, String)
        Try
            Dim recipientVm As RecipientVm
            Dim rowIndex As Integer = 0
            For Each drImportedExcel As DataRow In DtImportedExcel.Rows
                If drImportedExcel("Error") = "1" AndAlso drImportedExcel("ClientId") = "1" Then
                    Dim strTIN As String = StringUtil.GetLeft(drImportedExcel("TIN"), 11).Trim
                    recipientVm = New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)

                    With recipientVm.EntityAddress
                        .AddressLine1 = StringUtil.GetLeft(drImportedExcel("ADDRESS1"), 40).Trim
                        .AddressLine2 = StringUtil.GetLeft(drImportedExcel("ADDRESS2"), 40).Trim
                        .City = StringUtil.GetLeft(drImportedExcel("CITY"), 40).Trim
                        .CountryCode = UCase(StringUtil.GetLeft(drImportedExcel("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(drImportedExcel("COUNTRYCODE"), 2).ToLower = "us" Then
                            .StateOrProvince = UCase(StringUtil.GetLeft(drImportedExcel("STATE"), 2)).Trim
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("ZIP"), 10).Trim
                        Else
                            Dim strProvince As String = StringUtil.GetLeft(drImportedExcel("Province"), 25).ToLower
                            .StateOrProvince = GetProvince(StringUtil.GetLeft(drImportedExcel("CountryCode"), 2).ToUpper, New Globalization.CultureInfo("en-US", False).TextInfo.ToTitleCase(strProvince))
                            .PostalCode = StringUtil.GetLeft(drImportedExcel("POSTALCODE"), 15).Trim
                        End If
                    End With

                    With recipientVm
                        .Phone.Number = StringUtil.GetLeft(drImportedExcel("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(drImportedExcel("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(drImportedExcel("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drImportedExcel("SUFFIX"), 3).Trim
                        Dim strFullName As String = strTIN + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                        .Description = strFullName.Trim
                    End With

                    Dim strOldFullName As String = strTIN + " " + StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim + " " + StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim
                    strOldFullName = strOldFullName.Trim

                    Dim args(2) As SQLiteParameter
                    args(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    args(1) = New SQLiteParameter("@Number", strOldFullName)
                    Dim dataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, args)
                    Dim data = dataSet.Tables(0)
                    If data.Rows.Count > 0 Then
                        drImportedExcel("Error") = data.Rows(0)(0)
                        recipientVm.Id = CType(data.Rows(0)(0), Integer)
                        recipientVm.BusinessEntityId = CType(data.Rows(0)(1), Integer)
                        results = recipientVm.Update
                        data.Dispose()
                    Else
                        Dim args2(5) As SQLiteParameter
                        args2(0) = New SQLiteParameter("@TaxId", LanraNix.Utilities.DataEncryption.Encrypt(strTIN))
                        args2(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drImportedExcel("FIRSTNAME"), 40).Trim)
                        args2(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drImportedExcel("LASTNAME"), 40).Trim)
                        args2(3) = New SQLiteParameter("@FilerId", recipientVm.ParentFilerVm.Id)
                        Dim dataSet2 = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, args2)
                        If dataSet2.Tables(0).Rows.Count > 0 Then
                            Dim args3(2) As SQLiteParameter
                            args3(0) = New SQLiteParameter("@RecipientEntityId", dataSet2.Tables(0).Rows(0)(0))
                            args3(1) = New SQLiteParameter("@FullName", strOldFullName)
                            Dim dataSet3 = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.UpdateRecipient, args3)
                            drImportedExcel("Error") = dataSet3.Tables(0).Rows(0)(0)
                            recipientVm.Id = CType(dataSet3.Tables(0).Rows(0)(0), Integer)
                            recipientVm.BusinessEntityId = CType(dataSet2.Tables(0).Rows(0)(0), Integer)
                            dataSet2.Tables(0).Dispose()
                            dataSet3.Tables(0).Dispose()
                        End If
                        results = recipientVm.Update
                    End If
                    rowIndex += 1
                    MyMsg.FlushMemory()
                End If
            Next

            Using db = New TaxSoftwareDBModelContainer
                db.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, 48, "Save Recipient Records")
        End Try
        Return If(results.Count > 0, results, Nothing)
    End Function
    ''' <summary>
    ''' Looks up every row's recipient by TIN, first name and last name, each trimmed before
    ''' joining. On a match it writes the recipient id into Error, replacing a "1" or "2" status;
    ''' rows with no match keep their status. A failure shows a message and ends the loop at that
    ''' row.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try
            Dim recId As String
            Dim recFirstName As String
            Dim recLastName As String
            Dim recNo As String
            For index As Integer = 0 To DtImportedExcel.Rows.Count - 1
                recId = DtImportedExcel(index)("TIN").ToString.Trim
                recFirstName = DtImportedExcel(index)("FIRSTNAME").ToString.Trim
                recLastName = DtImportedExcel(index)("LASTNAME").ToString.Trim
                recNo = recId + " " + recFirstName + " " + recLastName
                recNo = recNo.Trim()

                Dim args(2) As SQLiteParameter
                args(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                args(1) = New SQLiteParameter("@Number", recNo)

                Dim dataSet = DbUtils.ExecuteSqLiteDataset(DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, args)
                Dim data = dataSet.Tables(0)
                If data.Rows.Count > 0 Then
                    DtImportedExcel(index)("Error") = data.Rows(0)(0)
                    data.Dispose()
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one Form 3922 row for each row with ClientId "1", taking the recipient id from
    ''' Error. It always returns Nothing. A failure shows a message and stops the loop at the
    ''' failing row.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Try
            For Each row In DtImportedExcel.Rows
                ' A row whose validation did not finish has no ClientId "1", so Modify and
                ' Update passed it by and its Error still holds the status "1" or "2", not a
                ' recipient id: it gets no form.
                If row("ClientId").ToString <> "1" Then Continue For
                ' A non-numeric Error makes CInt throw, which ends the loop in the catch.
                Dim recipientId As Integer = CInt(Trim(row("Error").ToString))
                'Rule is: RecipientId.Clientid
                Dim strClientid = (From form In Context.IrsFormData3922
                                   Where form.RecipientId = CType(recipientId, Long)
                                   Order By form.Id Descending
                                   Take 1
                                   Select form.ClientId).FirstOrDefault

                ' ClientId counts the forms per recipient: no earlier form gives 1, and a latest
                ' ClientId of "3" gives 4. The Integer result is stored back into the String
                ' variable.
                If String.IsNullOrWhiteSpace(strClientid) Then
                    strClientid = 1
                Else
                    strClientid = Integer.Parse(strClientid) + 1
                End If

                Dim args(20) As SQLiteParameter
                args(0) = New SQLiteParameter("@IsEFIle", 0)
                args(1) = New SQLiteParameter("@RecipientId", CInt(Trim(row("Error").ToString)))
                ' Dates pass through GetDateTimeStr and amounts through CheckImportAmt before
                ' storage.
                args(2) = New SQLiteParameter("@Dategranted", GetDateTimeStr(row("BOX1").ToString))
                args(3) = New SQLiteParameter("@DateExercised", GetDateTimeStr(row("BOX2").ToString))
                ' Amounts are stored at the 16 characters ValidateFields checks. The share
                ' count is stored at 8 while ValidateFields checks 9, so a count that passes
                ' validation can still be cut here.
                args(4) = New SQLiteParameter("@AmtExercisePrice", CheckImportAmt(StringUtil.GetLeft(row("BOX5"), 16)))
                args(5) = New SQLiteParameter("@AmtFMVGrant", CheckImportAmt(StringUtil.GetLeft(row("BOX3"), 16)))
                args(6) = New SQLiteParameter("@AmtFMVExercise", CheckImportAmt(StringUtil.GetLeft(row("BOX4"), 16)))
                args(7) = New SQLiteParameter("@NumberOfShares", StringUtil.GetLeft(row("BOX6"), 8).Trim)
                args(8) = New SQLiteParameter("@DateTransferred", GetDateTimeStr(row("BOX7").ToString))
                args(9) = New SQLiteParameter("@AmtDeterminedOption", CheckImportAmt(StringUtil.GetLeft(row("BOX8"), 16)))
                args(12) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                args(13) = New SQLiteParameter("@IsFinished", 1)
                args(14) = New SQLiteParameter("@ClientId", strClientid)
                args(15) = New SQLiteParameter("@IsVoid", 0)
                args(16) = New SQLiteParameter("@IsPrinted", 0)
                args(17) = New SQLiteParameter("@IsCorrected", 0)
                ' The account number, already reduced to letters and digits by ValidateExcelData,
                ' is stored at 20 characters.
                args(18) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(row("ACCOUNT_NO"), 20).Trim)
                args(19) = New SQLiteParameter("@FilerId", FilerId)
                DbUtils.ExecuteSqLiteNonQuery(DbConnString, QueryBuilder.CreateForm3922, args)
                MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Save Tax Data")

        End Try
        Return Nothing
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Builds an unsaved RecipientVm and IrsForm3922Vm from one row, using trimmed but uncut
    ''' recipient fields and the box values at their checked widths, and returns
    ''' Validator3922.ValidImport's result. ValidateExcelData expects each key to carry
    ''' comma-separated field names after a "|" and each value to be the message.
    ''' </summary>
    Private Function ValidateFields(ByVal drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipientVm As New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)
        Dim textInfo As Globalization.TextInfo = New Globalization.CultureInfo("en-US", False).TextInfo

        With recipientVm
            .TaxId = drImportedExcel("TIN").ToString.Trim
            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString.Trim
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString.Trim
            .PersonNameLast = drImportedExcel("LASTNAME").ToString.Trim
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString.Trim

            .EntityAddress = New AddressInfo
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString.Trim
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString.Trim
            .EntityAddress.City = drImportedExcel("CITY").ToString.Trim
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim
            .Phone.Number = drImportedExcel("PHONE").ToString.Trim

            ' US rows validate STATE and ZIP, and other rows validate the title-cased PROVINCE and
            ' POSTALCODE, the same split that Modify and Update use when storing.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim
                .EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim
            Else
                Dim strProvince As String = drImportedExcel("PROVINCE").ToString.ToLower.Trim
                .EntityAddress.StateOrProvince = textInfo.ToTitleCase(strProvince)
                .EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim
            End If
        End With

        Dim irsForm As New IrsForm3922Vm(recipientVm)
        With irsForm
            .Dategranted = GetDateTimeStr(drImportedExcel("BOX1").ToString)
            .DateExercised = GetDateTimeStr(drImportedExcel("BOX2").ToString)
            .AmtFmvGrant = StringUtil.GetLeft(drImportedExcel("BOX3"), 16)
            .AmtFmvExercise = StringUtil.GetLeft(drImportedExcel("BOX4"), 16)
            .AmtExercisePrice = StringUtil.GetLeft(drImportedExcel("BOX5"), 16)
            .NumberOfShares = StringUtil.GetLeft(drImportedExcel("BOX6"), 9).Trim
            .DateTransferred = GetDateTimeStr(drImportedExcel("BOX7").ToString)
            .AmtDeterminedOption = StringUtil.GetLeft(drImportedExcel("BOX8"), 16)
        End With
        MyMsg.FlushMemory()

        Dim validator3922 As New Validator3922()
        Return validator3922.ValidImport(irsForm)
    End Function
#End Region
End Class
