' Stand-in for the maker's e-file web service (the server side of LanraNix.Utilities.WebApiCall); not the real service.
' A small HTTP server on 127.0.0.1 that holds one e-file account, signs it in, stores the uploaded workbook, imports it
' (reads its rows with OpenXml), answers the import status and serves a preview page of the imported forms.
'   EfileServer.exe --port <port> --user <e-mail> --password <password>
' It prints "listening on http://127.0.0.1:<port>/" and runs until it is killed or its standard input closes.
' The requests and answers are those listed on WebApiCall.

Imports System.IO
Imports System.Net
Imports System.Text
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Main starts an HttpListener whose requests a background thread serves one at a time, then waits
''' on standard input. Serve runs Handle under the Gate lock, which guards the session, upload and
''' import fields, and turns a thrown exception into a 500 answer. Apart from token, login and
''' preview, the /api calls need a known session whose recorded authority matches the site query
''' value. Import runs on a pool task outside the lock; through SetStatus and Gate it records
''' progress and result only while the stored path is still the one it started with, so a later
''' upload or delete voids it.
''' </summary>
Module Program

    ''' <summary>One imported sheet: its name, header row and data rows.</summary>
    Private Class ImportedSheet
        Public Name As String
        Public Header As List(Of String)
        Public Rows As New List(Of List(Of String))
    End Class

    Private ReadOnly Gate As New Object()
    Private _user As String
    Private _password As String
    Private _folder As String
    Private ReadOnly UserTokens As New HashSet(Of String)
    ' session token -> the site (host:port) the account signed in at
    Private ReadOnly Sessions As New Dictionary(Of String, String)
    Private _uploadFile As String            ' path of the stored workbook, Nothing when none
    Private _importStatus As String          ' Nothing until an import is started
    Private _imported As List(Of ImportedSheet)

    Function Main(args As String()) As Integer
        Dim port As Integer
        For i As Integer = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : Integer.TryParse(args(i + 1), port)
                Case "--user" : _user = args(i + 1)
                Case "--password" : _password = args(i + 1)
            End Select
        Next
        If port <= 0 OrElse String.IsNullOrEmpty(_user) OrElse String.IsNullOrEmpty(_password) Then
            Console.Error.WriteLine("usage: EfileServer --port <port> --user <e-mail> --password <password>")
            Return 2
        End If

        _folder = Path.Combine(Path.GetTempPath(), "EfileServer-" & port.ToString())
        Directory.CreateDirectory(_folder)
        Dim url As String = "http://127.0.0.1:" & port.ToString() & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(url)
        listener.Start()
        Dim loopThread As New Threading.Thread(Sub() Serve(listener)) With {.IsBackground = True}
        loopThread.Start()
        Console.WriteLine("listening on " & url)
        Console.Out.Flush()

        Console.In.ReadToEnd()
        listener.Stop()
        Return 0
    End Function

    Private Sub Serve(listener As HttpListener)
        Do While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim status As Integer = 200
            Dim contentType As String = "text/plain; charset=utf-8"
            Dim answer As String
            Try
                SyncLock Gate
                    answer = Handle(context.Request, status, contentType)
                End SyncLock
            Catch ex As Exception
                status = 500
                answer = "Error: " & ex.Message
            End Try
            Try
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
                context.Response.StatusCode = status
                context.Response.KeepAlive = False
                context.Response.ContentType = contentType
                context.Response.ContentLength64 = bytes.Length
                context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                context.Response.Close()
            Catch ex As Exception
                ' The client went away; serve the next request.
            End Try
        Loop
    End Sub

    Private Function Handle(request As HttpListenerRequest, ByRef status As Integer, ByRef contentType As String) As String
        Dim path As String = request.Url.AbsolutePath.TrimEnd("/"c).ToLowerInvariant()
        Dim query = request.QueryString

        Select Case path
            Case "/api/token"
                Dim form = ReadForm(request)
                If String.Equals(form("email"), _user, StringComparison.OrdinalIgnoreCase) AndAlso form("password") = _password Then
                    Dim token As String = Guid.NewGuid().ToString("N")
                    UserTokens.Add(token)
                    Return token
                End If
                status = 401
                Return "Invalid e-mail or password"

            Case "/api/login"
                Dim token As String = ReadForm(request)("token")
                If token IsNot Nothing AndAlso UserTokens.Contains(token) Then
                    Dim session As String = Guid.NewGuid().ToString("N")
                    Sessions(session) = request.Url.Authority.ToLowerInvariant()
                    Return session
                End If
                status = 401
                Return "Invalid token"

            Case "/preview"
                contentType = "text/html; charset=utf-8"
                If Not UserTokens.Contains(If(query("user"), "")) OrElse Not Sessions.ContainsKey(If(query("session"), "")) Then
                    status = 401
                    Return "<html><body><p>Not signed in</p></body></html>"
                End If
                Return PreviewPage()
        End Select

        If Not path.StartsWith("/api/", StringComparison.Ordinal) Then
            status = 404
            Return "Not found: " & path
        End If

        ' The API calls need an open session for the partner site they name.
        Dim site As String = Nothing
        If Not Sessions.TryGetValue(If(query("session"), ""), site) Then
            status = 401
            Return "Not signed in"
        End If
        Dim siteUri As Uri = Nothing
        If Not Uri.TryCreate(query("site"), UriKind.Absolute, siteUri) OrElse siteUri.Authority.ToLowerInvariant() <> site Then
            status = 403
            Return "The account does not belong to the site " & query("site")
        End If

        Select Case path
            Case "/api/upload"
                ' A new upload replaces the stored workbook and its import.
                DeleteUpload()
                Dim name As String = IO.Path.GetFileName(If(query("file"), ""))
                Dim stored As String = IO.Path.Combine(_folder, If(name = "", "upload.xlsx", name))
                Using file As FileStream = IO.File.Create(stored)
                    request.InputStream.CopyTo(file)
                End Using
                If New FileInfo(stored).Length = 0 Then
                    IO.File.Delete(stored)
                    status = 400
                    Return "The uploaded file is empty"
                End If
                _uploadFile = stored
                Return "File Uploaded: " & IO.Path.GetFileName(stored) & " (" & New FileInfo(stored).Length.ToString() & " bytes)"

            Case "/api/import/start"
                If _uploadFile Is Nothing Then
                    status = 404
                    Return "No uploaded file"
                End If
                If _importStatus = "Starting Import" OrElse _importStatus = "Loading data" OrElse (_importStatus IsNot Nothing AndAlso _importStatus.StartsWith("Saving", StringComparison.Ordinal)) Then
                    status = 409
                    Return "An import is running"
                End If
                _importStatus = "Starting Import"
                _imported = Nothing
                Dim file As String = _uploadFile
                Threading.Tasks.Task.Run(Sub() Import(file))
                Return "Import started"

            Case "/api/import/status"
                If _uploadFile Is Nothing Then Return "No uploaded file"
                ' The workbook's name starts with its form ("1099NEC-..." for "1099-NEC").
                Dim fileForm As String = IO.Path.GetFileNameWithoutExtension(_uploadFile).Split("-"c)(0)
                If Not String.Equals(fileForm, If(query("form"), "").Replace("-", ""), StringComparison.OrdinalIgnoreCase) Then
                    Return "No import of " & query("form")
                End If
                Return If(_importStatus, "Not imported")

            Case "/api/import/delete"
                If _uploadFile Is Nothing Then
                    status = 404
                    Return "No uploaded file"
                End If
                Dim name As String = IO.Path.GetFileName(_uploadFile)
                DeleteUpload()
                Return "Deleted " & name
        End Select

        status = 404
        Return "Not found: " & path
    End Function

    Private Sub DeleteUpload()
        If _uploadFile IsNot Nothing AndAlso IO.File.Exists(_uploadFile) Then IO.File.Delete(_uploadFile)
        _uploadFile = Nothing
        _importStatus = Nothing
        _imported = Nothing
    End Sub

    Private Sub SetStatus(file As String, status As String)
        SyncLock Gate
            ' An upload or delete in the meantime makes this import void.
            If file = _uploadFile Then _importStatus = status
        End SyncLock
    End Sub

    ''' <summary>Reads every sheet of the workbook: the first row is the header, each later non-empty row one form.</summary>
    Private Sub Import(file As String)
        Try
            SetStatus(file, "Loading data")
            Dim sheets As New List(Of ImportedSheet)
            Using doc As SpreadsheetDocument = SpreadsheetDocument.Open(file, False)
                Dim book As WorkbookPart = doc.WorkbookPart
                Dim strings As SharedStringTablePart = book.SharedStringTablePart
                For Each sheet As Sheet In book.Workbook.Sheets.Elements(Of Sheet)()
                    Dim part As WorksheetPart = CType(book.GetPartById(sheet.Id.Value), WorksheetPart)
                    Dim imported As New ImportedSheet With {.Name = sheet.Name.Value}
                    For Each row As Row In part.Worksheet.Descendants(Of Row)()
                        Dim values As New List(Of String)
                        For Each cell As Cell In row.Elements(Of Cell)()
                            Dim col As Integer = If(cell.CellReference Is Nothing, values.Count, ColumnIndex(cell.CellReference.Value))
                            Do While values.Count < col
                                values.Add(String.Empty)
                            Loop
                            values.Add(CellText(cell, strings))
                        Next
                        If imported.Header Is Nothing Then
                            imported.Header = values
                        ElseIf values.Exists(Function(v) v <> String.Empty) Then
                            imported.Rows.Add(values)
                        End If
                    Next
                    If imported.Header IsNot Nothing Then sheets.Add(imported)
                Next
            End Using

            Dim forms As Integer = sheets.Sum(Function(s) s.Rows.Count)
            SetStatus(file, "Saving " & forms.ToString() & " forms")
            SyncLock Gate
                If file <> _uploadFile Then Return
                If forms = 0 Then
                    _importStatus = "Failed: the workbook holds no forms"
                Else
                    _imported = sheets
                    _importStatus = "Completed"
                End If
            End SyncLock
        Catch ex As Exception
            SetStatus(file, "Failed: " & ex.Message)
        End Try
    End Sub

    Private Function CellText(cell As Cell, strings As SharedStringTablePart) As String
        If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.SharedString AndAlso strings IsNot Nothing Then
            Return strings.SharedStringTable.Elements(Of SharedStringItem)().ElementAt(Integer.Parse(cell.CellValue.Text)).InnerText
        End If
        If cell.DataType IsNot Nothing AndAlso cell.DataType.Value = CellValues.InlineString Then
            Return If(cell.InlineString Is Nothing, String.Empty, cell.InlineString.InnerText)
        End If
        Return If(cell.CellValue Is Nothing, String.Empty, cell.CellValue.Text)
    End Function

    ''' <summary>"A1" gives 0, "AB7" gives 27.</summary>
    Private Function ColumnIndex(reference As String) As Integer
        Dim index As Integer = 0
        For Each c As Char In reference.ToUpperInvariant()
            If c < "A"c OrElse c > "Z"c Then Exit For
            index = index * 26 + (AscW(c) - AscW("A"c) + 1)
        Next
        Return index - 1
    End Function

    Private Function PreviewPage() As String
        Dim html As New StringBuilder("<html><head><title>Imported forms</title></head><body>")
        If _imported Is Nothing Then
            html.Append("<p>No completed import</p>")
        Else
            html.Append("<h1>Imported forms</h1><p>File: " & WebUtility.HtmlEncode(IO.Path.GetFileName(_uploadFile)) &
                        ", forms: " & _imported.Sum(Function(s) s.Rows.Count).ToString() & "</p>")
            For Each sheet As ImportedSheet In _imported
                html.Append("<h2>" & WebUtility.HtmlEncode(sheet.Name) & "</h2><table border=""1""><tr>")
                For Each name As String In sheet.Header
                    html.Append("<th>" & WebUtility.HtmlEncode(name) & "</th>")
                Next
                html.Append("</tr>")
                For Each row As List(Of String) In sheet.Rows
                    html.Append("<tr>")
                    For Each value As String In row
                        html.Append("<td>" & WebUtility.HtmlEncode(value) & "</td>")
                    Next
                    html.Append("</tr>")
                Next
                html.Append("</table>")
            Next
        End If
        Return html.Append("</body></html>").ToString()
    End Function

    Private Function ReadForm(request As HttpListenerRequest) As Specialized.NameValueCollection
        Dim form As New Specialized.NameValueCollection()
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            For Each pair As String In reader.ReadToEnd().Split("&"c)
                Dim at As Integer = pair.IndexOf("="c)
                If at > 0 Then form(Uri.UnescapeDataString(pair.Substring(0, at).Replace("+", " "))) = Uri.UnescapeDataString(pair.Substring(at + 1).Replace("+", " "))
            Next
        End Using
        Return form
    End Function

End Module
