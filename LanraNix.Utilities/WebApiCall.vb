Imports System.IO
Imports System.Net
Imports System.Text

' The HTTP client of the e-file service. The account (AutoEmail, AutoPassword) signs in at its partner site
' (AutoClientUrl): AutoGetToken gets the user token, AutoLogin opens a session with it. The workbook is then
' uploaded to the API site, imported, and the import is followed by its status until "Completed"; the preview
' page on the partner site shows what was imported. A site without a scheme (as the Preparer table keeps it)
' is reached over https. Answers are plain text:
'   POST {client}/api/token      form email, password               -> the user token (401 when refused)
'   POST {client}/api/login      form token                         -> the session token (401 when refused)
'   POST {api}/api/upload?session=..&site=..&file=..  the workbook  -> "File Uploaded: ..."
'   POST {api}/api/import/start?session=..&site=..                  -> HTTP 200 once the import started
'   GET  {api}/api/import/status?session=..&site=..&form=..         -> "Completed", "Starting Import", "Loading data",
'                                                                      "Saving ...", or why not
'   POST {api}/api/import/delete?session=..&site=..                 -> what was deleted
'   GET  {client}/preview?user=..&session=..                        -> the preview page (opened in the browser)
' A server that cannot be reached throws (WebException); the callers catch it.
Public Class WebApiCall

    Private Shared _userToken As String = String.Empty
    Private Shared _sessionToken As String = String.Empty

    ''' <summary>Sign-in name (e-mail) of the e-file account.</summary>
    Public Shared Property AutoEmail As String = String.Empty

    ''' <summary>Password of the e-file account.</summary>
    Public Shared Property AutoPassword As String = String.Empty

    ''' <summary>Partner site the account signs in at.</summary>
    Public Shared Property AutoClientUrl As String = String.Empty

    ''' <summary>User token of the last sign-in; empty when it was refused.</summary>
    Public Shared ReadOnly Property UserToken As String
        Get
            Return _userToken
        End Get
    End Property

    ''' <summary>Session token of the last login; empty when it was refused.</summary>
    Public Shared ReadOnly Property SessionToken As String
        Get
            Return _sessionToken
        End Get
    End Property

    ''' <summary>Signs the account in and returns the user token, or an empty string when refused.</summary>
    Public Shared Function AutoGetToken() As String
        Dim status As Integer
        Dim answer As String = Send("POST", SiteUrl(AutoClientUrl) & "/api/token",
                                    Form("email", AutoEmail) & "&" & Form("password", AutoPassword), status)
        _userToken = If(status = 200, answer, String.Empty)
        Return _userToken
    End Function

    ''' <summary>Opens a session with the user token; SessionToken is empty when refused.</summary>
    Public Shared Sub AutoLogin(token As String)
        _sessionToken = String.Empty
        If String.IsNullOrEmpty(token) Then Return
        Dim status As Integer
        Dim answer As String = Send("POST", SiteUrl(AutoClientUrl) & "/api/login", Form("token", token), status)
        If status = 200 Then _sessionToken = answer
    End Sub

    ''' <summary>Uploads the workbook; the answer contains "File Uploaded" when it was stored.</summary>
    Public Shared Function GetFileUpload(apiSite As String, clientSite As String, file As String) As String
        Dim status As Integer
        Return Send("POST", ApiUrl(apiSite, "upload", clientSite) & "&" & Form("file", Path.GetFileName(file)),
                    IO.File.ReadAllBytes(file), "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", status)
    End Function

    ''' <summary>Starts the import of the uploaded workbook; returns the HTTP status code ("200" when started).</summary>
    Public Shared Function StartImportFile(apiSite As String, clientSite As String) As String
        Dim status As Integer
        Send("POST", ApiUrl(apiSite, "import/start", clientSite), Nothing, Nothing, status)
        Return status.ToString()
    End Function

    ''' <summary>Status of the import of formType (e.g. "1099-NEC"): "Completed" once imported.</summary>
    Public Shared Function ImportFileStatus(baseUrl As String, partnerSite As String, formType As String) As String
        Dim status As Integer
        Return Send("GET", ApiUrl(baseUrl, "import/status", partnerSite) & "&" & Form("form", formType), Nothing, Nothing, status)
    End Function

    ''' <summary>Deletes the uploaded workbook and its import; returns the server's answer.</summary>
    Public Shared Function DeleteImportFile(apiSite As String, clientSite As String) As String
        Dim status As Integer
        Return Send("POST", ApiUrl(apiSite, "import/delete", clientSite), Nothing, Nothing, status)
    End Function

    ''' <summary>Address of the page on the partner site that shows the imported forms.</summary>
    Public Shared Function ImportPreviewPage(partnerSite As String, userToken As String, sessionToken As String) As String
        Return SiteUrl(partnerSite) & "/preview?" & Form("user", userToken) & "&" & Form("session", sessionToken)
    End Function

    ''' <summary>
    ''' Opens an address in the browser or a file in its default viewer; on Unix through the desktop's
    ''' xdg-open (Mono's shell execute does not open addresses there).
    ''' </summary>
    Public Shared Sub OpenSite(urlOrFile As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", """" & urlOrFile & """")
        Else
            Process.Start(urlOrFile)
        End If
    End Sub

    Private Shared Function SiteUrl(site As String) As String
        site = If(site, String.Empty).Trim().TrimEnd("/"c)
        If Not site.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not site.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            site = "https://" & site
        End If
        Return site
    End Function

    Private Shared Function ApiUrl(apiSite As String, action As String, clientSite As String) As String
        Return SiteUrl(apiSite) & "/api/" & action & "?" & Form("session", _sessionToken) & "&" & Form("site", SiteUrl(clientSite))
    End Function

    Private Shared Function Form(name As String, value As String) As String
        Return name & "=" & Uri.EscapeDataString(If(value, String.Empty))
    End Function

    Private Shared Function Send(method As String, url As String, formBody As String, ByRef status As Integer) As String
        Return Send(method, url, Encoding.UTF8.GetBytes(formBody), "application/x-www-form-urlencoded", status)
    End Function

    ''' <summary>Sends one request and returns the answer text and its HTTP status, error statuses included.</summary>
    Private Shared Function Send(method As String, url As String, body As Byte(), contentType As String, ByRef status As Integer) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
        If body IsNot Nothing Then
            request.ContentType = contentType
            request.ContentLength = body.Length
            Using stream As Stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        ElseIf method = "POST" Then
            request.ContentLength = 0
        End If

        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using response
            status = CInt(response.StatusCode)
            Using reader As New StreamReader(response.GetResponseStream(), Encoding.UTF8)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

End Class
