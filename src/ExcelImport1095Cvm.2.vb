' Imports a 1095-C spreadsheet template into the local SQLite data of one filer, and works
' throughout on the inherited DtImportedExcel table. GetExcelData copies the workbook to a temp
' file, checks that its Title contains the software tax year, reads the worksheet, strips
' instruction rows and adds bookkeeping columns. ValidateExcelData normalises checkbox cells and
' writes validation text into each row's "Error" column, and GetImportErrorData copies those rows
' into DtError. DeleteExcelErrorData then drops flagged rows and reuses "Error" as a status ("1"
' new, "2" existing), which Modify reads to insert or update recipients. UpdateTaxForm reads
' "Error" as an integer recipient id and relies on _vm having been created during validation, so
' the calls must run in that order on one instance.
Imports System.IO
Imports System.Data.SQLite
Imports LanraNix.Utilities

''' <summary>
''' Supplies the 1095-C worksheet name, row and column counts and column sets to the shared import
''' pipeline in BaseExcelImport, and overrides each pipeline step.
''' </summary>
Public Class ExcelImport1095Cvm
    Inherits BaseExcelImport

#Region " Members "

    ''' <summary>
    ''' Passed into every RecipientVm that ValidateFields builds, so CurrMdiHostVm should be
    ''' assigned before ValidateExcelData runs.
    ''' </summary>
    Private _CurrMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Replaced with a new form view-model for every row that ValidateFields checks. UpdateTaxForm
    ''' later reuses whatever instance is left, writing each row's IsCoverage into it, so
    ''' UpdateTaxForm throws a null reference if no row was ever validated on this instance.
    ''' </summary>
    Private _vm As IrsForm1095Cvm
#End Region

#Region " Properties "

    Public Property CurrMdiHostVm() As MdiHostVm
        Get
            Return _CurrMdiHostVm
        End Get
        Set(value As MdiHostVm)
            _CurrMdiHostVm = value
        End Set
    End Property

    ''' <summary>
    ''' Used in three places: as the sheet name given to ReadExcelFile, inside the wrong-template
    ''' message, and as the FileType value stamped on every surviving row by ValidateExcelData.
    ''' </summary>
    Protected Overrides Property NameOfExcelWorksheet As Object = "1095C"
    ''' <summary>
    ''' Added to the requested record count to size the read. For example, 50 records gives
    ''' TotalRows = 59. RemoveImportInstructionRows then deletes the first CountOfInstructionRows -
    ''' 1 rows, which is 8 rows for the value 9.
    ''' </summary>
    Protected Property CountOfInstructionRows As Object = 9

    ''' <summary>
    ''' Number of worksheet columns handed to ReadExcelFile. It must reach far enough to include
    ''' every PART3_, CODE_, AMT_ and ZIPCODE_ column that the later methods index by name.
    ''' </summary>
    Protected Property TotalColumns As Integer = 299
    Public Shared Property Message As String
#End Region

#Region " Constructors "
    ''' <summary>
    ''' The filer view-model goes only to the base constructor. This class reads CurrFilerVm,
    ''' FilerId and DataConnString from the base afterwards.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        MyBase.New(currentFilerVm)
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns a user-facing message when the file cannot be opened, the template is not recognised
    ''' or no rows were read. Otherwise it returns String.Empty, and in that case excelDataTable is
    ''' set to the result of DeleteExtraNum. The ByRef table is left untouched on every early
    ''' return.
    ''' </summary>
    Public Overrides Function GetExcelData(excelFileLocation As String, countOfRecords As Integer, ByRef excelDataTable As DataTable) As String
        ' Kept outside the Try so the Catch can try to delete the temp copy. It is still empty if
        ' the failure happened before the copy was made.
        Dim tempFilePath As String = String.Empty
        Try
            ' Delete existing temp file in self temp directory 
            If (IO.File.Exists(BaseVm.TempFolderPath + "excel.xlsx")) Then
                ' The copy always goes to the fixed name excel.xlsx in the temp folder, so each
                ' import first removes the previous copy. All later reads use this copy, not the
                ' user's original path.
                System.IO.File.Delete(BaseVm.TempFolderPath + "excel.xlsx")
            End If

            ' Create a temp file from the selected file 
            FileSystem.FileCopy(excelFileLocation, BaseVm.TempFolderPath + "excel.xlsx")
            tempFilePath = BaseVm.TempFolderPath + "excel.xlsx"

            Dim openXml As DocumentFormat.OpenXml.Packaging.SpreadsheetDocument
            Try
                ' The False argument opens the package read-only. Any failure to open it as an
                ' Open XML spreadsheet is reported as an incorrect file rather than falling
                ' through to the outer Catch.
                openXml = DocumentFormat.OpenXml.Packaging.SpreadsheetDocument.Open(tempFilePath, False)
            Catch ex As Exception
                Return "This Excel file is not a correct file."
            End Try

            ' The template is recognised only by its package Title. A workbook without a Title, or
            ' whose Title does not contain the text of BaseVm.SoftwareTaxYear, is rejected with
            ' the "get the template" message.
            Dim excelTitle As String = openXml.PackageProperties.Title

            If (excelTitle Is Nothing) Then
                ' The package is disposed on both branches before ReadExcelFile opens the same
                ' temp file again.
                openXml.Dispose()
                Return "Please get the template and try again."
            Else
                openXml.Dispose()
                If (excelTitle.ToString().Contains(BaseVm.SoftwareTaxYear.ToString)) Then
                    ' TotalRows is an inherited field that ReadExcelFile receives, so the
                    ' instruction rows are counted in on top of the records the user asked for.
                    TotalRows = countOfRecords + CountOfInstructionRows
                    Try
                        ' Clear removes rows only, not columns. That is why the column-adding
                        ' methods below guard themselves with Contains("Error") when an import is
                        ' repeated on the same instance.
                        DtImportedExcel.Clear()
                        ReadExcelFile(tempFilePath, NameOfExcelWorksheet, TotalRows, TotalColumns)
                    Catch ex As Exception
                        Return "Please choose a correct " + NameOfExcelWorksheet + " template."
                    End Try

                    ' An empty table after a successful read is treated the same as an unreadable
                    ' file.
                    If DtImportedExcel.Rows.Count = 0 Then
                        Return ("This Excel file is not a correct file.")
                    End If

                    '// Remove Instruction rows
                    RemoveImportInstructionRows()
                    ' Must run after the instruction rows are removed and before validation,
                    ' because ValidateExcelData and the later steps write to the Error, ExistId
                    ' and bookkeeping columns added here.
                    CreateImportDataTableFields()
                    CreateImportDataErrors()
                    ' Only this path assigns excelDataTable. The pipeline's own methods keep
                    ' working on DtImportedExcel, not on the table handed back here.
                    excelDataTable = DeleteExtraNum(DtImportedExcel)
                Else
                    Return "Please get the template and try again."
                End If
            End If

        Catch ex As Exception
            Try
                ' Any failure while deleting the temp copy is swallowed, including Kill on an
                ' empty path when the copy never happened.
                Kill(tempFilePath)
            Catch ex2 As Exception
            End Try

            ' After this message box the method falls through to return String.Empty, the same
            ' value a successful read returns.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Data Import")
        Finally
            MyMsg.FlushMemory()
        End Try
        Return String.Empty
    End Function

    Public Overrides Sub DeleteData()
        Try
            Dim paramIrs(2) As SQLiteParameter
            paramIrs(1) = New SQLiteParameter("@FilerId", FilerId)
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.Delete1095CByFiler, paramIrs)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the instruction rows at the top of the sheet. With CountOfInstructionRows = 9 the
    ''' loop removes indexes 7 down to 0, which is 8 rows in total.
    ''' </summary>
    Protected Overrides Function RemoveImportInstructionRows() As String
        Try
            ' DtImportedExcel is a DataTable that contains all the rows in the Excel import
            ' Check if DtImportedExcel is initialized and contains the expected number of instruction rows
            If DtImportedExcel Is Nothing OrElse DtImportedExcel.Rows.Count < CountOfInstructionRows Then
                ' GetExcelData ignores this return value. A short table therefore passes through
                ' with no rows removed.
                Return String.Format("Error in {0}: The Excel import datatable object is not set or does not have enough rows", "RemoveImportInstructionRows")
            End If

            ' Iterate through the rows in reverse order and remove the instruction rows
            For i As Integer = CountOfInstructionRows - 2 To 0 Step -1
                ' Removing from the highest index down keeps each remaining target index valid.
                ' Removing index 0 first would shift every later instruction row up by one.
                DtImportedExcel.Rows.RemoveAt(i)
            Next
        Catch ex As Exception

        End Try

        Return String.Empty ' Return an empty string if no errors occur
    End Function

    ''' <summary>
    ''' Adds the 11 bookkeeping columns that validation, matching and saving fill in. Only FilerId
    ''' is typed Integer, so the numeric 0 and 1 values that ValidateExcelData writes into the other
    ''' columns are stored as strings.
    ''' </summary>
    Protected Overrides Function CreateImportDataTableFields() As String

        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataTableFields")
        End If

        ' Checking for "Error" alone works because it is the first column added. If it exists, all
        ' the others were added by an earlier import, and adding them again would throw a
        ' duplicate-column exception.
        If Not DtImportedExcel.Columns.Contains("Error") Then
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ClientId", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "ExistId", .DataType = GetType(String)})



            ' Declared as "isVoid", while ValidateExcelData writes "IsVoid". DataRow lookup by
            ' name falls back to a case-insensitive match when no exact match exists, so both
            ' refer to this column.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "isVoid", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsCorrected", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "TaxYear", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsPrinted", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsEfile", .DataType = GetType(String)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "IsFinished", .DataType = GetType(String)})

            ' Later read by DeleteExcelErrorData as the @FilerId search value.
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(Integer)})
            DtImportedExcel.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
        End If

        Return String.Empty

    End Function

    ''' <summary>
    ''' Builds the column set of DtError, which GetImportErrorData fills and SaveToErrorExcel writes
    ''' out. The null guard checks DtImportedExcel, although the columns are added to DtError.
    ''' </summary>
    Protected Overrides Function CreateImportDataErrors() As String

        If DtImportedExcel Is Nothing Then
            Return String.Format("Error in {0}: The Excel import datatable object is not set", "CreateImportDataErrors")
        End If

        ' "Error" is added last here, so its presence means the whole column set already exists
        ' from an earlier import.
        If Not DtError.Columns.Contains("Error") Then

            ' Every column, FilerId included, is a String here, and GetImportErrorData copies
            ' values into these exact names.
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FilerId", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rfin", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rname1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "LastName", .DataType = GetType(String)})


            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress1", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "raddress2", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rcity", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rstate", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "rzip", .DataType = GetType(String)})

            DtError.Columns.Add(New DataColumn() With {.ColumnName = "FileType", .DataType = GetType(String)})
            DtError.Columns.Add(New DataColumn() With {.ColumnName = "Error", .DataType = GetType(String)})

        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Walks every imported row and does three things: normalises the state and checkbox cells,
    ''' counts earlier duplicate rows, and records validator messages in the "Error" column. It then
    ''' removes blank rows and stamps bookkeeping values on the rest. Rows that pass keep an empty
    ''' Error, rows that fail start with "Error |". Returns the exception message on failure,
    ''' otherwise String.Empty.
    ''' </summary>
    Public Overrides Function ValidateExcelData(ByRef excelDataTable As DataTable) As String
        ' Declared outside the Try so the Catch knows which row the loop had reached when it
        ' failed.
        Dim p As Integer
        Try
            Dim rState As String
            For p = 0 To DtImportedExcel.Rows.Count - 1

                ' The builder is reset to the "Error |" prefix for each row, but it is written to
                ' the row only when a message is found. Rows with no messages keep an empty Error.
                ' For example, messages A and B give "Error |A|B|".
                StrErrorResult.Clear()
                StrErrorResult.Append("Error |")
                ' The state is uppercased in place, so later matching and saving see the uppercase
                ' value.
                rState = DtImportedExcel.Rows(p)("rstate").ToString.ToUpper()
                DtImportedExcel.Rows(p)("rstate") = rState

                Dim rIsCoverage As String = DtImportedExcel.Rows(p)("PART3_COVERAGE").ToString.ToUpper()
                ' Coverage and checkbox text is replaced by ExcelUtil.BooleanCheck's result on the
                ' row itself. ValidateFields later applies CBool to the D columns, so this
                ' normalisation must run first.
                DtImportedExcel.Rows(p)("PART3_COVERAGE") = ExcelUtil.BooleanCheck(rIsCoverage)
                ' ii runs from 18 to 30, covering 13 Part III lines. Each line has a D column plus
                ' 12 month columns, so 169 cells per row pass through BooleanCheck.
                Dim ii = 18
                Do
                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "D").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "D") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_JAN").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_JAN") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_FEB").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_FEB") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_MAR").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_MAR") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_APR").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_APR") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_MAY").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_MAY") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_JUNE").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_JUNE") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_JULY").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_JULY") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_AUG").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_AUG") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_SEPT").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_SEPT") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_OCT").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_OCT") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_NOV").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_NOV") = ExcelUtil.BooleanCheck(rIsCoverage)

                    rIsCoverage = DtImportedExcel.Rows(p)("PART3_" & ii & "_DEC").ToString.ToUpper()
                    DtImportedExcel.Rows(p)("PART3_" & ii & "_DEC") = ExcelUtil.BooleanCheck(rIsCoverage)

                    ii = ii + 1
                Loop While ii <= 30

                MyMsg.FlushMemory()
                '#################################################################################################
                '#################################################################################################
                '##################  Logic added at import time
                '#################################################################################################
                '#################################################################################################
                Dim sameValueCount As Integer = 0

                '//Compose a person name
                Dim stpersonName As String = StringUtil.GetLeft(DtImportedExcel.Rows(p)("rfin").ToString(), 11).Trim() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(p)("rname1").ToString(), 40).Trim + " " + StringUtil.GetLeft(DtImportedExcel.Rows(p)("LastName").ToString(), 40).Trim()
                ' The duplicate key is the TIN cut to 11 characters, then first and last name each
                ' cut to 40 characters, all trimmed and joined by spaces. Rows with equal keys
                ' count as the same person.
                stpersonName = stpersonName.Trim()

                ' Counts how many earlier rows share this row's key. For three identical rows, the
                ' counts are 0, 1 and 2 in sheet order. The loop compares every pair, so the work
                ' grows with the square of the row count.
                If p > 0 Then
                    For i As Integer = 0 To p - 1
                        Dim stpersonName2 As String = StringUtil.GetLeft(DtImportedExcel.Rows(i)("rfin").ToString(), 11).Trim() + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i)("rname1").ToString(), 40).Trim + " " + StringUtil.GetLeft(DtImportedExcel.Rows(i)("LastName").ToString(), 40).Trim()
                        stpersonName2 = stpersonName2.Trim()

                        If (stpersonName = stpersonName2) Then
                            sameValueCount = sameValueCount + 1
                        End If

                    Next
                End If

                ' The count reaches the validator as RowinExcelCount. Each dictionary key holds a
                ' label, "|", then a comma-separated list of column names, and each value holds
                ' the message.
                Dim dic As Dictionary(Of String, String) = ValidateFields(DtImportedExcel.Rows(p), sameValueCount)

                '//3.27.2019 edited to handle multiple fields on one error
                '//find the results where there are multiple columns to validate and add the columns to the error table.
                For Each kvp As KeyValuePair(Of String, String) In dic
                    ' A key with no "|" has no element 1, so the next line throws, and the outer
                    ' Catch stops validation at this row.
                    Dim columns As String() = kvp.Key.Split({"|"}, StringSplitOptions.None)
                    Dim columnList = columns(1).Split({","}, StringSplitOptions.None)
                    ' The message is appended once for each listed column that exists in the
                    ' table. A message tied to two existing columns appears twice in Error, while
                    ' a message whose columns are all absent from the sheet is dropped.
                    For Each colName As String In columnList
                        '//Also use only the columns available in the import excel file
                        If DtImportedExcel.Columns.Contains(colName) Then
                            StrValidationResult = kvp.Value
                            StrErrorResult.Append(StrValidationResult & "|")
                            DtImportedExcel.Rows(p)("Error") = StrErrorResult

                        End If
                    Next
                Next

                '#################################################################################################
                '#################################################################################################
                '##################  End of Logic added at import time
                '#################################################################################################
                '#################################################################################################
                '//End of edit

                '//3.27.2019
                '//if all other validations passed and the non required name fields are empty then error
                '//required to continue processing correct (non-error) rows.
                If DtImportedExcel.Rows(p)("rname1").ToString() = String.Empty AndAlso DtImportedExcel.Rows(p)("LastName").ToString() = String.Empty AndAlso DtImportedExcel.Rows(p)("Error").ToString() = String.Empty Then
                    ' Only rows with no name and no validation errors are marked "Blank".
                    ' Overwriting rfin and rname1 keeps the later passes from treating them as
                    ' real recipients, and the reverse loop below removes them.
                    DtImportedExcel.Rows(p)("Error") = "Blank"
                    DtImportedExcel.Rows(p)("rfin") = "Blank"
                    DtImportedExcel.Rows(p)("rname1") = "Name_Missing"
                End If

                MyMsg.FlushMemory()
            Next

            ' Removal runs from the last index down so that deleting a row does not shift the rows
            ' still to be checked.
            For m As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(m)("Error").ToString = "Blank" Then
                    DtImportedExcel.Rows.RemoveAt(m)
                End If
            Next

            ' Stamps every row that is still present, including error rows, with fixed flags, the
            ' software tax year, FilerId and the worksheet name as FileType. ClientId is the fixed
            ' string "1".
            For m As Integer = 0 To DtImportedExcel.Rows.Count - 1
                DtImportedExcel.Rows(m)("IsVoid") = 0
                DtImportedExcel.Rows(m)("IsCorrected") = 0
                DtImportedExcel.Rows(m)("TaxYear") = BaseVm.SoftwareTaxYear
                DtImportedExcel.Rows(m)("IsPrinted") = 0
                DtImportedExcel.Rows(m)("ClientId") = "1"
                DtImportedExcel.Rows(m)("IsEfile") = 0
                DtImportedExcel.Rows(m)("IsFinished") = 1
                DtImportedExcel.Rows(m)("FilerId") = FilerId
                DtImportedExcel.Rows(m)("FileType") = NameOfExcelWorksheet
            Next

            ' Sorting DefaultView changes only the view. The Rows collection that the later
            ' methods iterate keeps sheet order.
            DtImportedExcel.DefaultView.Sort = "rname1, ClientId ASC"

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' If the failure happens after the row loop, p has already reached the old row count,
            ' which is at least the current count once blank rows are removed, so the marking loop
            ' below does nothing.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Validation")
            ' Rows not yet validated get the message, so DeleteExcelErrorData drops them.
            For r As Integer = p To DtImportedExcel.Rows.Count - 1
                ' Rows that already carry validation text keep it. Only untouched rows, including
                ' the partly processed row p, get the exception message.
                If DtImportedExcel.Rows(r)("Error").ToString = String.Empty Then
                    DtImportedExcel.Rows(r)("Error") = "Error |" & ex.Message & "|"
                End If
            Next
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Copies each row whose Error begins with "Error" into DtError and hands DtError back through
    ''' excelErrorTable. Rows with an empty Error are skipped.
    ''' </summary>
    Public Overrides Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

        Try
            ' Clearing rows keeps the columns built by CreateImportDataErrors, so each call lists
            ' only the current import's errors.
            DtError.Clear()
            Dim str As String
            Dim dr As DataRow
            For m As Integer = 0 To DtImportedExcel.Rows.Count - 1
                str = DtImportedExcel.Rows(m)("Error").ToString()
                If str.Length > 0 Then
                    ' Must run before DeleteExcelErrorData. The status values "1" and "2" are
                    ' shorter than five characters, so Substring throws and the Catch ends the
                    ' copy with a message box.
                    If str.Substring(0, 5) = "Error" Then
                        dr = DtError.NewRow
                        dr("FilerId") = DtImportedExcel.Rows(m)("FilerId")
                        dr("rfin") = DtImportedExcel.Rows(m)("rfin").ToString()
                        dr("rname1") = DtImportedExcel.Rows(m)("rname1").ToString()
                        dr("LastName") = DtImportedExcel.Rows(m)("LastName").ToString()
                        dr("raddress1") = DtImportedExcel.Rows(m)("raddress1").ToString()
                        dr("raddress2") = DtImportedExcel.Rows(m)("raddress2").ToString()

                        dr("rcity") = DtImportedExcel.Rows(m)("rcity").ToString()
                        dr("rstate") = DtImportedExcel.Rows(m)("rstate").ToString()
                        dr("rzip") = DtImportedExcel.Rows(m)("rzip").ToString()

                        dr("FileType") = DtImportedExcel.Rows(m)("FileType").ToString()
                        dr("Error") = DtImportedExcel.Rows(m)("Error").ToString()

                        ' Add created row to table
                        DtError.Rows.Add(dr)
                    End If
                End If
            Next
            ' The same DtError instance is handed back, not a copy, so later changes to DtError
            ' show through the caller's reference.
            excelErrorTable = DtError

            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Excel Data Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Keeps only rows whose Error is empty, then reuses Error as a status for Modify. "1" means no
    ''' matching recipient exists, and "2" means one exists, with its id written to ExistId.
    ''' </summary>
    Public Overrides Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String


        ' Any non-empty Error removes the row, which covers validator messages, the Catch text and
        ' any leftover "Blank". Removal runs in reverse so indexes stay valid.
        For m As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
            Dim str As String = DtImportedExcel.Rows(m)("Error").ToString
            If str <> String.Empty Then
                DtImportedExcel.Rows.RemoveAt(m)
            End If
        Next

        For m As Integer = 0 To DtImportedExcel.Rows.Count - 1
            DtImportedExcel.Rows(m)("Error") = "1"
        Next
        Dim rfin, fname, lname As String
        Try
            For p As Integer = 0 To DtImportedExcel.Rows.Count - 1
                rfin = DtImportedExcel.Rows(p)("rfin").ToString()
                fname = DtImportedExcel.Rows(p)("rname1").ToString()
                lname = DtImportedExcel.Rows(p)("LastName").ToString()

                ' The lookup key has the same shape that Modify stores as Description: the
                ' encrypted 11-character trimmed TIN, first name and last name, each cut to 40
                ' characters, joined by spaces and trimmed. A person imported earlier is therefore
                ' found here on the next import.
                Dim strPersonName As String = DataEncryption.Encrypt(StringUtil.GetLeft(rfin, 11).Trim()) & " " & StringUtil.GetLeft(fname, 40).Trim() & " " & StringUtil.GetLeft(lname, 40).Trim()
                strPersonName = strPersonName.Trim()

                Dim searchValues(2) As SQLiteParameter
                searchValues(0) = New SQLiteParameter("@FilerId", DtImportedExcel.Rows(p)("FilerId").ToString())
                searchValues(1) = New SQLiteParameter("@Number", strPersonName)
                Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, searchValues)
                ' Only the first matching row is used, and its second column is stored as ExistId
                ' for Modify's address update.
                If data.Tables(0).Rows.Count > 0 Then
                    DtImportedExcel.Rows(p)("Error") = "2"
                    DtImportedExcel.Rows(p)("ExistId") = data.Tables(0)(0)(1)
                End If
            Next

            MyMsg.FlushMemory()
        Catch ex As Exception
            ' A failure partway leaves the rows not yet checked marked "1", so Modify would insert
            ' them as new recipients.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "1095-C Excel Error")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Writes DtError, not the table passed in, together with the filer id, through the base
    ''' helper. The result is whatever that helper returns.
    ''' </summary>
    Public Overrides Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String
        Return SaveToErrorExcelPersonal(DtError, FilerId)

    End Function

    ''' <summary>
    ''' Saves the recipients of the rows that DeleteExcelErrorData marked. "1" rows insert a new
    ''' business entity and link it to the filer, and "2" rows update the address and phone of the
    ''' entity in ExistId. Database failures are shown in a message box, which also ends the loop
    ''' over the remaining rows.
    ''' </summary>
    Public Overrides Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Dim errors As New Dictionary(Of String, String)

        Dim usCulture As New Globalization.CultureInfo("en-US", False)
        Dim textInfo As Globalization.TextInfo = usCulture.TextInfo

        Dim ImportPersonVm As PersonVM
        Dim strSSN As String
        Dim id As Object

        Try
            ImportPersonVm = New PersonVM
            '#############################################################################################################
            ' save empty override person vm (ImportPersonVm) into tables.
            '#############################################################################################################

            For Each dr In DtImportedExcel.Rows
                ' Rows with any other Error value are skipped. After DeleteExcelErrorData, only
                ' "1" and "2" occur.
                If dr("Error") = "1" Then

                    ' The TIN is cut to 11 characters and trimmed before encryption, matching the
                    ' key DeleteExcelErrorData searches with.
                    strSSN = DataEncryption.Encrypt(StringUtil.GetLeft(dr("rfin"), 11).Trim())

                    ImportPersonVm = New PersonVM

                    '//3.19.2019
                    '//For R number in Part 3 if it is 10 digit SSN else it will EIN number. So we have mark the check box when it has EIN number.
                    With ImportPersonVm
                        ' A trimmed TIN of exactly 10 characters, such as the form nn-nnnnnnn, is
                        ' stored as not-SSN. Every other length, such as nnn-nn-nnnn at 11
                        ' characters, is flagged as SSN.
                        If StringUtil.GetLeft(dr("rfin"), 11).Trim().Length = 10 Then
                            .IsTaxIdSsn = False
                        Else
                            .IsTaxIdSsn = True
                        End If

                        .EntityName2 = String.Empty

                        '//3.19.2019 Part 3 rname1 will be first name
                        .AddressLine1 = StringUtil.GetLeft(dr("raddress1"), 40).Trim()
                        .AddressLine2 = StringUtil.GetLeft(dr("raddress2"), 40).Trim()
                        .City = StringUtil.GetLeft(dr("rcity"), 40).Trim()
                        .CountryCode = "US"
                        ' The state is not uppercased or trimmed here. It relies on
                        ' ValidateExcelData having already uppercased rstate in the row.
                        .StateOrProvince = StringUtil.GetLeft(dr("rstate"), 2)
                        .PostalCode = StringUtil.GetLeft(dr("rzip"), 10).Trim()
                        .Phone.Number = StringUtil.GetLeft(dr("rphone"), 20).Trim()

                        ' CountryCode is fixed to "US" just above, so only a non-empty phone
                        ' decides whether North American formatting is applied.
                        If .CountryCode = "US" AndAlso .Phone.Number.Length > 0 Then
                            .Phone.Number = StringUtil.NorthAmericaPhoneNumber(.Phone.Number)
                        End If

                        .TaxId = strSSN

                        '//3.19.2019
                        '//Part 3 rfin and Salutation($LastName)  
                        .PersonNameLast = StringUtil.GetLeft(dr("LastName"), 40).Trim()
                        .PersonNameFirst = StringUtil.GetLeft(dr("rname1"), 40).Trim()
                        ' Only the first character of the middle name is kept, and it is
                        ' uppercased.
                        .PersonNameMiddle = StringUtil.GetLeft(dr("MiddleName"), 1).Trim().ToUpper()
                        '//3.19.2019
                        '//Part 3 do not gave name suffix  
                        .PersonNameSuffix = String.Empty
                        Dim personNameFirstMiddleLast As String
                        '//3.19.2019
                        '//Part 3 rfin and first last name
                        personNameFirstMiddleLast = strSSN & " " & StringUtil.GetLeft(dr("rname1"), 40).Trim() & " " & StringUtil.GetLeft(dr("LastName"), 40).Trim()
                        personNameFirstMiddleLast = personNameFirstMiddleLast.Trim()
                        ' This Description is the key DeleteExcelErrorData and ValidateFields look
                        ' up by filer, so it must keep the same TIN-first-last layout.
                        .Description = personNameFirstMiddleLast

                    End With

                    ' Slots 0 to 15 are filled, and slot 16 stays Nothing. The entity type is
                    ' fixed to "P", and the control id is empty.
                    Dim searchValues(16) As SQLiteParameter
                    searchValues(0) = New SQLiteParameter("@EntityName2", ImportPersonVm.EntityName2)
                    searchValues(1) = New SQLiteParameter("@EntityType", "P")
                    searchValues(2) = New SQLiteParameter("@TaxId", strSSN)
                    searchValues(3) = New SQLiteParameter("@PersonNameLast", ImportPersonVm.PersonNameLast)
                    searchValues(4) = New SQLiteParameter("@PersonNameFirst", ImportPersonVm.PersonNameFirst)
                    searchValues(5) = New SQLiteParameter("@PersonNameMiddle", ImportPersonVm.PersonNameMiddle)
                    searchValues(6) = New SQLiteParameter("@PersonNameSuffix", ImportPersonVm.PersonNameSuffix)

                    searchValues(7) = New SQLiteParameter("@AddressStreetLine1", ImportPersonVm.AddressLine1)
                    searchValues(8) = New SQLiteParameter("@AddressStreetLine2", ImportPersonVm.AddressLine2)
                    searchValues(9) = New SQLiteParameter("@AddressCity", ImportPersonVm.City)
                    searchValues(10) = New SQLiteParameter("@AddressStateOrProvince", ImportPersonVm.StateOrProvince)
                    searchValues(11) = New SQLiteParameter("@AddressPostalCode", ImportPersonVm.PostalCode)
                    searchValues(12) = New SQLiteParameter("@AddressCountryCode", ImportPersonVm.CountryCode)
                    searchValues(13) = New SQLiteParameter("@Phone", ImportPersonVm.Phone.Number)
                    searchValues(14) = New SQLiteParameter("@IsSSN", ImportPersonVm.IsTaxIdSsn)
                    searchValues(15) = New SQLiteParameter("@ControlId", String.Empty)


                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewImportBusinessRecipient, searchValues)

                    ' Runs with no parameters right after every insert, before the new entity is
                    ' looked up by name and TIN.
                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateNullValueBusinessEntity, Nothing)
                    Threading.Thread.Sleep(50)

                    Dim searchValues2(3) As SQLiteParameter
                    searchValues2(0) = New SQLiteParameter("@FirstName", ImportPersonVm.PersonNameFirst)
                    searchValues2(1) = New SQLiteParameter("@LastName", ImportPersonVm.PersonNameLast)

                    searchValues2(2) = New SQLiteParameter("@taxId", strSSN)
                    ' Finds the entity just inserted by first name, last name and encrypted TIN.
                    ' Only the first match's Id is linked to the filer.
                    Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.SelectRecipBusEntityNoName2, searchValues2)
                    ' If the lookup finds nothing, no filer link is created and nothing is
                    ' reported for the row.
                    If data.Tables(0).Rows.Count > 0 Then
                        id = data.Tables(0)(0)("Id")

                        Dim paramsBusinessRecipFilerRelationship(3) As SQLiteParameter
                        paramsBusinessRecipFilerRelationship(0) = New SQLiteParameter("@RecipientId", id)
                        paramsBusinessRecipFilerRelationship(1) = New SQLiteParameter("@FilerId", FilerId)
                        paramsBusinessRecipFilerRelationship(2) = New SQLiteParameter("@Description", ImportPersonVm.Description)

                        ' Links the entity to this filer under the Description key, which is what
                        ' later "existing recipient" checks search for.
                        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.NewRecipient, paramsBusinessRecipFilerRelationship)
                    End If

                ElseIf dr("Error") = "2" Then
                    '//3.19.2019
                    '//Update for Part 3 state mailing address. Foreign address is "US".
                    Dim paramsRecipAddress(9) As SQLiteParameter
                    ' Existing recipients always get country "US", and only the address, city,
                    ' state, postal code and phone are updated. Names and TIN stay as stored.
                    Dim ImportCountryCode As String = "US"

                    ' The state is uppercased again here and cut to two characters.
                    Dim ImportStateOrProv As String = UCase(StringUtil.GetLeft(dr("rstate"), 2))
                    Dim ImportPostalCode As String = StringUtil.GetLeft(dr("rzip"), 10).Trim()
                    Dim ImportPhone As String = StringUtil.GetLeft(dr("rphone"), 20).Trim()
                    If ImportPhone.Length > 0 Then
                        ImportPhone = StringUtil.NorthAmericaPhoneNumber(ImportPhone)
                    End If

                    paramsRecipAddress(0) = New SQLiteParameter("@AddressStreetLine1", StringUtil.GetLeft(dr("raddress1"), 40).Trim())
                    paramsRecipAddress(1) = New SQLiteParameter("@AddressStreetLine2", StringUtil.GetLeft(dr("raddress2"), 40).Trim())
                    paramsRecipAddress(2) = New SQLiteParameter("@AddressCity", StringUtil.GetLeft(dr("rcity"), 40).Trim())
                    paramsRecipAddress(3) = New SQLiteParameter("@AddressStateOrProvince", ImportStateOrProv)
                    paramsRecipAddress(4) = New SQLiteParameter("@AddressCountryCode", ImportCountryCode)
                    paramsRecipAddress(5) = New SQLiteParameter("@AddressPostalCode", ImportPostalCode)
                    paramsRecipAddress(6) = New SQLiteParameter("@Phone", ImportPhone)
                    ' ExistId was filled by DeleteExcelErrorData from the matched recipient row.
                    paramsRecipAddress(7) = New SQLiteParameter("@Id", dr("ExistId"))
                    paramsRecipAddress(8) = New SQLiteParameter("@ControlId", String.Empty)

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateRecipBusinessEntityImport, paramsRecipAddress)
                End If

                MyMsg.FlushMemory()
            Next

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Recipient Records")
        End Try

        If errors.Count > 0 Then
            Return errors
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Hands the whole imported table and the filer id to the base PrepareDataPersonal. Any
    ''' non-empty message it returns is shown to the user, and no value is returned to the caller.
    ''' </summary>
    Public Overrides Sub PrepareData()
        Dim msg As String = PrepareDataPersonal(DtImportedExcel, CurrFilerVm.Id)
        If msg <> String.Empty Then
            MsgBox(msg, , "1095-C Import")
        End If
    End Sub

    ''' <summary>
    ''' For each row, the trimmed Error value is converted to an Integer. Zero triggers
    ''' RollBackBusinessEntity; any other value is used as the recipient id of a new form record. A
    ''' non-numeric Error throws and, through the Catch, stops the remaining rows. The dictionary
    ''' result is always Nothing.
    ''' </summary>
    Public Overrides Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

        Try
            For Each dr In DtImportedExcel.Rows
                Dim clientId As Integer = Trim(dr("Error").ToString())
                If clientId = 0 Then
                    RollBackBusinessEntity(dr)
                Else
                    ' The form's ClientId counts form records per recipient. For example, a stored
                    ' maximum of "3" gives 4, and no stored value gives 1.
                    Dim transactionNo = DataAccess.GetMaxTransaction("IrsFormData1095C", clientId)
                    If (String.IsNullOrWhiteSpace(transactionNo)) Then
                        transactionNo = 1
                    Else
                        transactionNo = Integer.Parse(transactionNo) + 1
                    End If

                    ' Reuses the view-model left over from validation as a holder for this row's
                    ' coverage flag. The flag decides every IIf below.
                    _vm.IsCoverage = dr("PART3_COVERAGE").ToString()

                    ' Indexes 1 to 311 are filled. Index 0 and the slots above 311 stay Nothing.
                    Dim param(395) As SQLiteParameter
                    ' Codes are cut to two characters and uppercased, and amounts are cut to seven
                    ' characters. For example, " 1a" is cut to " 1", then uppercased and trimmed
                    ' to "1".
                    param(1) = New SQLiteParameter("@StartMonth", StringUtil.GetLeft(dr("MONTH_START").ToString(), 2).Trim())
                    param(2) = New SQLiteParameter("@CoverageAllMonths", StringUtil.GetLeft(dr("CODE_14_ALL").ToString(), 2).ToUpper().Trim())
                    param(3) = New SQLiteParameter("@CoverageJan", StringUtil.GetLeft(dr("CODE_14_JAN").ToString(), 2).ToUpper().Trim())
                    param(4) = New SQLiteParameter("@CoverageFeb", StringUtil.GetLeft(dr("CODE_14_FEB").ToString(), 2).ToUpper().Trim())
                    param(5) = New SQLiteParameter("@CoverageMar", StringUtil.GetLeft(dr("CODE_14_MAR").ToString(), 2).ToUpper().Trim())
                    param(6) = New SQLiteParameter("@CoverageApril", StringUtil.GetLeft(dr("CODE_14_APR").ToString(), 2).ToUpper().Trim())
                    param(7) = New SQLiteParameter("@CoverageMay", StringUtil.GetLeft(dr("CODE_14_MAY").ToString(), 2).ToUpper().Trim())
                    param(8) = New SQLiteParameter("@CoverageJune", StringUtil.GetLeft(dr("CODE_14_JUNE").ToString(), 2).ToUpper().Trim())
                    param(9) = New SQLiteParameter("@CoverageJuly", StringUtil.GetLeft(dr("CODE_14_JULY").ToString(), 2).ToUpper().Trim())
                    param(10) = New SQLiteParameter("@CoverageAug", StringUtil.GetLeft(dr("CODE_14_AUG").ToString(), 2).ToUpper().Trim())
                    param(11) = New SQLiteParameter("@CoverageSep", StringUtil.GetLeft(dr("CODE_14_SEPT").ToString(), 2).ToUpper().Trim())
                    param(12) = New SQLiteParameter("@CoverageOct", StringUtil.GetLeft(dr("CODE_14_OCT").ToString(), 2).ToUpper().Trim())
                    param(13) = New SQLiteParameter("@CoverageNov", StringUtil.GetLeft(dr("CODE_14_NOV").ToString(), 2).ToUpper().Trim())
                    param(14) = New SQLiteParameter("@CoverageDec", StringUtil.GetLeft(dr("CODE_14_DEC").ToString(), 2).ToUpper().Trim())

                    param(15) = New SQLiteParameter("@ContributionAllMonths", StringUtil.GetLeft(dr("AMT_15_ALL").ToString(), 7).Trim())
                    param(16) = New SQLiteParameter("@ContributionJan", StringUtil.GetLeft(dr("AMT_15_JAN").ToString(), 7).Trim())
                    param(17) = New SQLiteParameter("@ContributionFeb", StringUtil.GetLeft(dr("AMT_15_FEB").ToString(), 7).Trim())
                    param(18) = New SQLiteParameter("@ContributionMar", StringUtil.GetLeft(dr("AMT_15_MAR").ToString(), 7).Trim())
                    param(19) = New SQLiteParameter("@ContributionApril", StringUtil.GetLeft(dr("AMT_15_APR").ToString(), 7).Trim())
                    param(20) = New SQLiteParameter("@ContributionMay", StringUtil.GetLeft(dr("AMT_15_MAY").ToString(), 7).Trim())
                    param(21) = New SQLiteParameter("@ContributionJune", StringUtil.GetLeft(dr("AMT_15_JUNE").ToString(), 7).Trim())
                    param(22) = New SQLiteParameter("@ContributionJuly", StringUtil.GetLeft(dr("AMT_15_JULY").ToString(), 7).Trim())
                    param(23) = New SQLiteParameter("@ContributionAug", StringUtil.GetLeft(dr("AMT_15_AUG").ToString(), 7).Trim())
                    param(24) = New SQLiteParameter("@ContributionSep", StringUtil.GetLeft(dr("AMT_15_SEPT").ToString(), 7).Trim())
                    param(25) = New SQLiteParameter("@ContributionOct", StringUtil.GetLeft(dr("AMT_15_OCT").ToString(), 7).Trim())
                    param(26) = New SQLiteParameter("@ContributionNov", StringUtil.GetLeft(dr("AMT_15_NOV").ToString(), 7).Trim())
                    param(27) = New SQLiteParameter("@ContributionDec", StringUtil.GetLeft(dr("AMT_15_DEC").ToString(), 7).Trim())

                    param(28) = New SQLiteParameter("@Section4980hAllMonths", StringUtil.GetLeft(dr("CODE_16_ALL").ToString(), 2).ToUpper().Trim())
                    param(29) = New SQLiteParameter("@Section4980hJan", StringUtil.GetLeft(dr("CODE_16_JAN").ToString(), 2).ToUpper().Trim())
                    param(30) = New SQLiteParameter("@Section4980hFeb", StringUtil.GetLeft(dr("CODE_16_FEB").ToString(), 2).ToUpper().Trim())
                    param(31) = New SQLiteParameter("@Section4980hMar", StringUtil.GetLeft(dr("CODE_16_MAR").ToString(), 2).ToUpper().Trim())
                    param(32) = New SQLiteParameter("@Section4980hApril", StringUtil.GetLeft(dr("CODE_16_APR").ToString(), 2).ToUpper().Trim())
                    param(33) = New SQLiteParameter("@Section4980hMay", StringUtil.GetLeft(dr("CODE_16_MAY").ToString(), 2).ToUpper().Trim())
                    param(34) = New SQLiteParameter("@Section4980hJune", StringUtil.GetLeft(dr("CODE_16_JUNE").ToString(), 2).ToUpper().Trim())
                    param(35) = New SQLiteParameter("@Section4980hJuly", StringUtil.GetLeft(dr("CODE_16_JULY").ToString(), 2).ToUpper().Trim())
                    param(36) = New SQLiteParameter("@Section4980hAug", StringUtil.GetLeft(dr("CODE_16_AUG").ToString(), 2).ToUpper().Trim())
                    param(37) = New SQLiteParameter("@Section4980hSep", StringUtil.GetLeft(dr("CODE_16_SEPT").ToString(), 2).ToUpper().Trim())
                    param(38) = New SQLiteParameter("@Section4980hOct", StringUtil.GetLeft(dr("CODE_16_OCT").ToString(), 2).ToUpper().Trim())
                    param(39) = New SQLiteParameter("@Section4980hNov", StringUtil.GetLeft(dr("CODE_16_NOV").ToString(), 2).ToUpper().Trim())
                    param(40) = New SQLiteParameter("@Section4980hDec", StringUtil.GetLeft(dr("CODE_16_DEC").ToString(), 2).ToUpper().Trim())

                    For y As Integer = 0 To 12
                        ' IIf evaluates both branches, so every PART3_ cell named here is read
                        ' even when coverage is off. A missing column throws either way; only the
                        ' stored value changes, becoming "" or False.
                        param(41 + y) = New SQLiteParameter("@L" & y + 18 & "_FirstName", IIf(_vm.IsCoverage, StringUtil.GetLeft(dr("PART3_" & y + 18 & "A_a").ToString, 20).Trim(), ""))
                        param(54 + y) = New SQLiteParameter("@L" & y + 18 & "_MI", IIf(_vm.IsCoverage, StringUtil.GetLeft(dr("PART3_" & y + 18 & "A_b").ToString, 1).Trim(), ""))
                        param(67 + y) = New SQLiteParameter("@L" & y + 18 & "_LastName", IIf(_vm.IsCoverage, StringUtil.GetLeft(dr("PART3_" & y + 18 & "A_c").ToString, 20).Trim(), ""))
                        ' The suffix parameter for each Part III line is always an empty string.
                        param(80 + y) = New SQLiteParameter("@L" & y + 18 & "_Suffix", "")
                        param(93 + y) = New SQLiteParameter("@L" & y + 18 & "_TIN", IIf(_vm.IsCoverage, ExcelUtil.BlankTinInput(StringUtil.GetLeft(dr("PART3_" & y + 18 & "B").ToString, 11).Trim()), ""))
                        param(106 + y) = New SQLiteParameter("@L" & y + 18 & "_Dob", IIf(_vm.IsCoverage, BaseExcelImport.GetDateTimeStr(dr("PART3_" & y + 18 & "C").ToString), String.Empty))
                        ' The month flags pass on the text BooleanCheck wrote during validation.
                        param(119 + y) = New SQLiteParameter("@Is" & y + 18 & "AllMonths", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "D").ToString(), False))
                        param(132 + y) = New SQLiteParameter("@Is" & y + 18 & "Jan", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_JAN").ToString(), False))
                        param(145 + y) = New SQLiteParameter("@Is" & y + 18 & "Feb", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_FEB").ToString(), False))
                        param(158 + y) = New SQLiteParameter("@Is" & y + 18 & "Mar", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_MAR").ToString(), False))
                        param(171 + y) = New SQLiteParameter("@Is" & y + 18 & "April", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_APR").ToString(), False))
                        param(184 + y) = New SQLiteParameter("@Is" & y + 18 & "May", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_MAY").ToString(), False))
                        param(197 + y) = New SQLiteParameter("@Is" & y + 18 & "June", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_JUNE").ToString(), False))
                        param(210 + y) = New SQLiteParameter("@Is" & y + 18 & "July", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_JULY").ToString(), False))
                        param(223 + y) = New SQLiteParameter("@Is" & y + 18 & "Aug", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_AUG").ToString(), False))
                        param(236 + y) = New SQLiteParameter("@Is" & y + 18 & "Sep", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_SEPT").ToString(), False))
                        param(249 + y) = New SQLiteParameter("@Is" & y + 18 & "Oct", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_OCT").ToString, False))
                        param(262 + y) = New SQLiteParameter("@Is" & y + 18 & "Nov", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_NOV").ToString(), False))
                        param(275 + y) = New SQLiteParameter("@Is" & y + 18 & "Dec", IIf(_vm.IsCoverage, dr("PART3_" & y + 18 & "_DEC").ToString(), False))
                    Next

                    param(288) = New SQLiteParameter("@IsVoid", 0)
                    param(289) = New SQLiteParameter("@IsCorrected", 0)
                    param(290) = New SQLiteParameter("@TaxYear", BaseVm.SoftwareTaxYear)
                    param(291) = New SQLiteParameter("@IsFinished", 1)
                    ' The same Error value serves as @RecipientId, while the per-recipient
                    ' sequence number becomes @ClientId.
                    param(292) = New SQLiteParameter("@ClientId", transactionNo)
                    param(293) = New SQLiteParameter("@RecipientId", CInt(Trim(dr("Error").ToString())))
                    param(294) = New SQLiteParameter("@IsCOVERAGE", _vm.IsCoverage)

                    param(295) = New SQLiteParameter("@IsPrinted", 0)
                    param(296) = New SQLiteParameter("@IsEFile", 0)
                    param(297) = New SQLiteParameter("@FilerId", FilerId)
                    param(298) = New SQLiteParameter("@CurrentAge", StringUtil.GetLeft(dr("CURRENT_AGE").ToString, 2).Trim()) 'CURRENT_AGE

                    ' Zip codes are stored at five characters, although ValidateFields checks up
                    ' to ten.
                    param(299) = New SQLiteParameter("@ZipCodeAllMonths", StringUtil.GetLeft(dr("ZIPCODE_17_ALL").ToString, 5).Trim()) 'ZIPCODE_17_ALL
                    param(300) = New SQLiteParameter("@ZipCodeJan", StringUtil.GetLeft(dr("ZIPCODE_17_JAN").ToString, 5).Trim()) 'ZIPCODE_17_JAN
                    param(301) = New SQLiteParameter("@ZipCodeFeb", StringUtil.GetLeft(dr("ZIPCODE_17_FEB").ToString, 5).Trim()) 'ZIPCODE_17_FEB
                    param(302) = New SQLiteParameter("@ZipCodeMar", StringUtil.GetLeft(dr("ZIPCODE_17_MAR").ToString, 5).Trim()) 'ZIPCODE_17_MAR
                    param(303) = New SQLiteParameter("@ZipCodeApr", StringUtil.GetLeft(dr("ZIPCODE_17_APR").ToString, 5).Trim()) 'ZIPCODE_17_APR
                    param(304) = New SQLiteParameter("@ZipCodeMay", StringUtil.GetLeft(dr("ZIPCODE_17_MAY").ToString, 5).Trim()) 'ZIPCODE_17_MAY
                    param(305) = New SQLiteParameter("@ZipCodeJune", StringUtil.GetLeft(dr("ZIPCODE_17_JUNE").ToString, 5).Trim()) 'ZIPCODE_17_JUNE
                    param(306) = New SQLiteParameter("@ZipCodeJuly", StringUtil.GetLeft(dr("ZIPCODE_17_JULY").ToString, 5).Trim()) 'ZIPCODE_17_JULY
                    param(307) = New SQLiteParameter("@ZipCodeAug", StringUtil.GetLeft(dr("ZIPCODE_17_AUG").ToString, 5).Trim()) 'ZIPCODE_17_AUG
                    param(308) = New SQLiteParameter("@ZipCodeSep", StringUtil.GetLeft(dr("ZIPCODE_17_SEPT").ToString, 5).Trim()) 'ZIPCODE_17_SEPT
                    param(309) = New SQLiteParameter("@ZipCodeOct", StringUtil.GetLeft(dr("ZIPCODE_17_OCT").ToString, 5).Trim()) 'ZIPCODE_17_OCT
                    param(310) = New SQLiteParameter("@ZipCodeNov", StringUtil.GetLeft(dr("ZIPCODE_17_NOV").ToString, 5).Trim()) 'ZIPCODE_17_NOV
                    param(311) = New SQLiteParameter("@ZipCodeDec", StringUtil.GetLeft(dr("ZIPCODE_17_DEC").ToString, 5).Trim()) 'ZIPCODE_17_DEC

                    DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.CreateForm1095C, param)
                    MyMsg.FlushMemory()
                End If
            Next

            ' Runs once with no parameters after all rows are inserted, not once per row.
            DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.UpdateForm1095CBoolean, Nothing)
            MyMsg.FlushMemory()

            ' Drops rolled-back rows, whose Error equals 0 by numeric comparison. Removal runs in
            ' reverse so the indexes stay valid.
            For m As Integer = DtImportedExcel.Rows.Count - 1 To 0 Step -1
                If DtImportedExcel.Rows(m)("Error").ToString() = 0 Then
                    DtImportedExcel.Rows.RemoveAt(m)
                End If
            Next

            MyMsg.FlushMemory()

        Catch ex As Exception
            ' Form records saved before the failure stay in the database. The rows not yet reached
            ' get neither a form nor a rollback.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Save Tax Data")
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads one row into a RecipientVm and a new IrsForm1095Cvm, and adds how many 1095-C forms
    ''' already exist and how many earlier sheet rows repeat this person. It then returns
    ''' Validator1095C's messages, keyed as ValidateExcelData expects.
    ''' </summary>
    Private Function ValidateFields(drImportedExcel As DataRow, rowinExcelCount As Integer) As Dictionary(Of String, String)

        '//3.27.2019 Process Part 3 Recipient record
        Dim ImportPersonVm1 As RecipientVm
        ' The recipient is built with CurrMdiHostVm and the base CurrFilerVm, so both must be set
        ' before validation.
        ImportPersonVm1 = New RecipientVm(CurrMdiHostVm, CurrFilerVm, 0)

        ImportPersonVm1.TaxId = drImportedExcel("rfin").ToString().Trim()
        ImportPersonVm1.PersonNameFirst = drImportedExcel("rname1").ToString().Trim()
        ImportPersonVm1.PersonNameMiddle = drImportedExcel("MiddleName").ToString.Trim()
        ImportPersonVm1.PersonNameLast = drImportedExcel("LastName").ToString().Trim()
        ImportPersonVm1.PersonNameSuffix = String.Empty
        ImportPersonVm1.AddressLine1 = drImportedExcel("raddress1").ToString().Trim()
        ImportPersonVm1.AddressLine2 = drImportedExcel("raddress2").ToString().Trim()
        ImportPersonVm1.City = drImportedExcel("rcity").ToString().Trim()
        ImportPersonVm1.CountryCode = "US"
        ImportPersonVm1.Phone.Number = drImportedExcel("rphone").ToString().Trim()
        ImportPersonVm1.StateOrProvince = drImportedExcel("rstate").ToString().Trim()
        ImportPersonVm1.PostalCode = drImportedExcel("rzip").ToString().Trim()


        '//3.27.2019 Checking record count exist or not
        Dim rname As String
        ' Unlike DeleteExcelErrorData and Modify, the TIN here is the whole trimmed rfin, not the
        ' first 11 characters. The two keys differ only when rfin is longer than 11 characters
        ' after trimming.
        rname = DataEncryption.Encrypt(ImportPersonVm1.TaxId) & " " & StringUtil.GetLeft(drImportedExcel("rname1").ToString(), 40).Trim() & " " & StringUtil.GetLeft(drImportedExcel("LastName").ToString(), 40).Trim()
        rname = rname.Trim()

        Dim searchValues(2) As SQLiteParameter
        searchValues(0) = New SQLiteParameter("@FilerId", CurrFilerVm.Id)
        searchValues(1) = New SQLiteParameter("@Number", rname)
        Dim data = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, searchValues)
        Dim cnt As Integer = data.Tables(0).Rows.Count

        '//3.20.2019
        '//If cnt > 0 then check whether that form has already be imported or not?
        If cnt > 0 Then
            Dim RecipientId As String = data.Tables(0).Rows(0).Item("id").ToString()
            Dim formType As String = QueryBuilder.GetFormTypeByRecipient(RecipientId, "1095-C")
            cnt = DbUtils.ExecuteSqLiteDataset(DataConnString, formType, Nothing).Tables(0).Rows.Count
        End If


        ' A new form view-model is built for each row. After the loop in ValidateExcelData, the
        ' field holds the view-model of the last row that was validated.
        _vm = New IrsForm1095Cvm(ImportPersonVm1)
        _vm.IsCoverage = drImportedExcel("PART3_COVERAGE").ToString()

        Dim ParseIntValue As Integer
        ' Only values that parse as integers are assigned. Text such as "1." keeps the
        ' view-model's default CurrentAge, and the same rule applies to StartMonth.
        If Integer.TryParse(StringUtil.GetLeft(drImportedExcel("CURRENT_AGE").ToString(), 2).Trim(), ParseIntValue) Then
            _vm.CurrentAge = ParseIntValue
        End If

        If Integer.TryParse(StringUtil.GetLeft(drImportedExcel("MONTH_START").ToString(), 2).Trim(), ParseIntValue) Then
            _vm.StartMonth = ParseIntValue
        End If

        ' The all-month fields are checked at widths of 3, 7, 3 and 10 characters. UpdateTaxForm
        ' stores them at 2, 7, 2 and 5, so a value such as "1AB" is validated whole but saved as
        ' "1A".
        _vm.CoverageAllMonths = StringUtil.GetLeft(drImportedExcel("CODE_14_ALL").ToString(), 3).ToUpper().Trim()
        _vm.ContributionAllMonths = StringUtil.GetLeft(drImportedExcel("AMT_15_ALL").ToString(), 7).Trim()
        _vm.Section4980HAllMonths = StringUtil.GetLeft(drImportedExcel("CODE_16_ALL").ToString(), 3).ToUpper().Trim()
        _vm.ZipCodeAllMonths = StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_ALL").ToString(), 10).Trim()

        _vm.FNameList = New List(Of String)()
        _vm.MNameList = New List(Of String)()
        _vm.LNameList = New List(Of String)()
        _vm.SuffixList = New List(Of String)()
        _vm.SsnList = New List(Of String)()
        _vm.DobList = New List(Of String)()
        _vm.CheckAllMonthList = New List(Of Boolean)()
        _vm.CheckMonthList = New List(Of List(Of String))
        _vm.ExsitingCount = cnt
        _vm.RowinExcelCount = rowinExcelCount

        ' Index i holds Part III line i + 18, giving 13 entries from 0 to 12 in each list.
        For i As Integer = 0 To 12
            _vm.FNameList.Insert(i, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 18) & "A_a").ToString, 20).Trim())
            _vm.MNameList.Insert(i, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 18) & "A_b").ToString, 1).Trim())
            _vm.LNameList.Insert(i, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 18) & "A_c").ToString, 20).Trim())
            _vm.SsnList.Insert(i, StringUtil.GetLeft(drImportedExcel("PART3_" & (i + 18) & "B").ToString, 11).Trim())
            _vm.DobList.Insert(i, BaseExcelImport.GetDateTimeStr(drImportedExcel("PART3_" & (i + 18) & "C").ToString).Trim())
            ' CBool accepts the normalised D text that BooleanCheck wrote. Text that CBool cannot
            ' convert throws and ends validation in ValidateExcelData's Catch.
            _vm.CheckAllMonthList.Insert(i, CBool(drImportedExcel("PART3_" & (i + 18) & "D").ToString()))
        Next

        MyMsg.FlushMemory()

        ' Adds one list of 12 month strings per Part III line, with January at index 0, in the
        ' same line order as the lists above.
        For j As Integer = 0 To 12
            Dim chkMonths As New List(Of String)

            chkMonths.Insert(0, drImportedExcel("PART3_" & (j + 18) & "_JAN").ToString)
            chkMonths.Insert(1, drImportedExcel("PART3_" & (j + 18) & "_FEB").ToString)
            chkMonths.Insert(2, drImportedExcel("PART3_" & (j + 18) & "_MAR").ToString)
            chkMonths.Insert(3, drImportedExcel("PART3_" & (j + 18) & "_APR").ToString)
            chkMonths.Insert(4, drImportedExcel("PART3_" & (j + 18) & "_MAY").ToString)
            chkMonths.Insert(5, drImportedExcel("PART3_" & (j + 18) & "_JUNE").ToString)
            chkMonths.Insert(6, drImportedExcel("PART3_" & (j + 18) & "_JULY").ToString)
            chkMonths.Insert(7, drImportedExcel("PART3_" & (j + 18) & "_AUG").ToString)
            chkMonths.Insert(8, drImportedExcel("PART3_" & (j + 18) & "_SEPT").ToString)
            chkMonths.Insert(9, drImportedExcel("PART3_" & (j + 18) & "_OCT").ToString)
            chkMonths.Insert(10, drImportedExcel("PART3_" & (j + 18) & "_NOV").ToString)
            chkMonths.Insert(11, drImportedExcel("PART3_" & (j + 18) & "_DEC").ToString)

            _vm.CheckMonthList.Insert(j, chkMonths)
            MyMsg.FlushMemory()
        Next

        _vm.CoverageList = New List(Of String)()
        ' The monthly code lists use index 0 for January through index 11 for December. These
        ' codes are cut to two characters, as UpdateTaxForm stores them.
        _vm.CoverageList.Insert(0, StringUtil.GetLeft(drImportedExcel("CODE_14_JAN").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(1, StringUtil.GetLeft(drImportedExcel("CODE_14_FEB").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(2, StringUtil.GetLeft(drImportedExcel("CODE_14_MAR").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(3, StringUtil.GetLeft(drImportedExcel("CODE_14_APR").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(4, StringUtil.GetLeft(drImportedExcel("CODE_14_MAY").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(5, StringUtil.GetLeft(drImportedExcel("CODE_14_JUNE").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(6, StringUtil.GetLeft(drImportedExcel("CODE_14_JULY").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(7, StringUtil.GetLeft(drImportedExcel("CODE_14_AUG").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(8, StringUtil.GetLeft(drImportedExcel("CODE_14_SEPT").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(9, StringUtil.GetLeft(drImportedExcel("CODE_14_OCT").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(10, StringUtil.GetLeft(drImportedExcel("CODE_14_NOV").ToString(), 2).ToUpper().Trim())
        _vm.CoverageList.Insert(11, StringUtil.GetLeft(drImportedExcel("CODE_14_DEC").ToString(), 2).ToUpper().Trim())

        '//3.4.2019.
        _vm.ContributionList = New List(Of String)()
        _vm.ContributionList.Insert(0, StringUtil.GetLeft(drImportedExcel("AMT_15_JAN").ToString(), 7).Trim())
        _vm.ContributionList.Insert(1, StringUtil.GetLeft(drImportedExcel("AMT_15_FEB").ToString(), 7).Trim())
        _vm.ContributionList.Insert(2, StringUtil.GetLeft(drImportedExcel("AMT_15_MAR").ToString(), 7).Trim())
        _vm.ContributionList.Insert(3, StringUtil.GetLeft(drImportedExcel("AMT_15_APR").ToString(), 7).Trim())
        _vm.ContributionList.Insert(4, StringUtil.GetLeft(drImportedExcel("AMT_15_MAY").ToString(), 7).Trim())
        _vm.ContributionList.Insert(5, StringUtil.GetLeft(drImportedExcel("AMT_15_JUNE").ToString(), 7).Trim())
        _vm.ContributionList.Insert(6, StringUtil.GetLeft(drImportedExcel("AMT_15_JULY").ToString(), 7).Trim())
        _vm.ContributionList.Insert(7, StringUtil.GetLeft(drImportedExcel("AMT_15_AUG").ToString(), 7).Trim())
        _vm.ContributionList.Insert(8, StringUtil.GetLeft(drImportedExcel("AMT_15_SEPT").ToString(), 7).Trim())
        _vm.ContributionList.Insert(9, StringUtil.GetLeft(drImportedExcel("AMT_15_OCT").ToString(), 7).Trim())
        _vm.ContributionList.Insert(10, StringUtil.GetLeft(drImportedExcel("AMT_15_NOV").ToString(), 7).Trim())
        _vm.ContributionList.Insert(11, StringUtil.GetLeft(drImportedExcel("AMT_15_DEC").ToString(), 7).Trim())

        '//3.4.2019.
        _vm.Section4980HList = New List(Of String)()
        _vm.Section4980HList.Insert(0, StringUtil.GetLeft(drImportedExcel("CODE_16_JAN").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(1, StringUtil.GetLeft(drImportedExcel("CODE_16_FEB").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(2, StringUtil.GetLeft(drImportedExcel("CODE_16_MAR").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(3, StringUtil.GetLeft(drImportedExcel("CODE_16_APR").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(4, StringUtil.GetLeft(drImportedExcel("CODE_16_MAY").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(5, StringUtil.GetLeft(drImportedExcel("CODE_16_JUNE").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(6, StringUtil.GetLeft(drImportedExcel("CODE_16_JULY").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(7, StringUtil.GetLeft(drImportedExcel("CODE_16_AUG").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(8, StringUtil.GetLeft(drImportedExcel("CODE_16_SEPT").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(9, StringUtil.GetLeft(drImportedExcel("CODE_16_OCT").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(10, StringUtil.GetLeft(drImportedExcel("CODE_16_NOV").ToString(), 2).ToUpper().Trim())
        _vm.Section4980HList.Insert(11, StringUtil.GetLeft(drImportedExcel("CODE_16_DEC").ToString(), 2).ToUpper().Trim())


        _vm.ZipCodeList = New List(Of String)()
        ' Monthly zip codes are validated at up to 10 characters, twice the width UpdateTaxForm
        ' saves.
        _vm.ZipCodeList.Insert(0, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_JAN").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(1, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_FEB").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(2, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_MAR").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(3, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_APR").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(4, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_MAY").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(5, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_JUNE").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(6, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_JULY").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(7, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_AUG").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(8, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_SEPT").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(9, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_OCT").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(10, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_NOV").ToString(), 10).Trim())
        _vm.ZipCodeList.Insert(11, StringUtil.GetLeft(drImportedExcel("ZIPCODE_17_DEC").ToString(), 10).Trim())

        MyMsg.FlushMemory()

        Dim validator = New Validator1095C()
        Return validator.ValidImport(_vm)
    End Function
    ''' <summary>
    ''' Runs RollBackRecipientBusinessEntity for the entity matching the encrypted full trimmed
    ''' rfin, the first and last name, and an empty name2. UpdateTaxForm calls it only for rows
    ''' whose id is 0. The array has five slots, of which four are filled, and the return value is
    ''' always Nothing.
    ''' </summary>
    Private Function RollBackBusinessEntity(drImport As DataRow) As String

        Dim tinEncrypt = DataEncryption.Encrypt(drImport("rfin").ToString.Trim())
        Dim fname = drImport("rname1").ToString.Trim
        Dim lname = drImport("LastName").ToString.Trim

        Dim name2 As String = String.Empty


        Dim paramsRollBack(4) As SQLiteParameter
        paramsRollBack(0) = New SQLiteParameter("@TaxId", tinEncrypt)
        paramsRollBack(1) = New SQLiteParameter("@FirstName", fname)
        paramsRollBack(2) = New SQLiteParameter("@LastName", lname)
        paramsRollBack(3) = New SQLiteParameter("@name2", name2)

        DbUtils.ExecuteSqLiteNonQuery(DataConnString, QueryBuilder.RollBackRecipientBusinessEntity, paramsRollBack)

        Return Nothing
    End Function
#End Region

End Class
