' Stand-in for the FireForm form library (form output), written from the callers in src; not the real library.
' PrintToPDF returns a PDF (a Stream at position 0) that lists, form by form, every field name and value of the
' data objects it was given; Print writes the same PDF as a new file into the printer folder:
' the folder named by the environment variable TAXSOFTWARE_PRINTER_DIR when it is set, else "<temp>/printer".

Imports System.Globalization
Imports System.IO
Imports System.Reflection

Namespace FireFormPDF

    ' A form output that makes PDF documents (the backers, i.e. instruction pages, only do this).
    Public MustInherit Class PdfFormOutput

        Public Function PrintToPDF(data As IEnumerable, options As PrintParameters) As Stream
            Return New MemoryStream(PlainPdf.Write(FormPages(data, options)), False)
        End Function

        ' One page per data object: what was printed and how, the default fields, then each property of the object.
        Private Function FormPages(data As IEnumerable, options As PrintParameters) As List(Of List(Of String))
            Dim forms As New List(Of Object)
            For Each form In data
                forms.Add(form)
            Next
            Dim pages As New List(Of List(Of String))
            For i As Integer = 0 To forms.Count - 1
                Dim lines As New List(Of String) From {
                    Me.GetType().Name & ": form " & (i + 1) & " of " & forms.Count & " (" & forms(i).GetType().Name & ")",
                    "Print type: " & options.PrintType.ToString() & "   Form kind: " & options.FormKind.ToString(),
                    "Pre-printed offset: " & options.PrePrintedOffset.X & ", " & options.PrePrintedOffset.Y &
                        "   Size offset: " & options.PrePrintedSizeOffset.X & ", " & options.PrePrintedSizeOffset.Y}
                For Each field In options.DefaultData
                    lines.Add(field.Name & ": " & field.Value)
                Next
                lines.Add("")
                Dim properties As PropertyInfo() = forms(i).GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                Array.Sort(properties, Function(a, b) a.MetadataToken.CompareTo(b.MetadataToken))
                For Each prop In properties
                    lines.Add(prop.Name & ": " & FieldText(prop.GetValue(forms(i), Nothing)))
                Next
                pages.Add(lines)
            Next
            Return pages
        End Function

        Private Shared Function FieldText(value As Object) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is Decimal Then Return CDec(value).ToString("0.00", CultureInfo.InvariantCulture)
            If TypeOf value Is Date Then
                Return If(CDate(value) = Date.MinValue, "", CDate(value).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture))
            End If
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

    End Class

    ' A form output that can also go to the printer.
    Public MustInherit Class PrintFormOutput
        Inherits PdfFormOutput

        Public Sub Print(data As IEnumerable, options As PrintParameters)
            Dim folder As String = PlainPdf.PrinterFolder()
            Dim stamp As String = Me.GetType().Name & "_" & DateTime.Now.ToString("yyyyMMdd-HHmmss-fff", CultureInfo.InvariantCulture)
            Dim target As String = Path.Combine(folder, stamp & ".pdf")
            Dim n As Integer = 1
            While File.Exists(target)
                n += 1
                target = Path.Combine(folder, stamp & "_" & n & ".pdf")
            End While
            Using pdf As Stream = PrintToPDF(data, options), printed As New FileStream(target, FileMode.CreateNew)
                pdf.CopyTo(printed)
            End Using
        End Sub

    End Class

End Namespace
