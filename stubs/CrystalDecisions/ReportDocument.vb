' Stand-in for the Crystal Reports engine, written from the callers in src; not the real library.
' It lays out no report: ReportDocument keeps the data given to SetDataSource, and PrintToPrinter writes what
' would be printed (printer name, copies, collation, pages, margins, orientation, each section's height and every
' row of the data, column=value) to a new text file in the printer folder: the folder named by the environment
' variable TAXSOFTWARE_PRINTER_DIR when it is set, else "<temp>/printer".

Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument
        Implements IDisposable

        Private _dataSource As Object

        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ReportDefinition As New ReportDefinition

        ' Keeps a DataTable, a DataSet or any list of objects as the report's rows.
        Public Sub SetDataSource(dataSource As Object)
            _dataSource = dataSource
        End Sub

        ''' <summary>
        ''' Unlike Crystal Reports, which lays out the report and sends it to the printer, this only
        ''' writes a text record of the settings and data. The copy count, collation and page range
        ''' are written down as given, not applied.
        ''' </summary>
        Public Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            Dim text As New StringBuilder
            text.AppendLine("Printer: " & PrintOptions.PrinterName)
            text.AppendLine("Copies: " & nCopies & ", collated: " & collated)
            text.AppendLine("Pages: " & startPageN & " to " & endPageN)
            text.AppendLine("Margins: left " & PrintOptions.PageMargins.leftMargin & ", top " & PrintOptions.PageMargins.topMargin &
                           ", right " & PrintOptions.PageMargins.rightMargin & ", bottom " & PrintOptions.PageMargins.bottomMargin)
            text.AppendLine("Orientation: " & PrintOptions.PaperOrientation.ToString())
            ' Only sections a caller has already looked up by name appear here, because this
            ' Sections makes them on demand rather than reading them from a report file.
            For Each section In ReportDefinition.Sections.Named
                text.AppendLine("Section " & section.Key & ": height " & section.Value.Height)
            Next
            If TypeOf _dataSource Is DataSet Then
                For Each table As DataTable In DirectCast(_dataSource, DataSet).Tables
                    AppendRows(text, table)
                Next
            ElseIf TypeOf _dataSource Is DataTable Then
                AppendRows(text, DirectCast(_dataSource, DataTable))
            ElseIf TypeOf _dataSource Is IEnumerable Then
                Dim n As Integer = 0
                For Each item In DirectCast(_dataSource, IEnumerable)
                    n += 1
                    Dim values As New List(Of String)
                    For Each prop In item.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                        If prop.GetIndexParameters().Length = 0 Then values.Add(prop.Name & "=" & CellText(prop.GetValue(item, Nothing)))
                    Next
                    text.AppendLine("Row " & n & ": " & String.Join("; ", values))
                Next
            End If

            Dim folder As String = Environment.GetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "printer")
            Directory.CreateDirectory(folder)
            Dim stamp As String = "report_" & DateTime.Now.ToString("yyyyMMdd-HHmmss-fff", CultureInfo.InvariantCulture)
            Dim target As String = Path.Combine(folder, stamp & ".txt")
            Dim suffix As Integer = 1
            While File.Exists(target)
                suffix += 1
                target = Path.Combine(folder, stamp & "_" & suffix & ".txt")
            End While
            Using printed As New StreamWriter(New FileStream(target, FileMode.CreateNew), New UTF8Encoding(False))
                printed.Write(text.ToString())
            End Using
        End Sub

        Private Shared Sub AppendRows(text As StringBuilder, table As DataTable)
            text.AppendLine("Table " & table.TableName & ": " & table.Rows.Count & " rows")
            For r As Integer = 0 To table.Rows.Count - 1
                Dim values As New List(Of String)
                For Each column As DataColumn In table.Columns
                    values.Add(column.ColumnName & "=" & CellText(table.Rows(r)(column)))
                Next
                text.AppendLine("Row " & (r + 1) & ": " & String.Join("; ", values))
            Next
        End Sub

        Private Shared Function CellText(value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        ' Lets go of the data; the print settings stay as they were.
        Public Sub Close()
            _dataSource = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

    End Class

    Public Class PrintOptions

        Private _pageMargins As PageMargins

        Public Property PrinterName As String
        Public Property PaperOrientation As PaperOrientation

        Public ReadOnly Property PageMargins As PageMargins
            Get
                Return _pageMargins
            End Get
        End Property

        Public Sub ApplyPageMargins(margins As PageMargins)
            _pageMargins = margins
        End Sub

    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New Sections
    End Class

    ' The report's sections by name; asking twice for a name gives the same Section.
    Public Class Sections

        Friend ReadOnly Named As New SortedDictionary(Of String, Section)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(name As String) As Section
            Get
                Dim found As Section = Nothing
                If Not Named.TryGetValue(name, found) Then
                    found = New Section
                    Named.Add(name, found)
                End If
                Return found
            End Get
        End Property

    End Class

    Public Class Section
        Public Property Height As Integer
    End Class

End Namespace

Namespace CrystalDecisions.Shared

    Public Structure PageMargins
        Public leftMargin As Integer
        Public topMargin As Integer
        Public rightMargin As Integer
        Public bottomMargin As Integer
    End Structure

    ''' <summary>
    ''' This stub has only DefaultPaperOrientation; the Crystal Reports enum also has Portrait and
    ''' Landscape.
    ''' </summary>
    Public Enum PaperOrientation
        DefaultPaperOrientation
    End Enum

End Namespace
