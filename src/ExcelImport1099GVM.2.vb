' Imports 1099-G records from a spreadsheet template into the filer's local database. GetExcelData
' copies the workbook to a temporary file, checks that its package Title contains SoftwareTaxYear
' and reads the sheet into the inherited DtImportedExcel. ValidateExcelData then normalises each
' row and writes validator messages into its Error column. GetImportErrorData and SaveToErrorExcel
' copy failing rows into DtError and the ErrorExcels table, and DeleteExcelErrorData drops those
' rows and marks the rest "1" or "2". Modify or Update create recipients and overwrite Error with
' the recipient id, which UpdateTaxForm reads back to insert each form, so the Error column
' changes meaning as these calls run in this order.
Imports System.IO
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml
Imports System.Data.Entity
Imports System.ComponentModel
Imports EntityState = System.Data.Entity.EntityState
Imports LanraNix.TaxSoftware.ViewModel.ExcelUtil
Imports System.Data.SQLite
''' <summary>
''' Works on inherited state: DtImportedExcel, DtError, FilerId, CurrFilerVm, DBConnString,
''' tempFolderPath and _Context, none of which is declared here. The sheet layout values below are
''' fixed by the constructor.
''' </summary>
Public Class ExcelImport1099GVM
    Inherits _BaseExcelImport

    Dim _vm As FilerVm
    WriteOnly Property SetVmFiler() As FilerVm
        Set(value As FilerVm)
            _vm = value
        End Set
    End Property

    ''' <summary>
    ''' Passed to every RecipientVM that Modify, Update and ValidateFields construct.
    ''' </summary>
    Private _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' The setter takes Object and assigns it to an MdiHostVM field, so the conversion happens at
    ''' run time. A value of another type throws InvalidCastException here rather than failing to
    ''' compile.
    ''' </summary>
    WriteOnly Property SetVmMdiHost() As Object
        Set(value As Object)
            _currMdiHostVm = value
        End Set
    End Property

    Private _currRecipientVm As RecipientVM
    WriteOnly Property SetVmRecipient() As RecipientVM
        Set(value As RecipientVM)
            _currRecipientVm = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the worksheet name, which the constructor sets to "1099G". The same value is written
    ''' into each row's FileType column and into the wrong-template message. It is declared as
    ''' Object, so the string concatenation that uses it in GetExcelData is resolved at run time.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object
        Set(value As Object)
            _NameOfExcelWorksheet = value
        End Set
        Get
            Return _NameOfExcelWorksheet
        End Get
    End Property
    Private _NameOfExcelWorksheet As Object
    ''' <summary>
    ''' Number of leading sheet rows that hold instructions rather than records. GetExcelData reads
    ''' that many extra rows, and RemoveImportInstructionRows deletes them again.
    ''' </summary>
    Protected Property CountOfInstructionRows() As Object
        Get
            Return _CountOfInstructionRows
        End Get
        Set(value As Object)
            _CountOfInstructionRows = value
        End Set
    End Property
    Private _CountOfInstructionRows As Object

    ''' <summary>
    ''' Header range of the template. Together with StartCell and TotalColumns it describes the A to
    ''' AE layout set in the constructor.
    ''' </summary>
    Protected Property FirstRow() As String
        Get
            Return _FirstRow
        End Get
        Set(value As String)
            _FirstRow = value
        End Set
    End Property
    Private _FirstRow As String

    Protected Property StartCell() As String
        Get
            Return _StartCell
        End Get
        Set(value As String)
            _StartCell = value
        End Set
    End Property
    Private _StartCell As String

    Protected Property EndCell() As String
        Get
            Return _EndCell
        End Get
        Set(value As String)
            _EndCell = value
        End Set
    End Property
    Private _EndCell As String

    ''' <summary>
    ''' Passed to ImportExcel as the number of columns read per row.
    ''' </summary>
    Protected Property TotalColumns() As Integer
        Get
            Return _TotalColumns
        End Get
        Set(value As Integer)
            _TotalColumns = value
        End Set
    End Property
    Private _TotalColumns As Integer
    ''' <summary>
    ''' Fixes the template layout: one instruction row and 31 columns, which is the width of A1:AE1
    ''' (A to Z gives 26, and AA to AE adds 5).
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
        NameOfExcelWorksheet = "1099G"
        CountOfInstructionRows = 1
        FirstRow = "A1:AE1"
        StartCell = "A1"
        TotalColumns = 31
    End Sub
    ''' <summary>
    ''' Left empty; every layout value is assigned in the constructor instead.
    ''' </summary>
    Protected Overrides Sub SetSettings()

    End Sub

    ''' <summary>
    ''' Returns a message for the user, or an empty string when the data was loaded. An
    ''' unexpected exception is shown in a message box and its message is returned.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, CountOfRecordsRequested As Integer, ByRef excelDataTable As DataTable) As String
        ' Stays empty until the copy is made. If copying fails, the Kill in the outer Catch gets
        ' an empty path and its error is swallowed.
        Dim ExcelStoredLocation As String = String.Empty



        Try
            ' The import reads a private copy at tempFolderPath + "excel.xlsx", so the reader
            ' never opens the user's workbook. An earlier copy is deleted first so that the file
            ' read is the one just chosen.
            If IO.File.Exists(tempFolderPath + "excel.xlsx") Then
                IO.File.Delete(tempFolderPath + "excel.xlsx")
            End If
            FileSystem.FileCopy(excelFileLocation, tempFolderPath + "excel.xlsx")
            ExcelStoredLocation = tempFolderPath + "excel.xlsx"
            Dim dd As SpreadsheetDocument
            ' Opened read-only just to read the package properties. A file that is not a valid
            ' package returns the message before any rows are read.
            Try
                dd = SpreadsheetDocument.Open(ExcelStoredLocation, False)
            Catch ex As Exception
                Return "This Excel file is not a corrrect file."
            End Try
            ' The package Title serves as the template marker. A workbook whose Title is missing,
            ' or does not contain SoftwareTaxYear as text, is rejected with the get-the-template
            ' message.
            Dim templateVersion = dd.PackageProperties.Title
            If Not (templateVersion Is Nothing) Then
                ' Closed before ImportExcel opens the same file again.
                dd.Close()


                If templateVersion.ToString().Contains(SoftwareTaxYear) Then
                    ' The read range covers the requested records plus the instruction rows; for
                    ' example, 50 requested records with one instruction row reads 51 rows.
                    TotalRows = CountOfRecordsRequested + CountOfInstructionRows
                    Try
                        ' Clear removes rows left by an earlier import but not its columns.
                        ' CreateImportDataTableFields checks for the Error column so that a second
                        ' import does not add its columns twice.
                        DtImportedExcel.Clear()
                        ImportExcel(ExcelStoredLocation, NameOfExcelWorksheet, TotalColumns, TotalRows)

                    Catch ex As Exception
                        ' Any failure inside ImportExcel is reported as a wrong template, whatever
                        ' its cause.
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try
                    ' Zero rows after reading means nothing usable was found in the sheet, so the
                    ' file is rejected.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return "This Excel file is not a corrrect file."
                    End If
                    ' The order matters: the instruction row is removed before the bookkeeping
                    ' columns are added and before DeleteExtraNum runs. The table DeleteExtraNum
                    ' returns is what the caller receives through excelDataTable.
                    RemoveImportInstructionRows()
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    ' Reached when the Title exists but does not contain SoftwareTaxYear.
                    Return "Please get the template and try again."
                End If
            Else
                dd.Close()
                Return "Please get the template and try again."
            End If

        Catch ex As Exception
            ' The outer handler tries to delete the temporary copy and ignores any failure to do
            ' so. It then shows the message and also returns it.
            Try
                Kill(ExcelStoredLocation)
            Catch exp As Exception

            End Try
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
            Return ex.Message
        Finally
            ' Runs after every exit from the Try, including the early Return statements.
            MyMsg.FlushMemory()

        End Try

        Return String.Empty
    End Function
    ''' <summary>
    ''' Looks the code up in lkupCountries and returns the code it was given. A code present in the
    ''' table comes back unchanged. For an unknown code, FirstOrDefault yields Nothing, its ToString
    ''' throws, and the Catch returns an empty string; a database error also gives an empty string.
    ''' </summary>
    Public Function GetCountry(CountryCode As String) As String
        Try
            Using db = New TaxSoftwareDBModelContainer()
                Dim query = db.lkupCountries.Where(Function(form) form.Code = CountryCode).Select(Function(form) form.Name).FirstOrDefault.ToString
                Return CountryCode
            End Using


        Catch e As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Rows are removed from the highest index down so the lower indexes stay valid; with
    ''' CountOfInstructionRows = 1 the one instruction row is removed. Every exception here,
    ''' including the one from Kill, is swallowed and the method returns empty.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String


        Try
            ' Returns a message when the table is missing or has fewer rows than the instruction
            ' count, for example an empty sheet; nothing is removed in that case.
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If
            For index As Integer = CountOfInstructionRows - 1 To 0 Step -1
                DtImportedExcel.Rows.RemoveAt(index)
            Next
            ' The temporary copy is deleted here, after its rows are already in memory.
            Kill(tempFolderPath + "excel.xlsx")
        Catch e As Exception

        End Try

        Return String.Empty

    End Function
    Protected Overrides Function CreateImportDataTableFields() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If
        ' The Error column acts as the marker for the whole set: all ten columns are added
        ' together, so a table that already has it is left alone. FilerId is the only Integer
        ' column. The flag columns are String, so the numbers ValidateExcelData writes are stored
        ' as text, and the ClientId test in Modify and Update compares against the string "1".
        If Not DtImportedExcel.Columns.Contains("Error") Then
            With DtImportedExcel
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "Error",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "ClientId",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "isVoid",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "IsCorrected",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "TaxYear",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "IsPrinted",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "IsEfile",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "IsFinished",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "FilerId",
                                           .DataType = GetType(Integer)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "FileType",
                                           .DataType = GetType(String)
                                        })

            End With
        End If


        Return String.Empty
    End Function
    Protected Overrides Function CreateImportDataErrors() As String
        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If
        ' Uses the same marker rule as the import table. These twelve columns are the ones
        ' GetImportErrorData fills and SaveToErrorExcel reads. FilerId is String here, so the
        ' Integer FilerId from the import table is stored as text.
        If Not DtError.Columns.Contains("Error") Then
            With DtError
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "FilerId",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "TIN",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "FIRSTNAME",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "LASTNAME",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "NAME2",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "ADDRESS1",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "ADDRESS2",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "CITY",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "STATE",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "ZIP",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "FileType",
                                           .DataType = GetType(String)
                                        })
                .Columns.Add(New DataColumn With {
                                           .ColumnName = "Error",
                                           .DataType = GetType(String)
                                        })
            End With
        End If

        Return String.Empty
    End Function
    ''' <summary>
    ''' Removes every stored 1099-G for the current FilerId. A failure is passed on to the caller.
    ''' </summary>
    Public Overrides Sub DeleteData()
        Try
            Dim sqlParamsDelete1099g(2) As SQLiteParameter
            sqlParamsDelete1099g(0) = New SQLiteParameter("@FilerId", FilerId)
            ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.Delete1099GByFiler, sqlParamsDelete1099g)

        Catch ex As Exception
            ' Throw with no operand rethrows the same exception with its original stack trace.
            Throw
        End Try
    End Sub
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        Try
            Dim CountryValue As String
            ' Each row goes through the same steps. The buffer restarts at "Error |"; country,
            ' state, account number and box 8 are normalised; ValidateFields runs; and its
            ' messages are appended to the row's Error value.
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")

                ' An empty country becomes "US". Any other code goes through GetCountry, which
                ' keeps a code found in lkupCountries and blanks one that is not. A blank code
                ' later makes ValidateFields use "UN" with the PROVINCE and POSTALCODE columns.
                If DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString() = String.Empty Then
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = "US"
                Else
                    DtImportedExcel.Rows(i).Item("COUNTRYCODE") = GetCountry(DtImportedExcel.Rows(i).Item("COUNTRYCODE").ToString())

                End If
                ' Despite its name, CountryValue carries the upper-cased STATE value.
                CountryValue = DtImportedExcel.Rows(i).Item("STATE").ToString().ToUpper()
                DtImportedExcel.Rows(i).Item("STATE") = CountryValue

                Dim AccountNumberValue As String = DtImportedExcel.Rows(i).Item("ACCOUNT_NO").ToString().ToUpper()
                Dim AccountNoResults As String = StringUtil.AlphaNumericOnly(AccountNumberValue)
                'Update account value to filtering characters from account no
                DtImportedExcel.Rows(i).Item("ACCOUNT_NO") = AccountNoResults

                Dim Box8Value As String = DtImportedExcel.Rows(i).Item("BOX8").ToString().ToUpper()
                ' BOX8 is replaced by whatever ExcelUtil.BooleanCheck returns for the upper-cased
                ' text. UpdateTaxForm later maps that stored text to "0" or "1".
                Dim Box8Result As String = ExcelUtil.BooleanCheck(Box8Value)
                DtImportedExcel.Rows(i).Item("BOX8") = Box8Result

                ' Each key of the returned dictionary carries the affected column names after a
                ' "|", separated by commas; each value is the message.
                Dim excelPropertiesWithinError As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(i))

                For Each pair As KeyValuePair(Of String, String) In excelPropertiesWithinError
                    Dim vFields As String()
                    ' A key without "|" makes index 1 fail, and the outer Catch then stops
                    ' validation for every remaining row.
                    vFields = pair.Key.Split("|")(1).Split(",")

                    For Each vField As String In vFields
                        ' The message is appended once for each listed field that exists as a
                        ' column. For a key ending "|TIN,ZIP" with message "bad", Error becomes
                        ' "Error |bad|bad|". Fields that are not columns add nothing, and a row
                        ' with no matching field gets no Error value.
                        If DtImportedExcel.Columns.Contains(vField) Then
                            StrValidationResult = pair.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(i).Item("Error") = StrErrorResult
                        End If
                    Next
                Next

                ' A row with no first name, no last name, no NAME2 and no recorded error counts as
                ' blank. The placeholders make it identifiable, and its "Blank" Error value gets
                ' it removed below.
                If (DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(i).Item("LASTNAME").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(i).Item("NAME2").ToString() = String.Empty _
                    AndAlso DtImportedExcel.Rows(i).Item("Error") = String.Empty) Then
                    DtImportedExcel.Rows(i).Item("Error") = "Blank"
                    DtImportedExcel.Rows(i).Item("TIN") = "Blank"
                    DtImportedExcel.Rows(i).Item("FIRSTNAME") = "Name_Missing"
                    DtImportedExcel.Rows(i).Item("NAME2") = "Name_Missing"
                End If

                MyMsg.FlushMemory()

            Next i

            ' Removal runs from the last index down, so deleting a row does not shift the rows
            ' still to be checked.
            For i = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If (DtImportedExcel.Rows(i).Item("Error").ToString.Equals("Blank")) Then
                    DtImportedExcel.Rows.RemoveAt(i)
                End If
            Next i

            ' Every remaining row gets the same defaults. ClientId "1" is one of the two values
            ' Modify and Update require, and FileType takes the worksheet name.
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(i).Item("IsVoid") = 0
                DtImportedExcel.Rows(i).Item("IsCorrected") = 0
                DtImportedExcel.Rows(i).Item("TaxYear") = SoftwareTaxYear
                DtImportedExcel.Rows(i).Item("IsPrinted") = 0
                DtImportedExcel.Rows(i).Item("ClientId") = "1"
                DtImportedExcel.Rows(i).Item("IsEfile") = 0
                DtImportedExcel.Rows(i).Item("IsFinished") = 1
                DtImportedExcel.Rows(i).Item("FilerId") = FilerId
                DtImportedExcel.Rows(i).Item("FileType") = NameOfExcelWorksheet
            Next
            ' Only the DefaultView is sorted. The loops in the other methods walk
            ' DtImportedExcel.Rows, which keep the sheet order.
            DtImportedExcel.DefaultView.Sort = "TIN, ClientId ASC"

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' Errors are shown and returned. When the loops complete, the function falls through
            ' and returns Nothing.
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Validation", vbInformation, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
            Return ex.Message
        End Try

    End Function
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String
        Try
            DtError.Clear()
            Dim DrError As DataRow = DtError.NewRow()
            Dim StrError As String
            Dim IntILoopCount As Integer

            For IntILoopCount = 0 To (Me.DtImportedExcel.Rows.Count - 1)
                StrError = String.Empty
                StrError = Me.DtImportedExcel.Rows(IntILoopCount).Item("Error").ToString()
                ' Only rows whose Error starts with "Error", the prefix ValidateExcelData writes,
                ' are copied. Substring(0, 5) throws on any non-empty value shorter than five
                ' characters, such as the "1" or "2" that DeleteExcelErrorData writes or a short
                ' recipient id. This method must therefore run before those steps, or the Catch
                ' ends the copy part way through.
                If StrError.Length > 0 Then
                    If StrError.Substring(0, 5) = "Error" Then
                        DrError = DtError.NewRow()
                        DrError("FilerId") = Me.DtImportedExcel.Rows(IntILoopCount).Item("FilerId")
                        DrError("TIN") = Me.DtImportedExcel.Rows(IntILoopCount).Item("TIN").ToString()
                        DrError("FIRSTNAME") = Me.DtImportedExcel.Rows(IntILoopCount).Item("FIRSTNAME").ToString()
                        DrError("LASTNAME") = Me.DtImportedExcel.Rows(IntILoopCount).Item("LASTNAME").ToString()
                        DrError("NAME2") = Me.DtImportedExcel.Rows(IntILoopCount).Item("NAME2").ToString()
                        DrError("ADDRESS1") = Me.DtImportedExcel.Rows(IntILoopCount).Item("ADDRESS1").ToString()
                        DrError("ADDRESS2") = Me.DtImportedExcel.Rows(IntILoopCount).Item("ADDRESS2").ToString()
                        DrError("CITY") = Me.DtImportedExcel.Rows(IntILoopCount).Item("CITY").ToString()
                        ' A row whose country is "US" keeps STATE and ZIP. Any other country fills
                        ' those two columns from PROVINCE and POSTALCODE instead.
                        If Me.DtImportedExcel.Rows(IntILoopCount).Item("COUNTRYCODE").ToString() = "US" Then
                            DrError("STATE") = Me.DtImportedExcel.Rows(IntILoopCount).Item("STATE").ToString()
                            DrError("ZIP") = Me.DtImportedExcel.Rows(IntILoopCount).Item("ZIP").ToString()
                        Else
                            DrError("STATE") = Me.DtImportedExcel.Rows(IntILoopCount).Item("PROVINCE").ToString()
                            DrError("ZIP") = Me.DtImportedExcel.Rows(IntILoopCount).Item("POSTALCODE").ToString()

                        End If

                        DrError("FileType") = Me.DtImportedExcel.Rows(IntILoopCount).Item("FileType").ToString()
                        DrError("Error") = Me.DtImportedExcel.Rows(IntILoopCount).Item("Error").ToString()

                        DtError.Rows.Add(DrError)

                    End If
                End If
            Next

            ' The caller receives the DtError instance itself, so later changes to DtError show
            ' through excelErrorTable.
            excelErrorTable = DtError
            MyMsg.FlushMemory()
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Excel Data Error", vbInformation, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally
        End Try

        ' Returns an empty string even after an exception, which is reported only in the message
        ' box.
        Return String.Empty
    End Function

    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String
        ' Every row with any Error text is removed, leaving only rows that passed validation. The
        ' loop runs backwards so that removing a row does not skip the next one.
        For i As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            If Not (DtImportedExcel.Rows(i).Item("Error").ToString.Equals(String.Empty)) Then
                DtImportedExcel.Rows.RemoveAt(i)
            End If
        Next

        ' Surviving rows are marked "1", the value Modify and Update act on.
        For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(i).Item("Error") = "1"
        Next

        Dim TIN As String = String.Empty
        Dim FIRSTNAME As String = String.Empty
        Dim LASTNAME As String = String.Empty
        Dim MIDNAME As String = String.Empty
        Dim NAME2 As String = String.Empty

        Try
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(i).Item("TIN").ToString()
                FIRSTNAME = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString()
                LASTNAME = DtImportedExcel.Rows(i).Item("LASTNAME").ToString()
                NAME2 = DtImportedExcel.Rows(i).Item("NAME2").ToString()
                ' The lookup key is TIN, first name, last name and NAME2 joined by single spaces
                ' and trimmed only at the ends. TIN "123", FIRSTNAME "", LASTNAME "Lee" and NAME2
                ' "" give "123  Lee", with two inner spaces. PrepareData builds the same key;
                ' Modify and Update first cut each name part to 41 characters and the TIN to 11.
                Dim FullName As String = TIN + " " + FIRSTNAME + " " + LASTNAME + " " + NAME2
                FullName = FullName.Trim()
                Dim sqlParamsGetRecipientIdByFilerAndNo(2) As SQLiteParameter
                sqlParamsGetRecipientIdByFilerAndNo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                sqlParamsGetRecipientIdByFilerAndNo(1) = New SQLiteParameter("@Number", FullName)
                Dim dsRecipientId As DataSet = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParamsGetRecipientIdByFilerAndNo)

                ' A row whose key already names a recipient for this filer is marked "2". Modify
                ' and Update, which only process "1", leave it alone.
                If dsRecipientId.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(i).Item("Error") = "2"
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally

        End Try

    End Function
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        ' The filer's earlier error records are deleted and committed before any new one is added.
        _Context.ErrorExcels.RemoveRange((From x In _Context.ErrorExcels
                                         Where x.FilerId = FilerId
                                         Select x))
        _Context.SaveChanges()
        Try
            Dim RecordCountPerFiler As Integer
            ' The loop walks DtError from its last row, so RecordCountPerFiler numbers the rows in
            ' reverse. With three error rows, row 2 gets 1 and row 0 gets 3.
            For i As Integer = DtError.Rows.Count - 1 To 0 Step -1
                RecordCountPerFiler = RecordCountPerFiler + 1
                Dim ErrorExcel As New TaxSoftware.Model.ErrorExcel
                ' The filer id comes from CurrFilerVm.Id through a string-to-Long conversion,
                ' while the delete above matches on the inherited FilerId.
                ErrorExcel.FilerId = CLng(CurrFilerVm.Id.ToString)

                ErrorExcel.RecordCountPerFiler = RecordCountPerFiler
                ErrorExcel.TaxId = DtError.Rows(i).Item("TIN").ToString()
                ErrorExcel.FirstName = DtError.Rows(i).Item("FIRSTNAME").ToString()
                ErrorExcel.LastName = DtError.Rows(i).Item("LASTNAME").ToString()
                ErrorExcel.CompanyName = DtError.Rows(i).Item("NAME2").ToString()
                ErrorExcel.Address1 = DtError.Rows(i).Item("ADDRESS1").ToString()
                ErrorExcel.Address2 = DtError.Rows(i).Item("ADDRESS2").ToString()
                ErrorExcel.City = DtError.Rows(i).Item("CITY").ToString()
                ErrorExcel.State = DtError.Rows(i).Item("STATE").ToString()
                ErrorExcel.Zip = DtError.Rows(i).Item("ZIP").ToString()
                ErrorExcel.FileType = DtError.Rows(i).Item("FileType").ToString()
                ErrorExcel.ValidationError = DtError.Rows(i).Item("Error").ToString()
                ' Each record is saved through its own short-lived context. An exception stops the
                ' loop and is shown in a message box; records already saved stay in place.
                Using db = New TaxSoftware.Model.TaxSoftwareDBModelContainer()
                    db.ErrorExcels.Add(ErrorExcel)
                    If (db.ChangeTracker.HasChanges()) Then
                        db.SaveChanges()
                    End If
                End Using

            Next
            MyMsg.FlushMemory()
            DtError.Dispose()
        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Function
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)
        Try

            Dim TIN As String = String.Empty
            Dim FullName As String = String.Empty
            Dim RecipientIdCount As Integer = 0

            ' Only rows marked "1" by DeleteExcelErrorData, with ClientId "1" from
            ' ValidateExcelData, are turned into recipients. Rows marked "2" are skipped.
            For Each dr As Object In DtImportedExcel.Rows
                Dim excelPropertiesWithinError As New Dictionary(Of String, String)

                Dim vFields As String() = dr.ToString().Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    RecipientIdCount = 0
                    ' TIN is cut to 11 characters for the lookup key and the encrypted search
                    ' value, while TaxId below keeps up to 12.
                    TIN = StringUtil.GetLeft(dr("TIN"), 11)
                    ' A fresh view-model with id 0 is filled from the row, each value cut by
                    ' GetLeft to the length given beside it.
                    Dim rvm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rvm
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)

                        ' The country test ignores case. "us" selects STATE and ZIP; any other
                        ' code selects PROVINCE and POSTALCODE, with longer limits.
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If

                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        FullName = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = FullName.Trim()
                    End With
                    ' The key is rebuilt from the same truncated parts, so it matches the
                    ' Description set just above.
                    FullName = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                    FullName = FullName.Trim()
                    Dim sqlParamsGetRecipientIdByFilerAndNo(2) As SQLiteParameter
                    sqlParamsGetRecipientIdByFilerAndNo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    sqlParamsGetRecipientIdByFilerAndNo(1) = New SQLiteParameter("@Number", FullName)
                    Dim ds = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParamsGetRecipientIdByFilerAndNo)
                    Dim dt = ds.Tables(0)
                    ' When a recipient with this key exists for the filer, its id (column 0)
                    ' replaces the row's Error value and column 1 becomes BusinessEntityId.
                    ' rvm.Update is then called with those ids.
                    If (dt.Rows.Count > 0) Then
                        dr("Error") = ds.Tables(0).Rows(0).Item(0)
                        rvm.Id = dt.Rows(0).Item(0)
                        rvm.BusinessEntityId = dt.Rows(0).Item(1)
                        rvm.Update()
                        dt.Dispose()
                    Else
                        ' Otherwise the entity is looked up by encrypted TIN, names and filer.
                        ' Which query is used depends on whether the truncated NAME2 is empty.
                        Dim sqlparamsRecipient(5) As SQLiteParameter
                        sqlparamsRecipient(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        sqlparamsRecipient(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(dr("FIRSTNAME"), 41))
                        sqlparamsRecipient(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(dr("LASTNAME"), 41))
                        sqlparamsRecipient(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(dr("NAME2"), 41))
                        sqlparamsRecipient(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsRecipient As New DataSet
                        If String.IsNullOrEmpty(StringUtil.GetLeft(dr("NAME2"), 41)) Then
                            dsRecipient = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlparamsRecipient)
                        Else
                            dsRecipient = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, sqlparamsRecipient)
                        End If


                        ' When an entity matches, UpdateRecipient runs. Its first result column
                        ' becomes both the row's Error value and rvm.Id, and the entity id becomes
                        ' BusinessEntityId.
                        If (dsRecipient.Tables(0).Rows.Count > 0) Then
                            Dim sqlparams(2) As SQLiteParameter
                            sqlparams(0) = New SQLiteParameter("@RecipientEntityId", dsRecipient.Tables(0).Rows(0).Item(0))
                            sqlparams(1) = New SQLiteParameter("@FullName", FullName)
                            Dim dsUp As DataSet = ExecuteSQLiteDataset(DBConnString, QueryBuilder.UpdateRecipient, sqlparams)

                            dr("Error") = dsUp.Tables(0).Rows(0).Item(0)
                            rvm.Id = dsUp.Tables(0).Rows(0).Item(0)
                            rvm.BusinessEntityId = dsRecipient.Tables(0).Rows(0).Item(0)
                            dsRecipient.Tables(0).Dispose()
                            dsUp.Tables(0).Dispose()
                        End If
                        ' rvm.Update runs whether or not an entity matched. With no match, rvm.Id
                        ' stays 0 and the row's Error stays "1".
                        rvm.Update()
                    End If
                    rvm = Nothing
                    RecipientIdCount = RecipientIdCount + 1

                    MyMsg.FlushMemory()

                End If
            Next
            Using db As New TaxSoftwareDBModelContainer()
                db.SaveChanges()
            End Using
        Catch ex As Exception
            Dim msg As String = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(msg, "Save Recipient Records", vbInformation, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally

        End Try
        If (errors.Count > 0) Then
            Return errors
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Mirrors Modify.
    ''' </summary>
    Public Overrides Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Dim errors As New Dictionary(Of String, String)

        Dim TIN As String = String.Empty
        Dim FullName As String = String.Empty
        Dim RecipientIdCount As Integer = 0
        Dim singleErrors As New Dictionary(Of String, String)
        Try

            For Each dr As Object In DtImportedExcel.Rows

                Dim vFields As String() = dr.ToString().Split("|")
                If dr("Error") = "1" AndAlso dr("ClientId") = "1" Then
                    RecipientIdCount = 0
                    TIN = StringUtil.GetLeft(dr("TIN"), 11)
                    Dim rvm As New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
                    With rvm
                        .EntityName2 = StringUtil.GetLeft(dr("NAME2"), 41)
                        .EntityAddress.AddressLine1 = StringUtil.GetLeft(dr("ADDRESS1"), 41)
                        .EntityAddress.AddressLine2 = StringUtil.GetLeft(dr("ADDRESS2"), 41)
                        .EntityAddress.City = StringUtil.GetLeft(dr("CITY"), 41)
                        .EntityAddress.CountryCode = StringUtil.GetLeft(dr("COUNTRYCODE"), 2)
                        If StringUtil.GetLeft(dr("COUNTRYCODE"), 2).ToLower = "us" Then
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("STATE"), 3)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("ZIP"), 11)
                        Else
                            .EntityAddress.StateOrProvince = StringUtil.GetLeft(dr("PROVINCE"), 21)
                            .EntityAddress.PostalCode = StringUtil.GetLeft(dr("POSTALCODE"), 16)
                        End If
                        .Phone.Number = StringUtil.GetLeft(dr("PHONE"), 16)
                        .TaxId = StringUtil.GetLeft(dr("TIN"), 12)
                        .PersonNameLast = StringUtil.GetLeft(dr("LASTNAME"), 41)
                        .PersonNameFirst = StringUtil.GetLeft(dr("FIRSTNAME"), 41)
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MIDNAME"), 2)
                        .PersonNameSuffix = StringUtil.GetLeft(dr("SUFFIX"), 4)
                        FullName = TIN + " " + StringUtil.GetLeft(dr("FIRSTNAME"), 41) + " " + StringUtil.GetLeft(dr("LASTNAME"), 41) + " " + StringUtil.GetLeft(dr("NAME2"), 41)
                        .Description = FullName.Trim()
                    End With
                    ' FullName was already built inside the With block, so trimming it here gives
                    ' the same key as Description.
                    FullName = FullName.Trim()

                    Dim sqlParamsGetRecipientIdByFilerAndNo(2) As SQLiteParameter
                    sqlParamsGetRecipientIdByFilerAndNo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                    sqlParamsGetRecipientIdByFilerAndNo(1) = New SQLiteParameter("@Number", FullName)
                    Dim ds = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParamsGetRecipientIdByFilerAndNo)
                    Dim dt = ds.Tables(0)
                    If (dt.Rows.Count > 0) Then
                        dr("Error") = ds.Tables(0).Rows(0).Item(0)
                        rvm.Id = dt.Rows(0).Item(0)
                        rvm.BusinessEntityId = dt.Rows(0).Item(1)
                        rvm.Update()
                    Else
                        Dim sqlparamsRecipient(5) As SQLiteParameter

                        sqlparamsRecipient(0) = New SQLiteParameter("@TaxId", DataEncryption.Encrypt(TIN))
                        ' DataRow lookup by name ignores case when no exact match exists, so
                        ' "FirstName" and "LastName" read the FIRSTNAME and LASTNAME columns.
                        sqlparamsRecipient(1) = New SQLiteParameter("@FirstName", StringUtil.GetLeft(dr("FirstName"), 41))
                        sqlparamsRecipient(2) = New SQLiteParameter("@LastName", StringUtil.GetLeft(dr("LastName"), 41))
                        sqlparamsRecipient(3) = New SQLiteParameter("@CompanyName", StringUtil.GetLeft(dr("NAME2"), 41))
                        sqlparamsRecipient(4) = New SQLiteParameter("@FilerId", FilerId)
                        Dim dsRecipient As New DataSet
                        If String.IsNullOrEmpty(StringUtil.GetLeft(dr("NAME2"), 41)) Then
                            dsRecipient = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithoutName2, sqlparamsRecipient)
                        Else
                            dsRecipient = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientEntityIdByTaxIdWithName2, sqlparamsRecipient)
                        End If


                        If (dsRecipient.Tables(0).Rows.Count > 0) Then
                            Dim sqlparams(2) As SQLiteParameter
                            sqlparams(0) = New SQLiteParameter("@RecipientEntityId", dsRecipient.Tables(0).Rows(0).Item(0))
                            sqlparams(1) = New SQLiteParameter("@FullName", FullName)
                            Dim dsUp As DataSet = ExecuteSQLiteDataset(DBConnString, QueryBuilder.UpdateRecipient, sqlparams)

                            dr("Error") = dsUp.Tables(0).Rows(0).Item(0)
                            rvm.Id = dsUp.Tables(0).Rows(0).Item(0)
                            rvm.BusinessEntityId = dsRecipient.Tables(0).Rows(0).Item(0)
                            dsRecipient.Tables(0).Dispose()
                            dsUp.Tables(0).Dispose()
                        End If
                        rvm.Update()
                    End If
                    rvm = Nothing

                    MyMsg.FlushMemory()
                    RecipientIdCount = RecipientIdCount + 1
                End If
            Next


            Using db As New TaxSoftwareDBModelContainer()
                db.SaveChanges()
            End Using
        Catch ex As Exception
            FullName = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(FullName, "Save Recipient Records", vbInformation, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)

        Finally

        End Try
        If (errors.Count > 0) Then
            Return errors
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns an empty string without saving anything. Rows reach the database through Modify or
    ''' Update and then UpdateTaxForm.
    ''' </summary>
    Public Overrides Function SaveData(ByRef excelDataTable As DataTable) As String
        Return String.Empty
    End Function

    Public Overrides Sub PrepareData()

        Try

            Dim TIN As String
            Dim FIRSTNAME As String
            Dim LASTNAME As String
            Dim NAME2 As String
            Dim FullName As String


            ' Covers every row, not only those marked "1". It builds the key as
            ' DeleteExcelErrorData does and writes a matching recipient's id into Error, so rows
            ' marked "2", which Modify and Update skip, get their id this way. Rows with no match
            ' keep their old Error value.
            For i As Integer = 0 To DtImportedExcel.Rows.Count - 1
                TIN = DtImportedExcel.Rows(i).Item("TIN").ToString()
                FIRSTNAME = DtImportedExcel.Rows(i).Item("FIRSTNAME").ToString()
                NAME2 = DtImportedExcel.Rows(i).Item("NAME2").ToString()
                LASTNAME = DtImportedExcel.Rows(i).Item("LASTNAME").ToString()
                FullName = TIN + " " + FIRSTNAME + " " + LASTNAME + " " + NAME2
                FullName = FullName.Trim()
                Dim sqlParamsGetRecipientIdByFilerAndNo(2) As SQLiteParameter
                sqlParamsGetRecipientIdByFilerAndNo(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
                sqlParamsGetRecipientIdByFilerAndNo(1) = New SQLiteParameter("@Number", FullName)
                Dim dt As DataTable = ExecuteSQLiteDataset(DBConnString, QueryBuilder.GetRecipientIdByFilerAndNo, sqlParamsGetRecipientIdByFilerAndNo).Tables(0)

                If (dt.Rows.Count > 0) Then
                    DtImportedExcel.Rows(i).Item("Error") = dt.Rows(0).Item(0)
                    dt.Dispose()
                End If
            Next
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try

            ' By this point each row's Error must hold a recipient id, because the trimmed text is
            ' converted to Integer. Text such as "" fails the conversion, the Catch shows the
            ' message, and rows already inserted stay in the database.
            For Each dr As Object In DtImportedExcel.Rows
                Dim RecipientId As Integer
                RecipientId = Trim(dr("Error").ToString())

                'Client Form Id will be sequential number
                Dim lngForm1099gId As String = (From form In _Context.IrsFormData1099G Where form.RecipientId = RecipientId Order By form.Id Descending Take 1 Select form.ClientId).FirstOrDefault()

                ' The next ClientId is the ClientId of this recipient's newest form (highest Id)
                ' plus one, kept as text. No earlier form gives "1", and a latest ClientId of "4"
                ' gives "5". A non-numeric stored ClientId makes Integer.Parse throw.
                If String.IsNullOrWhiteSpace(lngForm1099gId) Then

                    lngForm1099gId = 1
                Else
                    lngForm1099gId = Integer.Parse(lngForm1099gId) + 1

                End If


                Dim arrLine = dr.ToString().Split("|")

                Dim SqlParams1099G(0 To 26) As SQLiteParameter
                SqlParams1099G(0) = New SQLiteParameter("@IsEFIle", 0)
                SqlParams1099G(1) = New SQLiteParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                ' Boxes 1 to 9 are stored at the 14 characters ValidateFields checks.
                SqlParams1099G(2) = New SQLiteParameter("@AmtUnemployment", StringUtil.GetLeft(dr("BOX1"), 14))
                SqlParams1099G(3) = New SQLiteParameter("@AmtStateRefunds", StringUtil.GetLeft(dr("BOX2"), 14))
                SqlParams1099G(4) = New SQLiteParameter("@Box2TaxYear", StringUtil.GetLeft(dr("BOX3"), 4))
                SqlParams1099G(5) = New SQLiteParameter("@AmtFederalTax", StringUtil.GetLeft(dr("BOX4"), 14))
                SqlParams1099G(6) = New SQLiteParameter("@AmtRTAA", StringUtil.GetLeft(dr("BOX5"), 14))
                SqlParams1099G(7) = New SQLiteParameter("@AmtGrants", StringUtil.GetLeft(dr("BOX6"), 14))
                SqlParams1099G(8) = New SQLiteParameter("@AmtAgriculture", StringUtil.GetLeft(dr("BOX7"), 14))
                Dim StrValue As String = ""
                ' BOX8 is upper-cased and cut to five characters. "", "0" and "FALSE" give "0";
                ' "1" and "TRUE" give "1"; anything else, for example "YES", leaves an empty
                ' string.
                Dim testField As String = StringUtil.GetLeft(UCase(dr("BOX8").ToString()), 5)
                If testField = "" OrElse testField = "0" OrElse testField = "FALSE" Then
                    StrValue = "0"
                ElseIf testField = "1" OrElse testField = "TRUE" Then
                    StrValue = "1"
                End If
                SqlParams1099G(9) = New SQLiteParameter("@IsTradeIncome", StrValue)
                SqlParams1099G(10) = New SQLiteParameter("@AmtMarketGain", StringUtil.GetLeft(dr("BOX9"), 14))
                ' State codes are cut to 2 characters, state id numbers to 20 and state
                ' withholding to 13.
                SqlParams1099G(11) = New SQLiteParameter("@State1", StringUtil.GetLeft(dr("BOX10A_1"), 2))
                SqlParams1099G(12) = New SQLiteParameter("@State2", StringUtil.GetLeft(dr("BOX10A_2"), 2))
                SqlParams1099G(13) = New SQLiteParameter("@StateIDNo1", StringUtil.GetLeft(dr("BOX10B_1"), 20))
                SqlParams1099G(14) = New SQLiteParameter("@StateIDNo2", StringUtil.GetLeft(dr("BOX10B_2"), 20))
                SqlParams1099G(15) = New SQLiteParameter("@StateTaxWithheld1", StringUtil.GetLeft(dr("BOX11_1"), 13))
                SqlParams1099G(16) = New SQLiteParameter("@StateTaxWithheld2", StringUtil.GetLeft(dr("BOX11_2"), 13))
                SqlParams1099G(17) = New SQLiteParameter("@TaxYear", SoftwareTaxYear)
                SqlParams1099G(18) = New SQLiteParameter("@IsFinished", 1)
                SqlParams1099G(19) = New SQLiteParameter("@ClientId", lngForm1099gId)
                SqlParams1099G(20) = New SQLiteParameter("@IsVoid", 0)
                SqlParams1099G(21) = New SQLiteParameter("@IsPrinted", 0)
                SqlParams1099G(22) = New SQLiteParameter("@IsCorrected", 0)
                SqlParams1099G(23) = New SQLiteParameter("@AccountNumber", StringUtil.GetLeft(dr("ACCOUNT_NO"), 20))
                SqlParams1099G(24) = New SQLiteParameter("@FilerId", FilerId)
                ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.CreateForm1099G, SqlParams1099G)


                MyMsg.FlushMemory()
            Next
            ' These three statements run once, without parameters, after the loop, so any rows
            ' they touch include every form inserted above. The state id table cleanup then runs
            ' through a fresh MdiHostVM.
            ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.UpdateBoolean1099G, Nothing)
            ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.Save1099gStateId, Nothing)
            ExecuteSQLiteNonQuery(DBConnString, QueryBuilder.RemoveBlankStateId, Nothing)
            Dim _vmMdiHost As New MdiHostVM
            _vmMdiHost.CleanupStateIdTable()
        Catch ex As Exception
            Dim msg = ex.Message
            StringUtil.RetVar = MyMsg.xMsgBox(msg, "Save Tax Data", vbInformation, vbDefaultButton3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Validate the class object containing the object to be validated
    ''' Is completed and ready to validate
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow) As Dictionary(Of String, String)
        ' Builds a recipient and a 1099-G view-model from the raw row only so that the validator
        ' can check them; this method saves nothing.
        Dim rvm As RecipientVM = New RecipientVM(_currMdiHostVm, CurrFilerVm, 0)
        Dim recipientId As String = String.Empty
        Dim errors As New Dictionary(Of String, String)

        rvm.TaxId = drImportedExcel("TIN").ToString()
        rvm.PersonNameFirst = drImportedExcel("FIRSTNAME").ToString()
        rvm.PersonNameMiddle = drImportedExcel("MIDNAME").ToString()
        rvm.PersonNameLast = drImportedExcel("LASTNAME").ToString()
        rvm.PersonNameSuffix = drImportedExcel("SUFFIX").ToString()
        ' A new AddressInfo replaces the view-model's address, so only this row's values are
        ' checked.
        rvm.EntityAddress = New AddressInfo()
        rvm.EntityAddress.AddressLine1 = drImportedExcel("ADDRESS1").ToString()
        rvm.EntityAddress.AddressLine2 = drImportedExcel("ADDRESS2").ToString()
        rvm.EntityAddress.City = drImportedExcel("CITY").ToString()
        rvm.EntityAddress.CountryCode = drImportedExcel("COUNTRYCODE").ToString()
        rvm.EntityName2 = drImportedExcel("NAME2").ToString()
        rvm.Phone.Number = drImportedExcel("PHONE").ToString()
        ' There are three cases. "US" in any case uses STATE and ZIP. Any other non-empty code
        ' uses PROVINCE and POSTALCODE. An empty code, which GetCountry produces for unknown
        ' codes, is replaced by "UN" and also uses PROVINCE and POSTALCODE.
        If UCase(rvm.EntityAddress.CountryCode) = "US" Then
            rvm.EntityAddress.StateOrProvince = drImportedExcel("STATE").ToString()
            rvm.EntityAddress.PostalCode = drImportedExcel("ZIP").ToString()
        ElseIf Not String.IsNullOrEmpty(rvm.EntityAddress.CountryCode) AndAlso Not UCase(rvm.EntityAddress.CountryCode) = "US" Then
            rvm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            rvm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        Else
            rvm.EntityAddress.CountryCode = "UN"
            rvm.EntityAddress.StateOrProvince = drImportedExcel("PROVINCE").ToString()
            rvm.EntityAddress.PostalCode = drImportedExcel("POSTALCODE").ToString()
        End If

        Dim testedObj As IrsForm1099GVM = New IrsForm1099GVM(rvm)

        ' Box amounts are cut to 14 characters and BOX3 to 4. State withholding goes through
        ' GetAmount, and the state codes are passed whole, so the validator sees their full
        ' length.
        testedObj.AmtUnemployment = StringUtil.GetLeft(drImportedExcel("BOX1").ToString(), 14)
        testedObj.AmtStateRefunds = StringUtil.GetLeft(drImportedExcel("BOX2"), 14)
        testedObj.Box2TaxYear = StringUtil.GetLeft(drImportedExcel("BOX3"), 4)
        testedObj.AmtFederalTax = StringUtil.GetLeft(drImportedExcel("BOX4").ToString(), 14)
        testedObj.AmtRTAA = StringUtil.GetLeft(drImportedExcel("BOX5").ToString(), 14)
        testedObj.AmtGrants = StringUtil.GetLeft(drImportedExcel("BOX6"), 14)
        testedObj.AmtAgriculture = StringUtil.GetLeft(drImportedExcel("BOX7").ToString(), 14)
        testedObj.AmtMarketGain = StringUtil.GetLeft(drImportedExcel("BOX9").ToString(), 14)
        testedObj.StateTaxWithheld1 = GetAmount(drImportedExcel("BOX11_1").ToString)
        testedObj.StateTaxWithheld2 = GetAmount(drImportedExcel("BOX11_2").ToString)
        testedObj.State1 = drImportedExcel("BOX10A_1").ToString
        testedObj.State2 = drImportedExcel("BOX10A_2").ToString
        testedObj.StateIDNo1 = StringUtil.GetLeft(drImportedExcel("BOX10B_1").ToString(), 20)
        testedObj.StateIDNo2 = StringUtil.GetLeft(drImportedExcel("BOX10B_2").ToString(), 20)


        Dim validator As _1099GValidator = New _1099GValidator

        'COMPLYPROP-235 Validate Imported Data but do not accept any errors
        errors = validator.ValidImport(testedObj)
        ' The validator's findings are keyed as ValidateExcelData expects, with the field list
        ' after "|". An empty dictionary adds nothing to the row's Error value.
        Return errors
    End Function

    ''' <summary>
    ''' Every override from here down throws NotImplementedException when called, and none of them
    ''' is called by the import methods above.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Shared Property Message As String
End Class
