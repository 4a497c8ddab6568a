Imports LanraNix.Utilities
Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>A payer's forms are e-filed to the e-file service replacement (stubs/EfileServer) on 127.0.0.1.</summary>
Public Class EfileTests
    Implements IDisposable

    ''' <summary>
    ''' The same e-mail is given to the server at start and to WebApiCall, so sign-in succeeds until
    ''' a test changes the password.
    ''' </summary>
    Private Const User As String = "preparer@example.com"
    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    Private ReadOnly _server As Process
    Private ReadOnly _site As String
    ''' <summary>
    ''' Keeps PATH as found; Dispose restores it, since the constructor puts the test folder in
    ''' front of it.
    ''' </summary>
    Private ReadOnly _path As String = Environment.GetEnvironmentVariable("PATH")

    Public Sub New()
        ' Port 0 lets the system pick a free port. The listener is stopped again so that the
        ' server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        _site = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The server built in the repository, five folders up from the test output.
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/EfileServer/bin/Debug/net48/EfileServer.exe"))
        ' Split(":"c)(2) takes the port, the third part of the site split at colons. Standard
        ' input is redirected because closing it is how Dispose and the server-down case stop the
        ' server.
        _server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ --port " & _site.Split(":"c)(2) & " --user " & User & " --password Secret#1") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        ' Waits for the server's first line, so that no request is sent before it is listening.
        Assert.StartsWith("listening on", _server.StandardOutput.ReadLine())
        ' The credentials and site address the program's web calls use without asking the user.
        WebApiCall.AutoEmail = User
        WebApiCall.AutoPassword = "Secret#1"
        WebApiCall.AutoClientUrl = _site
        ' E-file work files go to a folder inside the test's data folder, which the tests check
        ' for leftover spreadsheets.
        BaseVm.EfileFolderPath = Path.Combine(_data.Folder, "EFile") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(BaseVm.EfileFolderPath)
        ' The desktop's browser: records the pages the program opens.
        File.WriteAllText(Path.Combine(_data.Folder, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & _data.Folder & "/opened.txt""" & vbLf)
        ' The script must be executable to run in place of the desktop opener.
        Process.Start("chmod", "+x """ & Path.Combine(_data.Folder, "xdg-open") & """").WaitForExit()
        ' Putting the folder first in PATH makes the program's page opening run the script, which
        ' appends each address to opened.txt.
        Environment.SetEnvironmentVariable("PATH", _data.Folder & ":" & _path)
    End Sub

    ''' <summary>
    ''' A payer with two recipients (or the payer given, with its recipients), one form each, saved through the form's view model with the members "sets" names
    ''' ("#" is 1234.56 on the first form, 2345.67 on the second); a 1095's covered-people lists as its screen leaves them.
    ''' </summary>
    Private Shared Function AddForms(vmType As String, sets As String, Optional payer As FilerVm = Nothing) As FilerVm
        Dim host As New MdiHostVm()
        host.GetApplicationSettings()
        If payer Is Nothing Then
            ' Makes two recipients with TINs ending in 1 and 2 and last names "Reyes1" and
            ' "Reyes2", which the amount choice below keys on.
            payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
            For Each n In {1, 2}
                Dim recipient As New RecipientVm(host, payer, 0) With {.PersonNameFirst = "Dana", .PersonNameLast = "Reyes" & n, .TaxId = "123-45-678" & n,
                    .AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
                Assert.Empty(recipient.Update())
            Next
        End If
        ' Reloads the payer's recipients from the file, so a payer passed in also shows the
        ' recipients saved for it earlier.
        payer.GetData(payer.Id)
        For Each recipient In payer.Recipients
            ' Finds the view model by name in the program's assembly and builds it with the
            ' recipient as its constructor argument; its members are then set late-bound.
            Dim form As Object = Activator.CreateInstance(GetType(MdiHostVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & vmType), recipient)
            form.RecipientId = recipient.Id
            form.CurrFilerId = payer.Id
            ' Each List(Of String) property gets 18 empty entries, and the month checks get 18
            ' rows of 12 "0"s, as the 1095 screen leaves them before saving.
            If vmType.StartsWith("IrsForm1095") Then
                For Each p In form.GetType().GetProperties().Where(Function(x) x.PropertyType Is GetType(List(Of String)))
                    p.SetValue(form, Enumerable.Repeat("", 18).ToList())
                Next
                form.CheckAllMonthList = Enumerable.Repeat(False, 18).ToList()
                form.CheckMonthList = Enumerable.Range(0, 18).Select(Function(i) Enumerable.Repeat("0", 12).ToList()).ToList()
            End If
            For Each pair In sets.Split(";"c)
                ' CallByName sets each "name=value" pair. "#" becomes 1234.56 for Reyes1 and
                ' 2345.67 otherwise, so "Wages=#" sets Wages to "2345.67" on the second form.
                CallByName(form, pair.Split("="c)(0), CallType.Let, pair.Split("="c)(1).Replace("#", If(recipient.PersonNameLast = "Reyes1", "1234.56", "2345.67")))
            Next
            ' UpdateTaxData returns the form's errors; an empty result means the form was saved.
            Assert.Empty(form.UpdateTaxData())
        Next
        Return payer
    End Function

    ''' <summary>Picks the payer's forms not e-filed yet, as the e-file screen does, and sends them.</summary>
    Private Function Efile(formType As String, payer As FilerVm) As EfileFormsVm
        ' The base URL and the partner site both point at the local server.
        Dim vm As New EfileFormsVm With {.BaseUrl = _site, .PartnerSite = _site, .ProductKey = "TESTKEY", .SelectedItem = formType,
            .SelectedValue = payer.Id.ToString(), .TableList = New List(Of DataTable), .TableListFor94C = New List(Of DataTable)}
        ' The payer must be offered for this form type before anything is sent.
        Assert.Contains(payer.Id, vm.GetFilerByFormType(formType, 0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))))
        Assert.Equal(2, NotEfiled(formType, payer))
        ' The steps run in the e-file screen's order: clear the tables, load this payer's forms,
        ' prepare them, then send them with Update.
        vm.ResetDataTable(formType)
        vm.GetTaxDataByFiler(formType, payer.Id.ToString(), 0)
        vm.PrepareTaxData(formType)
        ' A 1095-C upload also carries the payer's 1094-C, loaded and prepared into the same
        ' workbook.
        If formType = "1095-C" Then
            vm.Is1095C = True
            vm.Get1094CByFiler("1094-C", payer.Id.ToString(), 0)
            vm.PrepareTaxData("1094-C")
        End If
        vm.Update()
        Return vm
    End Function

    Private Shared Function NotEfiled(formType As String, payer As FilerVm) As Integer
        ' Counts the payer's forms of this type that are still listed as not e-filed.
        Return New EfileFormsVm().GetEmployeeByFormType(formType, 0, payer.Id, "TIN").Rows.Count
    End Function

    ''' <summary>The address the program opened in the browser (which starts on its own).</summary>
    Private Function Opened() As String
        Dim list = Path.Combine(_data.Folder, "opened.txt")
        ' Polls up to 50 times at 100 ms, five seconds in all, because the page opens in another
        ' process. Single then requires that exactly one page was opened.
        For i = 1 To 50
            If File.Exists(list) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllLines(list).Single()
    End Function

    ''' <summary>The page the program opened after the import: the server's preview of the imported rows.</summary>
    Private Function Preview() As String
        ' Fetches the opened page from the server.
        Return New WebClient().DownloadString(Opened())
    End Function

    <Theory>
    <InlineData("1099-MISC", "IrsForm1099MiscVm", "Rents=#")>
    <InlineData("1099-NEC", "IrsForm1099NecVm", "NonEmployeeCompensation=#")>
    <InlineData("W-2", "IrsFormW2Vm", "Wages=#")>
    <InlineData("1099-B", "IrsForm1099BVm", "AmtProceeds=#")>
    <InlineData("1099-C", "IrsForm1099CVm", "AmtDebt=#")>
    <InlineData("1099-DIV", "IrsForm1099DivVm", "TotalDividends=#")>
    <InlineData("1099-G", "IrsForm1099GVm", "AmtUnemployment=#")>
    <InlineData("1099-INT", "IrsForm1099IntVm", "InterestIncome=#")>
    <InlineData("1099-R", "IrsForm1099Rvm", "AmtGrossDistribution=#;IsFatca=False;IsNotDetermined=False;IsTotalDistribution=False")>
    <InlineData("1099-S", "IrsForm1099Svm", "AmtGrossProceeds=#")>
    <InlineData("1098", "IrsForm1098Vm", "Mortage=#")>
    <InlineData("1098-E", "IrsForm1098Evm", "AmtLoanInterest=#")>
    <InlineData("1098-T", "IrsForm1098Tvm", "AmtQualifiledReceived=#;IsVoid=False")>
    <InlineData("5498", "IrsForm5498Vm", "AmtIraContributions=#")>
    <InlineData("1095-B", "IrsForm1095BVm", "OriginCoverage=B;EmployerName=#")>
    Public Sub FormsAreEfiledImportedAndFlagged(formType As String, vmType As String, sets As String)
        Dim payer = AddForms(vmType, sets)
        ' Saving the forms may show dialogs; only those of the e-file run are checked.
        _boxes.Texts.Clear()

        Dim vm = Efile(formType, payer)

        Assert.Equal("Completed", vm.EfileResult)
        Assert.Equal(0, NotEfiled(formType, payer))
        ' The uploaded spreadsheet and its copy in the e-file folder (plain tax IDs) are gone.
        Assert.False(File.Exists(vm.DataFileName))
        Assert.Empty(Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx"))
        ' No payer is left with forms of this type to e-file.
        Assert.Empty(New EfileFormsVm().GetFilerByFormType(formType, 0).Rows)
        Dim page = Preview()
        ' Both recipients and both amounts reached the server.
        For Each value In {"Reyes1", "Reyes2", "1234.56", "2345.67"}
            Assert.Contains(value, page)
        Next
        ' The e-file report lists both forms for the payer.
        Assert.Equal(2, New EfileReportVm().GetEmployeeEfileByFilter(formType, payer.Id.ToString()).Rows.Count)
        Assert.Contains(payer.Id, New EfileReportVm().GetFilterByFormType(formType).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Id"))))
        Assert.Empty(_boxes.Texts)
    End Sub

    ''' <summary>Each recipient goes out with its own country (the second has none) and its TIN, three zeros in a row or not.</summary>
    <Theory>
    <InlineData("1099-R", "IrsForm1099Rvm", "AmtGrossDistribution=#;IsFatca=False;IsNotDetermined=False;IsTotalDistribution=False")>
    <InlineData("1095-B", "IrsForm1095BVm", "OriginCoverage=B;EmployerName=#")>
    Public Sub EachRecipientGoesOutWithItsOwnCountryAndTin(formType As String, vmType As String, sets As String)
        Dim payer = AddForms(vmType, sets)
        ' Moves the first recipient to Canada, with a Canadian postal code.
        _data.Query("UPDATE BusinessEntity SET AddressCountryCode = 'CA', AddressPostalCode = 'K1A 0B1' WHERE PersNameLast = 'Reyes1'")
        ' The second recipient loses its country and gets a TIN with "000" in its middle. TaxId is
        ' stored encrypted, so the value goes in through DataEncryption.
        _data.Query("UPDATE BusinessEntity SET AddressCountryCode = '', AddressPostalCode = '', TaxId = '" & DataEncryption.Encrypt("123-45-6000") & "' WHERE PersNameLast = 'Reyes2'")
        _boxes.Texts.Clear()

        Assert.Equal("Completed", Efile(formType, payer).EfileResult)
        ' Each table row of the preview becomes one piece, so the checks below apply to one
        ' recipient at a time.
        Dim rows = Preview().Split({"<tr>"}, StringSplitOptions.None)
        Assert.Contains("<td>CA</td>", rows.Single(Function(r) r.Contains("Reyes1")))
        Assert.DoesNotContain("<td>CA</td>", rows.Single(Function(r) r.Contains("Reyes2")))
        Assert.Contains("<td>123-45-6000</td>", rows.Single(Function(r) r.Contains("Reyes2")))
    End Sub

    <Fact>
    Public Sub Form1095cGoesWithIts1094cInOneWorkbook()
        Dim payer = AddForms("IrsForm1095Cvm", "CoverageAllMonths=1E;CurrentAge=41;ContributionAllMonths=#")
        ' The 1094-C is saved through the first recipient's view model, with the provider name the
        ' preview must show.
        Dim vm1094 As New IrsForm1094Cvm(payer.Recipients(0)) With {.ProviderName = "Acme Health Plan", .ContactTitle = "HR Manager", .TotalFormCount = "2"}
        Assert.Empty(vm1094.UpdateTaxData())
        _boxes.Texts.Clear()

        Dim vm = Efile("1095-C", payer)

        Assert.Equal("Completed", vm.EfileResult)
        Assert.Equal(0, NotEfiled("1095-C", payer))
        ' The 1095-C workbook built in the user temp folder is removed after the upload.
        Assert.False(File.Exists(Path.Combine(BaseVm.UserTempPath, "1095C-" & BaseVm.EfileSpreadsheet)))
        Assert.Empty(Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx"))
        Dim page = Preview()
        ' The two sheets appear as headings of the preview.
        For Each value In {"<h2>_1095_C</h2>", "<h2>_1094_C</h2>", "Reyes1", "Reyes2", "1234.56", "2345.67", "Acme Health Plan"}
            Assert.Contains(value, page)
        Next
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub EfileReportListsTheEfiledFormsWithReadableTins()
        Dim payer = AddForms("IrsForm1099NecVm", "NonEmployeeCompensation=#")
        AddForms("IrsFormW2Vm", "Wages=#", payer)
        _boxes.Texts.Clear()
        ' Builds, for recipients 1 and 2 and for each type given, the row "payer id, EIN, plain
        ' TIN, type, Completed". It compares them with the report rows sorted; the expected
        ' sequence is built already in that sorted order.
        Dim listed = Sub(types As String())
                         Dim report As New ReportContainerVm With {.StrReport = "Efile", .StrTaxForm = "", .StrRecipient = "0", .StrWhere = "0"}
                         Assert.True(report.LoadReport())
                         Assert.Equal({1, 2}.SelectMany(Function(n) types.Select(Function(t) $"{payer.Id} 12-3456780 123-45-678{n} {t} Completed")),
                                      ReportContainerVm.Dt.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r("PId"), r("PFIN"), r("RFIN"), r("FormType"), r("Status"))).OrderBy(Function(r) r))
                     End Sub

        ' The second upload adds the W-2 rows while the 1099-NEC rows stay.
        Efile("1099-NEC", payer)
        listed({"1099-NEC"})
        Efile("W-2", payer)
        listed({"1099-NEC", "W-2"})
        Assert.Empty(_boxes.Texts)
    End Sub

    <Theory>
    <InlineData(False, "1099-NEC", "IrsForm1099NecVm", "NonEmployeeCompensation=#")>
    <InlineData(True, "1099-NEC", "IrsForm1099NecVm", "NonEmployeeCompensation=#")>
    <InlineData(False, "1095-C", "IrsForm1095Cvm", "CoverageAllMonths=1E;CurrentAge=41;ContributionAllMonths=#")>
    Public Sub FailedUploadLeavesFormsNotEfiledAndIsLogged(serverDown As Boolean, formType As String, vmType As String, sets As String)
        Dim payer = AddForms(vmType, sets)
        _boxes.Texts.Clear()
        ' Closing standard input stops the server, so the upload finds nothing listening. The
        ' other case keeps the server running and signs in with a wrong password.
        If serverDown Then
            _server.StandardInput.Close()
            _server.WaitForExit()
        Else
            WebApiCall.AutoPassword = "Wrong#22"
        End If

        Dim vm = Efile(formType, payer)

        Assert.Equal("Error", vm.EfileResult)
        ' Both failures are reported as an expired session.
        Assert.True(vm.SessionExpired)
        Assert.Equal(2, NotEfiled(formType, payer))
        Assert.Empty(Directory.GetFiles(BaseVm.EfileFolderPath, "*.xlsx"))
        ' The dialog and the log give the upload's own answer.
        Assert.StartsWith(If(serverDown, "Error: ", "Data Upload: Not signed in"), _boxes.Texts.Single())
        ' The log entry holds the user, the site, the form type and the same text the dialog
        ' showed, each on its own line.
        Assert.Contains("Email: " & User & vbLf & "Site: " & _site & vbLf & "Form: " & formType & vbLf & "Error: " & _boxes.Texts.Single(), File.ReadAllText(BaseVm.EfileFolderPath & "efile.log"))
        ' A failed upload opens no page.
        Assert.False(File.Exists(Path.Combine(_data.Folder, "opened.txt")))
    End Sub

    <Fact>
    Public Sub AccountOptionPopUpAndSeasonAreKept()
        ' The info file goes into the test folder.
        Dim host As New MdiHostVm() With {.EfileInfoPath = Path.Combine(_data.Folder, "ReadMe_Efile.txt")}
        host.GetApplicationSettings()
        host.CheckRegistration()
        Assert.Equal("You have not created an E-file account yet.", host.RetrieveEfileAccount())
        Call New UpdateEfileAccount().CreateNewEfileAccount(User, "efile.example.com", True, "", True)
        Assert.Contains("User Name:  " & User, host.RetrieveEfileAccount())
        ' Writes the info file, which then names the e-file site.
        host.CheckEfileInfoExist()
        Assert.Contains("E-file site: efile.example.com", File.ReadAllText(host.EfileInfoPath))

        ' The option dialog is due until it has been answered "Yes".
        Assert.True(host.CheckOptionToEfile())
        Call New OptionToEfileVm().UpdateOptionToEfile("Yes")
        Assert.False(host.CheckOptionToEfile())
        ' The pop-up check turns True only after UpdateEfilePopUp has recorded it.
        Assert.False(host.CheckEfilePopUp())
        Call New EfileEncourageVm().UpdateEfilePopUp()
        Assert.True(host.CheckEfilePopUp())

        ' Shows the season message and opens the account's site in the browser.
        host.EfileSeasonDuration()
        Assert.StartsWith("E-Filing season of tax year", _boxes.Texts.Single())
        Assert.Equal("https://efile.example.com", Opened())
        ' With a last day of yesterday the season is ending; with today it is not.
        host.LastDayOfEFile = Today.AddDays(-1).ToString("yyyy-MM-dd")
        host.FirstDayOfEFile = Today.AddYears(-1).ToString("yyyy-MM-dd")
        Assert.True(host.IsEfileSeasonEnding())
        host.LastDayOfEFile = Today.ToString("yyyy-MM-dd")
        Assert.False(host.IsEfileSeasonEnding())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores PATH first, then stops the server by closing its input and waits for it to
        ' exit, then disposes the dialogs and the data file.
        Environment.SetEnvironmentVariable("PATH", _path)
        _server.StandardInput.Close()
        _server.WaitForExit()
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
