' Imports a 5498-ESA Excel template into a filer's records. A copy of the workbook is read into
' the base class table DtImportedExcel, and each row is validated. Rows with errors are copied
' into DtError and stored as ErrorExcel entities. The remaining rows become recipients and
' 5498-ESA form rows through SQLite queries. The "Error" column carries state between the steps.
' It first holds a validation message that starts with "Error |". Next it holds "1" for a clean
' row or "2" for a row that already has a recipient. Finally it holds the recipient id that Modify
' or Update writes and UpdateTaxForm reads. Each method relies on columns or values set by an
' earlier one, so GetExcelData must run before ValidateExcelData, and the error and save steps
' must follow it.
Imports System.IO
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports System.Data.SQLite
Imports LanraNix.TaxSoftware.Enums

''' <summary>
''' Worksheet importer for 5498-ESA. The table work, temp folder, database context and most helpers
''' come from BaseExcelImport; this class supplies the sheet name, the sizes, the validation rules
''' and the persistence queries.
''' </summary>
Public Class ExcelImport5498EsaVm
    Inherits BaseExcelImport

#Region "Declarations"
    ''' <summary>
    ''' Declared without a type, so the field is Object; the constructor stores the sheet name
    ''' string here.
    ''' </summary>
    Private _NameOfExcelWorksheet
    ''' <summary>
    ''' Also Object; it holds the integer 2, which is used in late-bound arithmetic when the row
    ''' count is computed and when rows are removed.
    ''' </summary>
    Private _CountOfInstructionRows
    Private _TotalColumns As Integer
    ''' <summary>
    ''' Shared, so every instance of this importer reads and writes the same message.
    ''' </summary>
    Private Shared _Message As String
    Private _CurrMdiHostVm As MdiHostVm
#End Region

#Region "Properties"
    ''' <summary>
    ''' Overrides the base property, so base code that reads the sheet name gets "5498ESA" from this
    ''' class.
    ''' </summary>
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
    Protected Property TotalColumns As Integer
        Get
            Return _TotalColumns
        End Get
        Set(value As Integer)
            _TotalColumns = value
        End Set
    End Property
    Public Shared Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal Value As String)
            _Message = Value
        End Set
    End Property
    ''' <summary>
    ''' Read through its backing field when RecipientVm objects are built in Modify, Update and
    ''' ValidateFields, so it must be set before those run.
    ''' </summary>
    Public Property CurrMdiHostVm() As MdiHostVm
        Get
            Return _CurrMdiHostVm
        End Get
        Set(ByVal Value As MdiHostVm)
            _CurrMdiHostVm = Value
        End Set
    End Property
#End Region

#Region "Constructors"
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        ' The same name also appears in error messages and is written into each row's FileType
        ' column.
        Me.NameOfExcelWorksheet = "5498ESA"
        ' Example: with 2 here, GetExcelData reads countOfRecords + 2 rows from the sheet.
        Me.CountOfInstructionRows = 2
        ' Number of sheet columns passed to ReadExcelFile.
        Me.TotalColumns = 17
    End Sub
#End Region
#Region "Functions and Subs"
    ''' <summary>
    ''' Intentionally left empty; this importer needs no extra settings beyond what the constructor
    ''' sets.
    ''' </summary>
    Protected Overrides Sub SetSettings()
    End Sub

    ''' <summary>
    ''' Looks up the code in lkupCountries. A match returns the code itself in upper case, not the
    ''' Name; for example "ca" becomes "CA" when a row with that Code exists. With no match,
    ''' FirstOrDefault yields Nothing and tmp.ToString throws, so the Catch returns "UN". A match
    ''' whose Name is empty also returns "UN", because VB treats an empty string as equal to
    ''' Nothing.
    ''' </summary>
    Public Function GetCountry(countryCode As String) As String
        'find the country from DB
        Try
            Dim tmp = (From form In Context.lkupCountries
                       Where form.Code = countryCode
                       Select form.Name).ToList.FirstOrDefault

            If tmp.ToString = Nothing Then
                Return "UN"
            Else
                Return countryCode.ToUpper
            End If
        Catch ex As Exception
            Return "UN"
        End Try
    End Function

    ''' <summary>
    ''' Works on a copy at TempFolderPath &amp; "excel.xlsx". It first opens that copy read-only
    ''' with the Open XML SDK, only to check the package Title, then reads the sheet through the
    ''' base ReadExcelFile. It returns String.Empty on success and a user message otherwise. On
    ''' success excelDataTable receives the result of DeleteExtraNum.
    ''' </summary>
    Public Overloads Overrides Function GetExcelData(ByVal excelFileLocation As String, ByVal countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        Dim errorStr As String = String.Empty
        Dim tmpFilePath As String = String.Empty
        Dim mDs As DataSet
        Try
            'Delete and recopy file
            If File.Exists(TempFolderPath & "excel.xlsx") Then
                File.Delete(TempFolderPath & "excel.xlsx")
            End If
            FileCopy(excelFileLocation, TempFolderPath & "excel.xlsx")
            tmpFilePath = (TempFolderPath & "excel.xlsx").ToString
            Dim s_DocumentForExcelTemplate As SpreadsheetDocument
            ' An unreadable or non-Open XML file fails here, before any rows are read, and gets
            ' its own message.
            Try
                s_DocumentForExcelTemplate = SpreadsheetDocument.Open(tmpFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            Dim strTitle As String = s_DocumentForExcelTemplate.PackageProperties.Title
            ' The package is closed right after reading Title, before ReadExcelFile opens the same
            ' temp file again.
            s_DocumentForExcelTemplate.Close()

            If strTitle IsNot Nothing Then
                ' The title must contain the SoftwareTaxYear text. A missing title and a title
                ' without it both return the same "get the template" message.
                If strTitle.ToString.Contains(SoftwareTaxYear) = True Then


                    ' Example: countOfRecords 50 gives TotalRows 52, which covers the records plus
                    ' the two instruction rows.
                    TotalRows = countOfRecords + CountOfInstructionRows

                    Try
                        ' Clearing first keeps rows from an earlier import in the same instance
                        ' from mixing with this file's rows.
                        DtImportedExcel.Clear()
                        ReadExcelFile(tmpFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a correct file."
                    Else
                        ' Order matters. Instruction rows go first, then the bookkeeping columns
                        ' are added that ValidateExcelData fills, then the DtError schema. The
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
            ' Cleanup of the temp copy. If the failure happened before tmpFilePath was set, Kill
            ' gets an empty path, and its error is ignored by the inner Catch.
            Try
                Kill(tmpFilePath)
            Catch ex1 As Exception
            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Finally runs on every return above as well, including the early message returns.
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns a message when the table is missing or has fewer than CountOfInstructionRows rows.
    ''' With the value 2, the loop runs only for i = 0, so only row 0 is removed. It walks backward,
    ''' so any removal leaves the lower indexes still pointing at the same rows. Exceptions are
    ''' swallowed and String.Empty is returned.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            If (DtImportedExcel Is Nothing) OrElse (DtImportedExcel.Rows.Count < CountOfInstructionRows) Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            'Remove the instruction rows

            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Adds ten bookkeeping columns to the import table. All are String except FilerId, which is
    ''' Integer. The check on "Error" keeps a second call on the same table from adding duplicate
    ''' columns, which DataColumnCollection would reject.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String


        If (DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        'Add new fields
        If Not DtImportedExcel.Columns.Contains("Error") Then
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

        Return String.Empty

    End Function
    ''' <summary>
    ''' Builds the eleven String columns that GetImportErrorData fills and SaveToErrorExcel reads
    ''' back by name. The "Error" check again guards against adding them twice.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If (DtImportedExcel Is Nothing) Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        'Add new fields
        If Not DtError.Columns.Contains("Error") Then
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
    ''' Deletes this filer's 5498-ESA rows through Delete5498EsaByFiler. Unlike the other steps
    ''' here, a failure is rethrown to the caller rather than shown in a message box.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim commandParameters(2) As SQLiteParameter
            commandParameters(1) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
            DbUtils.ExecuteSqLiteNonQuery(Me.DbConnString, QueryBuilder.Delete5498EsaByFiler, commandParameters)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' First pass: for each row, normalize the country, state and account fields, run
    ''' ValidateFields, and collect messages in the Error column. Second pass: drop rows marked
    ''' "Blank". Third pass: stamp default flag columns on the rows that remain. Returns
    ''' String.Empty, or the exception message after flagging the rows not yet validated.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Dim count As Integer
        Try
            Dim strTin As String
            Dim strAccNo As String
            For count = 0 To DtImportedExcel.Rows.Count - 1 Step 1
                ' Each row starts from the "Error |" prefix. GetImportErrorData later selects
                ' error rows by the first five characters being "Error".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                If DtImportedExcel.Rows(count)("COUNTRYCODE").ToString = String.Empty Then
                    ' A blank country defaults to "US". A non-blank code goes through GetCountry,
                    ' so an unknown code becomes "UN".
                    DtImportedExcel.Rows(count)("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(count)("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(count)("COUNTRYCODE").ToString)
                End If

                strTin = DtImportedExcel.Rows(count)("STATE").ToString.ToUpper
                DtImportedExcel.Rows(count)("STATE") = strTin

                strAccNo = DtImportedExcel.Rows(count)("ACCOUNT_NO").ToString.ToUpper
                ' The account number is uppercased before AlphaNumericOnly, and UpdateTaxForm
                ' later cuts the result to 20 characters.
                DtImportedExcel.Rows(count)("ACCOUNT_NO") = StringUtil.AlphaNumericOnly(strAccNo)

                Dim errList As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(count))
                For Each errMsg In errList
                    ' Keys carry the affected field names after a "|", separated by commas.
                    ' Example: key "k|TIN,ZIP" gives fields TIN and ZIP. The message is appended
                    ' once for each of those fields that exists as a column, so with both present
                    ' the text becomes "Error |msg|msg|". A key with no "|" throws, which sends
                    ' control to the Catch below.
                    Dim arrFields() = errMsg.Key.Split("|")(1).Split(",")
                    For Each itemFld In arrFields
                        If DtImportedExcel.Columns.Contains(itemFld) Then
                            StrValidationResult = errMsg.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(count)("Error") = StrErrorResult
                        End If
                    Next
                Next
                ' Only a row with no names and no validation error is treated as an empty sheet
                ' line. A nameless row that has errors stays and is reported as an error row.
                If DtImportedExcel.Rows(count)("FIRSTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(count)("LASTNAME").ToString = String.Empty AndAlso
                    DtImportedExcel.Rows(count)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(count)("Error") = "Blank"
                    DtImportedExcel.Rows(count)("TIN") = "Blank"
                    DtImportedExcel.Rows(count)("FIRSTNAME") = "Name_Missing"
                End If
                MyMsg.FlushMemory()
            Next

            ' Runs backward so RemoveAt does not shift rows that are still to be checked.
            For count = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(count)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(count)
                End If
            Next
            For count = 0 To DtImportedExcel.Rows.Count - 1 Step 1
                ' DataTable column lookup falls back to a case-insensitive match, so "IsVoid"
                ' reaches the "isVoid" column added in CreateImportDataTableFields.
                DtImportedExcel.Rows(count)("IsVoid") = 0
                DtImportedExcel.Rows(count)("IsCorrected") = 0
                DtImportedExcel.Rows(count)("TaxYear") = SoftwareTaxYear

                DtImportedExcel.Rows(count)("IsPrinted") = 0
                ' ClientId "1" is the marker that Modify, Update and UpdateTaxForm check before
                ' they act on a row.
                DtImportedExcel.Rows(count)("ClientId") = "1"
                DtImportedExcel.Rows(count)("IsEfile") = 0
                DtImportedExcel.Rows(count)("IsFinished") = 1
                DtImportedExcel.Rows(count)("FilerId") = Me.FilerId
                DtImportedExcel.Rows(count)("FileType") = Me.NameOfExcelWorksheet
            Next
            ' Only DefaultView is sorted. The Rows collection that the later methods loop over
            ' keeps its original order.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = count To DtImportedExcel.Rows.Count - 1
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies every row whose Error text begins with "Error" into DtError, mapping address fields
    ''' by country. Rows with an empty Error, meaning they passed validation, are skipped by the
    ''' length check. Failures are shown in a message box and String.Empty is still returned.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            DtError.Clear()
            Dim count As Integer
            ''Check if record has an error

            For count = 0 To DtImportedExcel.Rows.Count - 1 Step 1
                Dim rowError As String = DtImportedExcel.Rows(count)("Error").ToString
                If rowError.Length > 0 Then
                    If rowError.Substring(0, 5) = "Error" Then
                        Dim drError As DataRow = DtError.NewRow
                        drError("FilerId") = DtImportedExcel.Rows(count)("FilerId")
                        drError("TIN") = DtImportedExcel.Rows(count)("TIN").ToString
                        drError("FIRSTNAME") = DtImportedExcel.Rows(count)("FIRSTNAME").ToString
                        drError("LASTNAME") = DtImportedExcel.Rows(count)("LASTNAME").ToString
                        drError("ADDRESS1") = DtImportedExcel.Rows(count)("ADDRESS1").ToString
                        drError("ADDRESS2") = DtImportedExcel.Rows(count)("ADDRESS2").ToString
                        drError("CITY") = DtImportedExcel.Rows(count)("CITY").ToString
                        ' COUNTRYCODE was already normalized to upper case in ValidateExcelData.
                        ' Non-US rows put PROVINCE and POSTALCODE into the same STATE and ZIP
                        ' slots.
                        If DtImportedExcel.Rows(count)("COUNTRYCODE").ToString = "US" Then
                            drError("STATE") = DtImportedExcel.Rows(count)("STATE").ToString
                            drError("ZIP") = DtImportedExcel.Rows(count)("ZIP").ToString
                        Else
                            drError("STATE") = DtImportedExcel.Rows(count)("PROVINCE").ToString
                            drError("ZIP") = DtImportedExcel.Rows(count)("POSTALCODE").ToString
                        End If
                        drError("FileType") = DtImportedExcel.Rows(count)("FileType").ToString
                        drError("Error") = DtImportedExcel.Rows(count)("Error").ToString
                        DtError.Rows.Add(drError)
                    End If
                End If
            Next
            ' The caller receives a reference to DtError itself, so SaveToErrorExcel later reads
            ' the same rows the caller sees.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty

    End Function

    ''' <summary>
    ''' Removes every row that still carries a validation message and marks the rest "1". It then
    ''' marks a row "2" when a recipient with the same filer and "TIN FIRSTNAME LASTNAME" number
    ''' already exists. The removal loop is outside the Try, so its errors reach the caller.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        Dim countIG As Integer
        ' Backward loop for the same reason as in ValidateExcelData: RemoveAt shifts the later
        ' rows.
        For countIG = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If DtImportedExcel.Rows(countIG)("Error").ToString <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(countIG)
            End If
        Next
        For countIG = 0 To DtImportedExcel.Rows.Count - 1 Step 1
            ' "1" means the row passed validation and has no recipient yet. Modify and Update act
            ' only on this value.
            DtImportedExcel.Rows(countIG)("Error") = "1"
        Next

        Try
            Dim strTin As String
            Dim strFn As String
            Dim strLn As String
            Dim count As Integer
            For count = 0 To DtImportedExcel.Rows.Count - 1 Step 1

                strTin = DtImportedExcel.Rows(count)("TIN").ToString
                strFn = DtImportedExcel.Rows(count)("FIRSTNAME").ToString
                strLn = DtImportedExcel.Rows(count)("LASTNAME").ToString

                ' The parts are not trimmed one by one, so only the ends are trimmed below.
                ' Example: TIN "111", FIRSTNAME "", LASTNAME "Roe" gives "111  Roe" with two inner
                ' spaces.
                Dim fullName As String = strTin & " " & strFn & " " & strLn

                fullName = fullName.Trim()
                Dim cmdParam(2) As SQLiteParameter
                cmdParam(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(count)("FilerId").ToString)
                cmdParam(1) = New SQLiteParameter("@Number", fullName)
                Dim dsRecipientByNum As DataSet = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, cmdParam)
                If dsRecipientByNum.Tables(0).Rows.Count > 0 Then
                    ' "2" means a recipient with this number already exists for the filer, so
                    ' Modify and Update pass the row by.
                    DtImportedExcel.Rows(count)("Error") = "2"
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes this filer's previous ErrorExcel rows, saves that deletion, then inserts one
    ''' ErrorExcel per DtError row. The deletion runs outside the Try, so its failure reaches the
    ''' caller.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Context.ErrorExcels.RemoveRange(From x In Context.ErrorExcels Where x.FilerId = Me.FilerId)
        Context.SaveChanges()
        Try
            Dim count As Integer = DtError.Rows.Count - 1
            Dim GroupNum As Integer = 0
            Dim errExcel As ErrorExcel
            ' Walks DtError backward while GroupNum counts up. With 3 rows, row index 2 gets
            ' RecordCountPerFiler 1 and row index 0 gets 3.
            For count = DtError.Rows.Count - 1 To 0 Step -1
                GroupNum += 1
                errExcel = New ErrorExcel
                errExcel.FilerId = Me.CurrFilerVm.Id.ToString
                errExcel.RecordCountPerFiler = GroupNum
                errExcel.TaxId = DtError.Rows(count)("TIN").ToString
                errExcel.FirstName = DtError.Rows(count)("FIRSTNAME").ToString
                errExcel.LastName = DtError.Rows(count)("LASTNAME").ToString
                errExcel.Address1 = DtError.Rows(count)("ADDRESS1").ToString
                errExcel.Address2 = DtError.Rows(count)("ADDRESS2").ToString
                errExcel.City = DtError.Rows(count)("CITY").ToString
                errExcel.State = DtError.Rows(count)("STATE").ToString
                errExcel.Zip = DtError.Rows(count)("ZIP").ToString
                errExcel.FileType = DtError.Rows(count)("FileType").ToString
                errExcel.ValidationError = DtError.Rows(count)("Error").ToString

                ' Each record is added and saved in its own short-lived context. A failure partway
                ' leaves the earlier records saved, and the Catch stops the rest.
                Using rgContext As New TaxSoftwareDBModelContainer
                    rgContext.ErrorExcels.Add(errExcel)
                    If rgContext.ChangeTracker.HasChanges Then
                        rgContext.SaveChanges()
                    End If
                End Using

            Next
            MyMsg.FlushMemory()
            DtError.Dispose()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' For each row with Error "1" and ClientId "1", fills a RecipientVm from fields cut to their
    ''' maximum lengths. It then looks for an existing recipient by filer and "TIN FIRSTNAME
    ''' LASTNAME" number. If none is found, it looks for a recipient entity by encrypted TIN, names
    ''' and filer, renames that entity through UpdateRecipient, and saves through recipient.Update.
    ''' errList is replaced by each row's Update result. Nothing is returned when the final list is
    ''' empty.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errList As New Dictionary(Of String, String)
        Dim strFullName As String
        Dim drowImportedExcel As Object
        Dim strPrimaryCoR As String
        Dim tmpProvinceName As String
        Dim culture = New System.Globalization.CultureInfo("en-US", False)
        Dim textInfo = culture.TextInfo

        Try
            Dim i As Integer = 0
            For Each drowImportedExcel In DtImportedExcel.Rows
                If drowImportedExcel("Error") = "1" AndAlso drowImportedExcel("ClientId") = "1" Then
                    ' The TIN is cut to its first 11 characters and used both as TaxId and as the
                    ' first part of the recipient number.
                    strPrimaryCoR = StringUtil.GetLeft(drowImportedExcel("TIN"), 11).Trim()
                    Dim recipient As New RecipientVm(Me._CurrMdiHostVm, Me.CurrFilerVm, 0)
                    With recipient
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drowImportedExcel("ADDRESS1"), 40).Trim()
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drowImportedExcel("ADDRESS2"), 40).Trim()
                        .EntityAddress.City = StringUtil.GetLeft(drowImportedExcel("CITY"), 40).Trim()
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(drowImportedExcel("COUNTRYCODE"), 2)).Trim
                        ' The branch compares the first two characters in lower case, so "US" and
                        ' "us" both take the state and ZIP path.
                        If StringUtil.GetLeft(drowImportedExcel("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(drowImportedExcel("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drowImportedExcel("ZIP"), 10).Trim
                        Else
                            ' Example: "BRITISH COLUMBIA" becomes "british columbia" here, and
                            ' ToTitleCase then gives "British Columbia". That value and the
                            ' upper-case country code go to the base GetProvince.
                            tmpProvinceName = StringUtil.GetLeft(drowImportedExcel("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(drowImportedExcel("CountryCode"), 2).ToUpper, textInfo.ToTitleCase(tmpProvinceName))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drowImportedExcel("POSTALCODE"), 15).Trim
                        End If

                        .Phone.Number = StringUtil.GetLeft(drowImportedExcel("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(drowImportedExcel("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim
                        ' The middle name is kept to one character and the suffix to three.
                        .PersonNameMiddle = StringUtil.GetLeft(drowImportedExcel("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drowImportedExcel("SUFFIX"), 3).Trim
                        ' Same "TIN FIRSTNAME LASTNAME" shape as the keys in DeleteExcelErrorData
                        ' and PrepareData, but built from the cut values.
                        strFullName = strPrimaryCoR & " " & StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim & " " & StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim
                        .Description = strFullName.Trim
                    End With
                    strFullName = strFullName.Trim()
                    Dim cmdParam(2) As SQLiteParameter
                    cmdParam(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    cmdParam(1) = New SQLiteParameter("@Number", strFullName)
                    Dim dsRecipientByNum As DataTable = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, cmdParam).Tables(0)
                    If dsRecipientByNum.Rows.Count > 0 Then
                        ' From here the Error column holds the recipient id, column 0 of the
                        ' result. UpdateTaxForm reads it as the form's RecipientId.
                        drowImportedExcel("Error") = dsRecipientByNum.Rows(0)(0)
                        recipient.Id = dsRecipientByNum.Rows(0)(0)
                        recipient.BusinessEntityId = dsRecipientByNum.Rows(0)(1)
                        errList = recipient.Update()
                        dsRecipientByNum.Dispose()
                    Else
                        Dim cmdParamRecipient(5) As SQLiteParameter
                        ' The query receives the encrypted TIN, not the plain value, together with
                        ' the cut first and last names and the filer id.
                        cmdParamRecipient(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(strPrimaryCoR))
                        cmdParamRecipient(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim)
                        cmdParamRecipient(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim)
                        cmdParamRecipient(3) = New SQLiteParameter("@FilerId", recipient.ParentFilerVm.Id)

                        Dim dsRecipientEntityId As DataSet = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, cmdParamRecipient)
                        ' When no entity matches, Error keeps "1" and recipient.Id keeps the 0
                        ' from the constructor before recipient.Update runs.
                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim cmdParamUdtRecp(2) As SQLiteParameter
                            cmdParamUdtRecp(0) = New SQLiteParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            cmdParamUdtRecp(1) = New SQLiteParameter("@FullName", strFullName)
                            ' UpdateRecipient's first result cell becomes both the row's Error
                            ' value and recipient.Id. BusinessEntityId comes from the earlier
                            ' entity lookup.
                            Dim dsRecipientId As DataSet = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.UpdateRecipient, cmdParamUdtRecp)
                            drowImportedExcel("Error") = dsRecipientId.Tables(0).Rows(0)(0)
                            recipient.Id = dsRecipientId.Tables(0).Rows(0)(0)
                            recipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                            dsRecipientEntityId.Tables(0).Dispose()
                            dsRecipientId.Tables(0).Dispose()
                        End If
                        errList = recipient.Update()
                    End If
                    i += 1
                    MyMsg.FlushMemory()
                End If
            Next
            Using rgContext As New TaxSoftwareDBModelContainer
                rgContext.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If errList.Count > 0 Then
            Return errList
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' This body matches Modify. Any change to one should be checked against the other.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errList As New Dictionary(Of String, String)
        Dim strFullName As String
        Dim drowImportedExcel As Object
        Dim strPrimaryCoR As String
        Dim tmpProvinceName As String
        Dim culture = New System.Globalization.CultureInfo("en-US", False)
        Dim textInfo = culture.TextInfo

        Try
            Dim i As Integer = 0
            For Each drowImportedExcel In DtImportedExcel.Rows
                ' Same filter as Modify: rows left at "2" by DeleteExcelErrorData, or without the
                ' ClientId marker, are passed by untouched.
                If drowImportedExcel("Error") = "1" AndAlso drowImportedExcel("ClientId") = "1" Then
                    strPrimaryCoR = StringUtil.GetLeft(drowImportedExcel("TIN"), 11).Trim()
                    Dim recipient As New RecipientVm(Me._CurrMdiHostVm, Me.CurrFilerVm, 0)
                    With recipient
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(drowImportedExcel("ADDRESS1"), 40).Trim()
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(drowImportedExcel("ADDRESS2"), 40).Trim()
                        .EntityAddress.City = StringUtil.GetLeft(drowImportedExcel("CITY"), 40).Trim()
                        .EntityAddress.CountryCode = UCase(StringUtil.GetLeft(drowImportedExcel("COUNTRYCODE"), 2)).Trim
                        If StringUtil.GetLeft(drowImportedExcel("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = UCase(StringUtil.GetLeft(drowImportedExcel("STATE"), 2)).Trim
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drowImportedExcel("ZIP"), 10).Trim
                        Else
                            tmpProvinceName = StringUtil.GetLeft(drowImportedExcel("Province"), 25).ToLower.Trim
                            .EntityAddress.StateOrProvince = GetProvince(StringUtil.GetLeft(drowImportedExcel("CountryCode"), 2).ToUpper, textInfo.ToTitleCase(tmpProvinceName))
                            .EntityAddress.PostalCode = StringUtil.GetLeft(drowImportedExcel("POSTALCODE"), 15).Trim
                        End If
                        .Phone.Number = StringUtil.GetLeft(drowImportedExcel("PHONE"), 15).Trim
                        .TaxId = StringUtil.GetLeft(drowImportedExcel("TIN"), 11).Trim
                        .PersonNameLast = StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim
                        .PersonNameFirst = StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim
                        .PersonNameMiddle = StringUtil.GetLeft(drowImportedExcel("MIDNAME"), 1).Trim
                        .PersonNameSuffix = StringUtil.GetLeft(drowImportedExcel("SUFFIX"), 3).Trim
                        ' The number built here must keep the same shape as in Modify, because
                        ' both look up GetRecipientIdByFilerAndNo with it.
                        strFullName = strPrimaryCoR & " " & StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim & " " & StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim
                        .Description = strFullName.Trim
                    End With
                    strFullName = strFullName.Trim()
                    Dim cmdParam(2) As SQLiteParameter
                    cmdParam(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    cmdParam(1) = New SQLiteParameter("@Number", strFullName)
                    Dim dsRecipientByNum As DataTable = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, cmdParam).Tables(0)
                    If dsRecipientByNum.Rows.Count > 0 Then
                        drowImportedExcel("Error") = dsRecipientByNum.Rows(0)(0)
                        recipient.Id = dsRecipientByNum.Rows(0)(0)
                        recipient.BusinessEntityId = dsRecipientByNum.Rows(0)(1)
                        ' As in Modify, errList is replaced by this row's result, so only the last
                        ' processed row's errors reach the caller.
                        errList = recipient.Update()
                        dsRecipientByNum.Dispose()
                    Else
                        Dim cmdParamRecipient(5) As SQLiteParameter
                        cmdParamRecipient(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(strPrimaryCoR))
                        cmdParamRecipient(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(drowImportedExcel("FIRSTNAME"), 40).Trim)
                        cmdParamRecipient(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(drowImportedExcel("LASTNAME"), 40).Trim)
                        cmdParamRecipient(3) = New SQLiteParameter("@FilerId", recipient.ParentFilerVm.Id)

                        Dim dsRecipientEntityId As DataSet = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, cmdParamRecipient)
                        If dsRecipientEntityId.Tables(0).Rows.Count > 0 Then
                            Dim cmdParamUdtRecp(2) As SQLiteParameter
                            cmdParamUdtRecp(0) = New SQLiteParameter("@RecipientEntityId", dsRecipientEntityId.Tables(0).Rows(0)(0))
                            cmdParamUdtRecp(1) = New SQLiteParameter("@FullName", strFullName)
                            Dim dsRecipientId As DataSet = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.UpdateRecipient, cmdParamUdtRecp)
                            drowImportedExcel("Error") = dsRecipientId.Tables(0).Rows(0)(0)
                            recipient.Id = dsRecipientId.Tables(0).Rows(0)(0)
                            recipient.BusinessEntityId = dsRecipientEntityId.Tables(0).Rows(0)(0)
                            dsRecipientEntityId.Tables(0).Dispose()
                            dsRecipientId.Tables(0).Dispose()
                        End If
                        errList = recipient.Update()
                    End If
                    i += 1
                    MyMsg.FlushMemory()
                End If
            Next
            Using rgContext As New TaxSoftwareDBModelContainer
                rgContext.SaveChanges()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try
        If errList.Count > 0 Then
            Return errList
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' For every row, trims TIN and the names separately and builds the same "TIN FIRSTNAME
    ''' LASTNAME" number. When a recipient exists for this filer, the row's Error is set to that
    ''' recipient's id. Rows without a match keep their current Error value. Failures are shown in a
    ''' message box.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Try

            Dim count As Integer
            For count = 0 To DtImportedExcel.Rows.Count - 1 Step 1

                Dim strTin As String = DtImportedExcel(count)("TIN").ToString.Trim()
                Dim strFn As String = DtImportedExcel(count)("FIRSTNAME").ToString.Trim()
                Dim strLn As String = DtImportedExcel(count)("LASTNAME").ToString.Trim()

                ' Because each part is trimmed first, " 111 ", "Jo", "Roe" gives "111 Jo Roe".
                ' DeleteExcelErrorData builds the same key from untrimmed parts.
                Dim fullName As String = strTin & " " & strFn & " " & strLn

                fullName = fullName.Trim()
                Dim dsRecipientByNum As DataTable
                Dim cmdParam(2) As SQLiteParameter
                cmdParam(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                cmdParam(1) = New SQLiteParameter("@Number", fullName)
                dsRecipientByNum = DbUtils.ExecuteSqLiteDataset(Me.DbConnString, QueryBuilder.GetRecipientIdByFilerAndNo, cmdParam).Tables(0)
                If dsRecipientByNum.Rows.Count > 0 Then
                    DtImportedExcel(count)("Error") = dsRecipientByNum.Rows(0)(0)
                    dsRecipientByNum.Dispose()
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Inserts one 5498-ESA form per row whose ClientId is "1", using the recipient id held in the
    ''' Error column. Each form gets the next ClientId number for that recipient. It always returns
    ''' Nothing, and a failure shows a message and stops the remaining rows.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            Dim drowImportedExcel As Object
            For Each drowImportedExcel In DtImportedExcel.Rows
                ' A row whose validation did not finish has no ClientId "1", so Modify and
                ' Update passed it by and its Error still holds the status "1" or "2", not a
                ' recipient id: it gets no form.
                If drowImportedExcel("ClientId").ToString <> "1" Then Continue For

                ' The Error text is converted to Integer implicitly. A non-numeric value throws
                ' here and ends the loop through the Catch.
                Dim lRecId As Integer = Trim(drowImportedExcel("Error").ToString())

                ' Takes the ClientId of the recipient's newest form, by highest Id. Example:
                ' newest ClientId "3" makes this form "4". With no earlier form the value is "1".
                Dim clientNum As String = (From form In Context.IrsFormData5498Esa
                                           Where form.RecipientId = lRecId
                                           Order By form.Id Descending
                                           Take 1
                                           Select form.ClientId).FirstOrDefault()
                If String.IsNullOrWhiteSpace(clientNum) Then
                    clientNum = "1"
                Else
                    ' Integer.Parse throws if the stored ClientId is not numeric, which also ends
                    ' the loop.
                    clientNum = (Integer.Parse(clientNum) + 1).ToString
                End If

                Dim commandParameters(12) As SQLiteParameter
                commandParameters(0) = New SQLiteParameter("@IsEFIle", 0)
                commandParameters(1) = New SQLiteParameter("@RecipientId", CInt(Trim(drowImportedExcel("Error").ToString())))
                ' Amounts are cut to 16 characters before CheckImportAmt, the same length
                ' that ValidateFields validated.
                commandParameters(2) = New SQLiteParameter("@AmtESA", Me.CheckImportAmt(StringUtil.GetLeft(drowImportedExcel("BOX1"), 16)))
                commandParameters(3) = New SQLiteParameter("@AmtRollover", Me.CheckImportAmt(StringUtil.GetLeft(drowImportedExcel("BOX2"), 16)))
                commandParameters(4) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                commandParameters(5) = New SQLiteParameter("@IsFinished", 1)
                commandParameters(6) = New SQLiteParameter("@ClientId", clientNum)
                commandParameters(7) = New SQLiteParameter("@IsVoid", 0)
                commandParameters(8) = New SQLiteParameter("@IsPrinted", 0)
                commandParameters(9) = New SQLiteParameter("@IsCorrected", 0)
                ' ACCOUNT_NO was already reduced to upper-case letters and digits in
                ' ValidateExcelData; here it is cut to 20 characters.
                commandParameters(10) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(drowImportedExcel("ACCOUNT_NO"), 20).Trim)
                commandParameters(11) = New SQLiteParameter("@FilerId", Me.FilerId)
                ' Each form is inserted in its own command, so forms inserted before a failure
                ' stay in the database.
                DbUtils.ExecuteSqLiteNonQuery(Me.DbConnString, QueryBuilder.CreateForm5498Esa, commandParameters)
                MyMsg.FlushMemory()
            Next
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds a RecipientVm and an IrsForm5498EsaVm from the row's trimmed values and returns
    ''' Validator5498Esa.ValidImport's dictionary. ValidateExcelData reads that dictionary's keys as
    ''' "prefix|FIELD,FIELD". Unlike Modify, the text fields are not cut to length, and a non-US
    ''' province is only title-cased, not passed through GetProvince.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        Dim recipient As New RecipientVm(Me._CurrMdiHostVm, CurrFilerVm, 0)
        Dim culture = New System.Globalization.CultureInfo("en-US", False)
        Dim textInfo = culture.TextInfo

        Dim tmpProvinceName As String
        With recipient
            .TaxId = drImportedExcel("TIN").ToString().Trim()

            .PersonNameFirst = drImportedExcel("FIRSTNAME").ToString().Trim()
            .PersonNameMiddle = drImportedExcel("MIDNAME").ToString().Trim()
            .PersonNameLast = drImportedExcel("LASTNAME").ToString().Trim()
            .PersonNameSuffix = drImportedExcel("SUFFIX").ToString().Trim()
            ' A fresh AddressInfo replaces the recipient's address before the address fields are
            ' set.
            .EntityAddress = New AddressInfo()
            .EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString().Trim()
            .EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString().Trim()
            .EntityAddress.City = drImportedExcel("CITY").ToString().Trim()
            .EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString.Trim()
            .Phone.Number = drImportedExcel("PHONE").ToString.Trim()
            ' The country is compared in upper case, so a lower-case code still takes the US path.
            If UCase(.EntityAddress.CountryCode) = "US" Then
                .EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString.Trim()
                .EntityAddress.PostalCode = drImportedExcel("ZIP").ToString.Trim()
            Else
                tmpProvinceName = drImportedExcel("PROVINCE").ToString.ToLower.Trim()
                .EntityAddress.StateOrProvince = textInfo.ToTitleCase(tmpProvinceName)
                .EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString.Trim()
            End If

        End With

        Dim irsForm As New IrsForm5498EsaVm(recipient)
        ' Both box amounts are cut to 16 characters, the same length UpdateTaxForm passes to
        ' CheckImportAmt.
        irsForm.Esa = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 16)
        irsForm.Rollover = StringUtil.GetLeft(drImportedExcel("BOX2").ToString(), 16)
        MyMsg.FlushMemory()
        Dim validator As New Validator5498Esa
        Return validator.ValidImport(irsForm)
    End Function

#End Region

End Class
