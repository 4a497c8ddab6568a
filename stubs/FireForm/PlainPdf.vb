' Stand-in for the FireForm form library (PDF output), written from the callers in src; not the real library.
' A plain PDF writer: pages of text lines in Helvetica, nothing else. It lays out no form images.

Imports System.IO
Imports System.Text

Namespace FireFormPDF

    Friend Module PlainPdf

        Private Const PageWidth As Integer = 612
        Private Const PageHeight As Integer = 792
        Private Const Margin As Integer = 50
        Private Const FontSize As Integer = 10
        Private Const Leading As Integer = 12

        ' Each entry of pages is one page's lines; a page that holds more lines than fit runs on to the next.
        Public Function Write(pages As IEnumerable(Of List(Of String))) As Byte()
            Dim linesPerPage As Integer = (PageHeight - 2 * Margin) \ Leading
            Dim sheets As New List(Of List(Of String))
            For Each page In pages
                Dim start As Integer = 0
                Do
                    sheets.Add(page.GetRange(start, Math.Min(linesPerPage, page.Count - start)))
                    start += linesPerPage
                Loop While start < page.Count
            Next
            If sheets.Count = 0 Then sheets.Add(New List(Of String))

            ' Objects: 1 catalog, 2 page tree, 3 font, then a page and its content stream per sheet.
            Dim objects As New List(Of Byte())
            Dim ansi As Encoding = Encoding.GetEncoding(1252)
            Dim kids As New StringBuilder
            For i As Integer = 0 To sheets.Count - 1
                kids.Append(4 + 2 * i).Append(" 0 R ")
            Next
            objects.Add(ansi.GetBytes("<< /Type /Catalog /Pages 2 0 R >>"))
            objects.Add(ansi.GetBytes("<< /Type /Pages /Kids [" & kids.ToString().TrimEnd() & "] /Count " & sheets.Count & " >>"))
            objects.Add(ansi.GetBytes("<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"))
            For i As Integer = 0 To sheets.Count - 1
                Dim text As New StringBuilder
                text.Append("BT /F1 ").Append(FontSize).Append(" Tf ").Append(Leading).Append(" TL ")
                text.Append(Margin).Append(" "c).Append(PageHeight - Margin - FontSize).Append(" Td").Append(vbLf)
                For Each line In sheets(i)
                    text.Append("(").Append(Escape(line)).Append(") Tj T*").Append(vbLf)
                Next
                text.Append("ET")
                Dim content As Byte() = ansi.GetBytes(text.ToString())
                objects.Add(ansi.GetBytes("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & PageWidth & " " & PageHeight &
                                          "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (5 + 2 * i) & " 0 R >>"))
                Dim stream As New List(Of Byte)(ansi.GetBytes("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf))
                stream.AddRange(content)
                stream.AddRange(ansi.GetBytes(vbLf & "endstream"))
                objects.Add(stream.ToArray())
            Next

            Using output As New MemoryStream()
                Dim put = Sub(s As String)
                              Dim b As Byte() = ansi.GetBytes(s)
                              output.Write(b, 0, b.Length)
                          End Sub
                put("%PDF-1.4" & vbLf)
                Dim offsets As New List(Of Long)
                For i As Integer = 0 To objects.Count - 1
                    offsets.Add(output.Position)
                    put((i + 1) & " 0 obj" & vbLf)
                    output.Write(objects(i), 0, objects(i).Length)
                    put(vbLf & "endobj" & vbLf)
                Next
                Dim xref As Long = output.Position
                put("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
                For Each offset In offsets
                    put(offset.ToString("0000000000") & " 00000 n " & vbLf)
                Next
                put("trailer" & vbLf & "<< /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
                Return output.ToArray()
            End Using
        End Function

        ' Backslash and parentheses are escaped; characters outside Windows-1252 become "?" through the encoding.
        Private Function Escape(line As String) As String
            Return If(line, "").Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
        End Function

        ' The folder that stands for the printer: TAXSOFTWARE_PRINTER_DIR when set, else "printer" in the temp folder.
        Public Function PrinterFolder() As String
            Dim folder As String = Environment.GetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR")
            If String.IsNullOrEmpty(folder) Then folder = Path.Combine(Path.GetTempPath(), "printer")
            Directory.CreateDirectory(folder)
            Return folder
        End Function

    End Module

End Namespace
