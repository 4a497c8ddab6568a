Imports System.Globalization
Imports System.Reflection
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Namespace Efile

    ''' <summary>
    ''' Writes the e-file data objects (one FireForm data object per form) to an .xlsx workbook:
    ''' one sheet per data type (named after it, in order of first appearance), a header row with
    ''' the type's public property names in declaration order, then one row per object with every
    ''' value as text. The 1095-C list also holds its 1094-C objects, so it gives two sheets.
    ''' </summary>
    Public Class ExportExcelData

        ''' <summary>
        ''' Writes data to filePath, replacing any file there. sheetName and columns are not used
        ''' (the callers pass Nothing).
        ''' </summary>
        Public Sub Export(data As IEnumerable, filePath As String, sheetName As String, columns As IEnumerable(Of String))
            Dim groups = data.Cast(Of Object)().Where(Function(o) o IsNot Nothing).GroupBy(Function(o) o.GetType()).ToList()

            Using doc As SpreadsheetDocument = SpreadsheetDocument.Create(filePath, SpreadsheetDocumentType.Workbook)
                Dim bookPart As WorkbookPart = doc.AddWorkbookPart()
                bookPart.Workbook = New Workbook()
                Dim sheets As Sheets = bookPart.Workbook.AppendChild(New Sheets())
                If groups.Count = 0 Then
                    AddSheet(bookPart, sheets, "Sheet1", New List(Of PropertyInfo), New List(Of Object))
                End If
                For Each group In groups
                    Dim props As List(Of PropertyInfo) = group.Key.GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                        Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0).
                        OrderBy(Function(p) p.MetadataToken).ToList()
                    AddSheet(bookPart, sheets, group.Key.Name, props, group.ToList())
                Next
                bookPart.Workbook.Save()
            End Using
        End Sub

        Private Shared Sub AddSheet(bookPart As WorkbookPart, sheets As Sheets, name As String, props As List(Of PropertyInfo), items As List(Of Object))
            Dim sheetPart As WorksheetPart = bookPart.AddNewPart(Of WorksheetPart)()
            Dim rows As New SheetData()
            sheetPart.Worksheet = New Worksheet(rows)

            rows.Append(MakeRow(1, props.Select(Function(p) p.Name)))
            For i As Integer = 0 To items.Count - 1
                Dim item As Object = items(i)
                rows.Append(MakeRow(i + 2, props.Select(Function(p) Convert.ToString(p.GetValue(item, Nothing), CultureInfo.InvariantCulture))))
            Next
            sheetPart.Worksheet.Save()

            sheets.Append(New Sheet() With {
                .Id = bookPart.GetIdOfPart(sheetPart),
                .SheetId = CUInt(sheets.ChildElements.Count + 1),
                .Name = name})
        End Sub

        Private Shared Function MakeRow(rowIndex As Integer, values As IEnumerable(Of String)) As Row
            Dim row As New Row() With {.RowIndex = CUInt(rowIndex)}
            Dim col As Integer = 0
            For Each value As String In values
                col += 1
                row.Append(New Cell(New InlineString(New Text(If(value, String.Empty)) With {.Space = SpaceProcessingModeValues.Preserve})) With {
                    .CellReference = ColumnName(col) & rowIndex.ToString(CultureInfo.InvariantCulture),
                    .DataType = CellValues.InlineString})
            Next
            Return row
        End Function

        ''' <summary>1 gives "A", 27 gives "AA".</summary>
        Private Shared Function ColumnName(col As Integer) As String
            Dim name As String = String.Empty
            Do While col > 0
                name = ChrW(AscW("A"c) + (col - 1) Mod 26) & name
                col = (col - 1) \ 26
            Loop
            Return name
        End Function

    End Class

End Namespace
