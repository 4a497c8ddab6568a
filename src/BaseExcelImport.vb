Imports System.Configuration
Imports System.Data.SQLite
Imports System.Globalization
Imports System.Text
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

''' <summary>
''' Base for the spreadsheet import view models of the SQLite family. Derived classes supply the
''' worksheet name and each import step; this class holds the shared state, reads the workbook and
''' keeps the steps several imports share.
''' </summary>
Public MustInherit Class BaseExcelImport
    Inherits BaseVm

    Public Const GLOBAL_MAX_LENGTH_25 As Integer = 25
    Public Const GLOBAL_MAX_LENGTH_40 As Integer = 40

    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Created with the instance, so derived classes never find these tables Nothing unless they
    ''' reassign them.
    ''' </summary>
    Protected DtError As New DataTable
    Protected DtImportedExcel As New DataTable

    ''' <summary>
    ''' The name of the worksheet that holds the rows to import.
    ''' </summary>
    Protected MustOverride Property NameOfExcelWorksheet() As Object

    ''' <summary>
    ''' The number of worksheet rows ReadExcelFile reads, the header row included.
    ''' </summary>
    Protected Property TotalRows As Integer
    Protected Property StrValidationResult As String
    Protected Property StrErrorResult As New StringBuilder

    Protected ReadOnly Property Context As New TaxSoftwareDataEntities()

    ''' <summary>
    ''' The program setting "TaxSoftwareConnection", read on every access as _Base.DBConnString
    ''' reads it.
    ''' </summary>
    Protected ReadOnly Property DbConnString() As String
        Get
            Return ConfigurationManager.ConnectionStrings("TaxSoftwareConnection").ToString
        End Get
    End Property

    Public ReadOnly Property FilerId As Integer
        Get
            Return CurrFilerVm.Id
        End Get
    End Property

    ''' <summary>
    ''' Only stores the filer.
    ''' </summary>
    Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

#Region "Import steps"

    ''' <summary>
    ''' Imports with settings of their own override this.
    ''' </summary>
    Protected Overridable Sub SetSettings()
    End Sub

    Public MustOverride Function GetExcelData(ByVal excelFileLocation As String, ByVal countOfRecords As Integer, ByRef excelDataTable As DataTable) As String

    Public MustOverride Sub DeleteData()

    Public MustOverride Sub PrepareData()

    Protected MustOverride Function RemoveImportInstructionRows() As String

    Protected MustOverride Function CreateImportDataTableFields() As String

    Protected MustOverride Function CreateImportDataErrors() As String

    Public MustOverride Function ValidateExcelData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function GetImportErrorData(ByRef excelErrorTable As DataTable) As String

    Public MustOverride Function DeleteExcelErrorData(ByRef excelDataTable As DataTable) As String

    Public MustOverride Function SaveToErrorExcel(ByRef excelDataTable As DataTable) As String

    ''' <summary>
    ''' Imports whose Modify saves every recipient do not override this, and it saves nothing.
    ''' </summary>
    Public Overridable Overloads Function Update(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)
        Return Nothing
    End Function

    Public MustOverride Function Modify(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

    Public MustOverride Function UpdateTaxForm(ByRef excelDataTable As DataTable) As Dictionary(Of String, String)

#End Region

#Region "Repository members"

    ' An import holds no record of its own, so these report nothing to do.

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Overrides Function CancelEdit() As String
        Return String.Empty
    End Function

    Public Overrides Function Add() As String
        Return String.Empty
    End Function

    Public Overrides Function Delete() As String
        Return String.Empty
    End Function

    Public Overrides Function GetData() As String
        Return String.Empty
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Return String.Empty
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

#End Region

#Region "Shared steps"

    ''' <summary>
    ''' Reads the worksheet named worksheetName into DtImportedExcel: row 1 names the columns and
    ''' rows 2 to rowCount are the data, columns A onwards up to columnCount. Every cell is text
    ''' (a date is its serial day number, a true/false cell "True"/"False"); an empty cell is
    ''' DBNull. Columns already in the table are filled by name, others are added. A missing
    ''' worksheet throws.
    ''' </summary>
    Protected Sub ReadExcelFile(ByVal excelFilePath As String, ByVal worksheetName As Object, ByVal rowCount As Integer, ByVal columnCount As Integer)
        Using document As SpreadsheetDocument = SpreadsheetDocument.Open(excelFilePath, False)
            Dim workbook As WorkbookPart = document.WorkbookPart
            Dim sheet As Sheet = workbook.Workbook.Descendants(Of Sheet)().FirstOrDefault(
                Function(s) String.Equals(s.Name?.Value, CStr(worksheetName), StringComparison.OrdinalIgnoreCase))
            If sheet Is Nothing Then
                Throw New ArgumentException("The workbook has no worksheet named " & CStr(worksheetName) & ".")
            End If
            Dim sharedStrings As String() = Nothing
            If workbook.SharedStringTablePart IsNot Nothing Then
                sharedStrings = workbook.SharedStringTablePart.SharedStringTable.Elements(Of SharedStringItem)().Select(Function(item) item.InnerText).ToArray()
            End If
            Dim sheetPart As WorksheetPart = CType(workbook.GetPartById(sheet.Id.Value), WorksheetPart)

            ' Cell texts by sheet row number; a row or cell the file leaves out stays Nothing.
            Dim cells As New Dictionary(Of Integer, String())
            Dim lastRow As Integer = 0
            Dim rowNumber As Integer = 0
            For Each sheetRow As Row In sheetPart.Worksheet.Descendants(Of Row)()
                rowNumber = If(sheetRow.RowIndex Is Nothing, rowNumber + 1, CInt(sheetRow.RowIndex.Value))
                If rowNumber > rowCount Then Continue For
                Dim texts(columnCount - 1) As String
                Dim position As Integer = 0
                For Each sheetCell As Cell In sheetRow.Elements(Of Cell)()
                    position = If(sheetCell.CellReference Is Nothing, position + 1, ColumnNumber(sheetCell.CellReference.Value))
                    If position <= columnCount Then texts(position - 1) = CellText(sheetCell, sharedStrings)
                Next
                cells(rowNumber) = texts
                lastRow = Math.Max(lastRow, rowNumber)
            Next

            Dim names(columnCount - 1) As String
            Dim header As String() = Nothing
            cells.TryGetValue(1, header)
            For col As Integer = 0 To columnCount - 1
                Dim name As String = If(header Is Nothing, Nothing, header(col))
                name = If(String.IsNullOrWhiteSpace(name), "F" & (col + 1), name.Trim())
                If Array.IndexOf(names, name, 0, col) >= 0 Then name &= (col + 1)
                names(col) = name
                If Not DtImportedExcel.Columns.Contains(name) Then DtImportedExcel.Columns.Add(name, GetType(String))
            Next

            For rowNumber = 2 To lastRow
                Dim texts As String() = Nothing
                cells.TryGetValue(rowNumber, texts)
                Dim newRow As DataRow = DtImportedExcel.NewRow()
                For col As Integer = 0 To columnCount - 1
                    If texts IsNot Nothing AndAlso texts(col) IsNot Nothing Then newRow(names(col)) = texts(col)
                Next
                DtImportedExcel.Rows.Add(newRow)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' "A1" gives 1, "AB12" gives 28.
    ''' </summary>
    Private Shared Function ColumnNumber(ByVal cellReference As String) As Integer
        Dim number As Integer = 0
        For Each c As Char In cellReference.ToUpperInvariant()
            If c < "A"c OrElse c > "Z"c Then Exit For
            number = number * 26 + (AscW(c) - AscW("A"c) + 1)
        Next
        Return number
    End Function

    Private Shared Function CellText(ByVal sheetCell As Cell, ByVal sharedStrings As String()) As String
        Dim dataType As CellValues = If(sheetCell.DataType Is Nothing, CellValues.Number, sheetCell.DataType.Value)
        If dataType = CellValues.InlineString Then Return sheetCell.InlineString?.InnerText
        Dim raw As String = sheetCell.CellValue?.Text
        If String.IsNullOrEmpty(raw) Then Return Nothing
        Select Case dataType
            Case CellValues.SharedString
                Return sharedStrings(Integer.Parse(raw, CultureInfo.InvariantCulture))
            Case CellValues.Boolean
                Return If(raw = "1", "True", "False")
            Case CellValues.Number
                Dim number As Double
                If Double.TryParse(raw, NumberStyles.Float, CultureInfo.InvariantCulture, number) AndAlso Math.Abs(number) < 1.0E+28 Then
                    Return Convert.ToDecimal(number).ToString(CultureInfo.InvariantCulture)
                End If
        End Select
        Return raw
    End Function

    ''' <summary>
    ''' Removes, in place, every row whose cells are all empty or DBNull, and returns the same
    ''' table. A row with any filled cell is kept; with no columns, nothing is removed.
    ''' </summary>
    Public Shared Function DeleteExtraNum(ByRef excelDataTable As DataTable) As DataTable
        Dim flag As Boolean
        ' Walks rows from last to first so RemoveAt never shifts a row not yet checked.
        For i As Integer = excelDataTable.Rows.Count To 1 Step -1
            flag = False
            For j As Integer = excelDataTable.Columns.Count To 1 Step -1
                If excelDataTable.Rows(i - 1)(j - 1) IsNot Nothing Then
                    If Not String.IsNullOrEmpty(excelDataTable.Rows(i - 1)(j - 1).ToString) Then
                        flag = False
                        Exit For
                    Else
                        flag = True
                    End If
                End If
            Next
            If flag Then excelDataTable.Rows.RemoveAt(i - 1)
        Next
        Return excelDataTable
    End Function

    ''' <summary>
    ''' Turns a cell value into date text. A numeric value is taken as an Excel serial day
    ''' number, so "43101" gives 1 January 2018. Other text is parsed with the current culture
    ''' and returned as a short date. Text that does not parse is returned unchanged, and empty
    ''' input gives "".
    ''' </summary>
    Public Shared Function GetDateTimeStr(ByVal dtStr As String) As String
        If String.IsNullOrEmpty(dtStr) Then Return String.Empty
        If IsNumeric(dtStr) Then Return DateTime.FromOADate(Convert.ToInt32(Fix(CDbl(dtStr)))).ToString("d")
        Dim result As DateTime
        If DateTime.TryParse(dtStr, result) Then Return result.ToString("d")
        Return dtStr
    End Function

    ''' <summary>
    ''' The value stored for an imported amount: an empty cell is 0, a number its Decimal value;
    ''' other text is passed on unchanged.
    ''' </summary>
    Protected Function CheckImportAmt(ByVal amount As Object) As Object
        Dim text As String = If(amount Is Nothing OrElse IsDBNull(amount), String.Empty, amount.ToString().Trim())
        If text = String.Empty Then Return 0D
        If IsNumeric(text) Then Return CDec(text)
        Return text
    End Function

    ''' <summary>
    ''' The code of the state or province named provinceName in the country countryCode, as
    ''' stored in lkupStateOrProvince; a name that matches none is returned unchanged.
    ''' </summary>
    Protected Function GetProvince(ByVal countryCode As String, ByVal provinceName As String) As String
        Dim code As String = (From p In Context.lkupStateOrProvinces
                              Where p.CountryCode = countryCode AndAlso p.Name = provinceName
                              Select p.StateOrProvinceCode).FirstOrDefault()
        Return If(code, provinceName)
    End Function

    ''' <summary>
    ''' Sets the Error column of each row to the id of the filer's recipient whose description is
    ''' the encrypted TIN, first name, last name and company name (rfin, rname1, LastName and
    ''' CompanyName, as Modify stores it), or to "0" when there is none. Returns an error message,
    ''' or "" when all rows were looked up.
    ''' </summary>
    Public Shared Function PrepareDataWithName2(ByVal importTable As DataTable, ByVal currentFilerId As Integer) As String
        Return PrepareRecipientIds(importTable, currentFilerId, True)
    End Function

    ''' <summary>
    ''' As PrepareDataWithName2, for imports of persons: the description has no company name.
    ''' </summary>
    Public Shared Function PrepareDataPersonal(ByVal importTable As DataTable, ByVal currentFilerId As Integer) As String
        Return PrepareRecipientIds(importTable, currentFilerId, False)
    End Function

    Private Shared Function PrepareRecipientIds(ByVal importTable As DataTable, ByVal currentFilerId As Integer, ByVal withName2 As Boolean) As String
        Try
            For Each row As DataRow In importTable.Rows
                Dim description As String = DataEncryption.Encrypt(StringUtil.GetLeft(row("rfin"), 11).Trim()) & " " &
                    StringUtil.GetLeft(row("rname1"), GLOBAL_MAX_LENGTH_40).Trim() & " " & StringUtil.GetLeft(row("LastName"), GLOBAL_MAX_LENGTH_40).Trim()
                If withName2 Then description &= " " & StringUtil.GetLeft(row("CompanyName"), GLOBAL_MAX_LENGTH_40).Trim()
                Dim parameters(1) As SQLiteParameter
                parameters(0) = New SQLiteParameter("@FilerId", currentFilerId)
                parameters(1) = New SQLiteParameter("@Number", description.Trim())
                Dim found As DataTable = DbUtils.ExecuteSqLiteDataset(DataConnString, QueryBuilder.GetRecipientIdByFilerAndDescription, parameters).Tables(0)
                row("Error") = If(found.Rows.Count > 0, found.Rows(0)("id").ToString(), "0")
            Next
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Replaces the filer's stored import errors with the rows of errorTable (rfin, rname1,
    ''' LastName, CompanyName, raddress1, raddress2, rcity, rstate, rzip, FileType, Error),
    ''' numbered from the last row. Returns an error message, or "".
    ''' </summary>
    Public Shared Function SaveToErrorExcelWithName2(ByVal errorTable As DataTable, ByVal currentFilerId As Integer) As String
        Return SaveErrorRows(errorTable, currentFilerId, True)
    End Function

    ''' <summary>
    ''' As SaveToErrorExcelWithName2, for imports of persons: errorTable has no CompanyName.
    ''' </summary>
    Public Shared Function SaveToErrorExcelPersonal(ByVal errorTable As DataTable, ByVal currentFilerId As Integer) As String
        Return SaveErrorRows(errorTable, currentFilerId, False)
    End Function

    Private Shared Function SaveErrorRows(ByVal errorTable As DataTable, ByVal currentFilerId As Integer, ByVal withName2 As Boolean) As String
        Try
            Using errorContext As New TaxSoftwareDataEntities()
                errorContext.ErrorExcels.RemoveRange(errorContext.ErrorExcels.Where(Function(x) x.FilerId = currentFilerId))
                errorContext.SaveChanges()
                Dim recordCount As Integer = 0
                For i As Integer = errorTable.Rows.Count - 1 To 0 Step -1
                    Dim row As DataRow = errorTable.Rows(i)
                    recordCount += 1
                    Dim errorRecord As New ErrorExcel With {
                        .FilerId = currentFilerId,
                        .RecordCountPerFiler = recordCount,
                        .TaxId = row("rfin").ToString(),
                        .FirstName = row("rname1").ToString(),
                        .LastName = row("LastName").ToString(),
                        .Address1 = row("raddress1").ToString(),
                        .Address2 = row("raddress2").ToString(),
                        .City = row("rcity").ToString(),
                        .State = row("rstate").ToString(),
                        .Zip = row("rzip").ToString(),
                        .FileType = row("FileType").ToString(),
                        .ValidationError = row("Error").ToString()
                    }
                    If withName2 Then errorRecord.CompanyName = row("CompanyName").ToString()
                    errorContext.ErrorExcels.Add(errorRecord)
                Next
                errorContext.SaveChanges()
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

#End Region

End Class
