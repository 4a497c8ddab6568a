Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine

''' <summary>Printing forms through the Crystal Reports classes; printer, alignment and print messages.</summary>
Public Class PrintCrystalTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own DataFile. Dispose releases it after the message boxes, and
    ''' its Folder holds the printer output folder.
    ''' </summary>
    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    ''' <summary>
    ''' Field initializers run in declaration order, so _data already exists when its Folder is
    ''' combined here.
    ''' </summary>
    Private ReadOnly _printer As String = Path.Combine(_data.Folder, "printer")

    Public Sub New()
        ' Points TAXSOFTWARE_PRINTER_DIR at this test's own folder before the host loads its
        ' settings. Each print test later reads exactly one file from that folder, and Dispose
        ' clears the variable.
        Environment.SetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR", _printer)
        Call New MdiHostVm().GetApplicationSettings()
        ' This saved printer name is what the print output must echo as "Printer: Front Desk
        ' Laser". Dispose deletes the setting again.
        SaveSetting(BaseVm.SoftwareTitle, "Settings", "Tax Form Printer", "Front Desk Laser")
    End Sub

    ''' <summary>
    ''' Saves the recipient through its view model, which must report no errors. The new Recipient
    ''' row's Id is then read back by BusinessEntityId, and Rows(0) throws if no row matched.
    ''' </summary>
    Private Function AddRecipient(payer As FilerVm, first As String, ssn As String) As RecipientVm
        Dim r As New RecipientVm() With {.ParentFilerVm = payer, .PersonNameFirst = first, .PersonNameLast = "Doe", .TaxId = ssn,
            .AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78701", .CountryCode = "US"}
        Assert.Empty(r.Update())
        r.Id = CInt(_data.Query("SELECT Id FROM Recipient WHERE RecipientEntityId = " & r.BusinessEntityId).Rows(0)(0))
        Return r
    End Function

    ' Saves one form of the type for the recipient through its view model, with the amount in a box the print shows.
    Private Sub SaveForm(form As String, r As RecipientVm, amount As String)
        Dim vm As Object
        Select Case form
            ' Both 1095 forms are inserted straight into IrsFormData1095B or IrsFormData1095C with
            ' ClientId '1'. The amount goes into L17_LastName for 1095-B and ContributionAllMonths
            ' for 1095-C.
            Case "1095-B", "1095-C" ' their view models need every list the form screen fills, so the rows are arranged here
                _data.Query(String.Format("INSERT INTO IrsFormData{0} (RecipientId, ClientId, FilerId, TaxYear, {1}) VALUES ({2}, '1', {3}, {4}, '{5}')",
                    form.Replace("-", ""), If(form = "1095-B", "L17_LastName", "ContributionAllMonths"), r.Id, r.ParentFilerVm.Id, BaseVm.SoftwareTaxYear, amount))
                ' No view model exists on this path, so the late-bound update below must be
                ' skipped.
                Return
            Case "1098" : vm = New IrsForm1098Vm(r) With {.Mortage = amount}
            Case "1098-T" : vm = New IrsForm1098Tvm(r) With {.AmtQualifiledReceived = amount, .IsVoid = "False"}
            Case "1099-MISC" : vm = New IrsForm1099MiscVm(r) With {.Rents = amount}
            Case "1099-OID" : vm = New IrsForm1099oidVM(r) With {.AmtOriginalIssue = amount}
            Case "1099-R" : vm = New IrsForm1099Rvm(r) With {.AmtGrossDistribution = amount}
            Case "1099-S" : vm = New IrsForm1099Svm(r) With {.AmtGrossProceeds = amount}
            Case "3921" : vm = New IrsForm3921Vm(r) With {.AmtExercisePrice = amount, .IsVoid = "False"}
            Case "3922" : vm = New IrsForm3922Vm(r) With {.AmtExercisePrice = amount, .IsVoid = "False"}
            Case "5498" : vm = New IrsForm5498Vm(r) With {.AmtIraContributions = amount}
            Case "W-2" : vm = New IrsFormW2Vm(r) With {.Wages = amount}
            ' Any other form name lands here; among the names these tests pass, that is only W-2C.
            ' The YearCorrected value of "2024" is the same year the W-3C summary is later
            ' prepared for.
            Case Else : vm = New IrsFormW2CVm(r) With {.WagesCorrect = amount, .YearCorrected = "2024"}
        End Select
        ' vm is Object, so these members are bound late on whichever view model was built.
        vm.RecipientId = r.Id
        If form <> "1099-OID" Then vm.CurrFilerId = r.ParentFilerVm.Id
        Assert.Empty(vm.UpdateTaxData())
    End Sub

    ' The rows a list box is bound to (a BindingSource or a DataTable; none before a first row).
    Private Shared Function Listed(list As ListBox) As DataRowView()
        ' A DataTable is read through its DefaultView, and any other source is enumerated as it
        ' stands. Each item is cast to DataRowView, and a Nothing source gives an empty array.
        Dim source = If(TypeOf list.DataSource Is DataTable, DirectCast(list.DataSource, DataTable).DefaultView, list.DataSource)
        Return If(source Is Nothing, {}, DirectCast(source, IEnumerable).Cast(Of DataRowView)().ToArray())
    End Function

    ' name: the print class and its Prepare/Print members; flag: its SetPrinted member; base: the form a summary totals.
    <Theory>
    <InlineData("1095-B", "1095B", "1095B", "")>
    <InlineData("1095-C", "1095C", "1095C", "")>
    <InlineData("1098", "1098", "1098", "")>
    <InlineData("1098-T", "1098T", "1098T", "")>
    <InlineData("1099-MISC", "1099Misc", "99Misc", "")>
    <InlineData("1099-OID", "1099Oid", "99Oid", "")>
    <InlineData("1099-R", "1099R", "99R", "")>
    <InlineData("1099-S", "1099S", "1099S", "")>
    <InlineData("3921", "3921", "3921", "")>
    <InlineData("3922", "3922", "3922", "")>
    <InlineData("5498", "5498", "5498", "")>
    <InlineData("W-2", "W2", "W2", "")>
    <InlineData("W-2C", "W2C", "W2C", "")>
    <InlineData("1096", "1096", "", "1099-MISC")>
    <InlineData("W-3", "W3", "", "W-2")>
    <InlineData("W-3C", "W3C", "", "W-2C")>
    <InlineData("1094-B", "1094B", "1094B", "1095-B")>
    <InlineData("1094-C", "1094C", "1094C", "1095-C")>
    Public Sub PrintsFormsOfBothRecipients(form As String, name As String, flag As String, base As String)
        Dim host As New MdiHostVm()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        ' Two recipients give each list two rows, and give a summary two amounts to total.
        Dim ann = AddRecipient(payer, "Ann", "231-54-7896"), bob = AddRecipient(payer, "Bob", "412-68-3579")
        ' recipients with no last, middle or company name stored (NULL) are listed too
        _data.Query("UPDATE BusinessEntity SET PersNameLast = NULL, PersNameMiddle = NULL, EntityName2 = NULL WHERE Id IN (SELECT RecipientEntityId FROM Recipient)")
        ' A summary saves its base form instead. For example, "1096" saves 1099-MISC forms of
        ' 1200.50 and 345.25, whose total of 1545.75 is checked in the output.
        SaveForm(If(base = "", form, base), ann, "1200.50")
        SaveForm(If(base = "", form, base), bob, "345.25")
        ' A 1094 summary is built from Ann's view model and filled from the payer's data, with a
        ' count of 2. Afterwards its 1095 rows are marked printed; for example, base "1095-B"
        ' becomes table IrsFormData1095B.
        If form.StartsWith("1094") Then ' the payer's 1094 form, over its 1095s printed already
            Dim f As Object = If(form = "1094-B", New IrsForm1094Bvm(ann), New IrsForm1094Cvm(ann))
            f.RetrieveTaxData(payer.Id)
            f.TotalFormCount = 2
            Assert.Empty(f.UpdateTaxData())
            _data.Query("UPDATE IrsFormData" & base.Replace("-", "") & " SET IsPrinted = 1")
        End If
        Dim tax As New PrintTaxForms()
        ' Stores top 0.50, left 0.25 and bottom 0.00. DisplayAlignment returns
        ' "form;top;left;bottom", so stored(1) is "0.50 Line" and stored(2) is "0.00 Line".
        tax.UpdateAlignment(form, "0.50 Line", "0.25 Column", "0.00 Line")
        Dim stored = tax.DisplayAlignment(form).Split(";"c)
        ' Val reads only the leading number, so "0.50 Line" gives 0.5 × 1440 = 720 and "0.25
        ' Column" gives 360. These are the "top 720" and "left 360" values asserted in the output.
        Dim twips = Function(s As String) CStr(CInt(Val(s) * 1440))

        ' The print class is found by name, ignoring case, and constructed with the host.
        Dim print As Object = Activator.CreateInstance(GetType(PrintTaxForms).Assembly.GetType("LanraNix.TaxSoftware.ViewModel.PrintTax" & name, True, True), host)
        ' The trailing arguments differ per class. W2 gets {2, True}; W2C, W3 and W3C start with
        ' "W" and get {"", "Paper", True}; 1096 gets {"", "Paper"}; 1094B and 1094C get {False,
        ' "Paper", True}; every other class gets {False, 2, True}.
        Dim filters As Object() = If(name = "W2", {2, True}, If(name.StartsWith("W"), {"", "Paper", True}, If(name = "1096", {"", "Paper"}, {False, If(name.StartsWith("1094"), "Paper", 2), True})))
        Dim top As New ListBox(), bottom As New ListBox()
        ' The lambda is reused to refill both lists after each change of printed flags. For 1096
        ' it passes the table name IrsFormData1099Misc, and for every other class it passes the
        ' form label.
        Dim populate = Sub() CallByName(print, "PopulateRecipientsForPrinting", CallType.Method, {payer.Id, top, bottom, If(name = "1096", "IrsFormData1099Misc", form), "Select Sort Option", "Search for Recipient"}.Concat(filters).ToArray())
        populate()
        ' Both recipients start unprinted, so both appear in the top list and none in the bottom
        ' list.
        Assert.Equal(2, Listed(top).Length)
        Assert.Empty(Listed(bottom))
        ' Trims the row text, splits it on spaces and takes the last word.
        Dim trans = Function(v As DataRowView) CStr(v("TaxIdAndEntityName")).Trim().Split(" "c).Last() ' the list text ends in the form's ClientId
        For Each v In Listed(top)
            ' Only detail forms are prepared one row at a time. Forms that carry a flag are marked
            ' printed here, before the print call.
            If base = "" Then CallByName(print, "Prepare" & name, CallType.Method, CStr(payer.Id), CStr(v("Id")), trans(v))
            If flag <> "" Then CallByName(print, "SetPrinted" & flag, CallType.Method, CStr(v("Id")), trans(v))
        Next
        Select Case name ' a summary totals the payer's forms
            ' The 1096 summary is prepared for the base form, 1099-MISC.
            Case "1096" : print.Prepare1096ByFiler(CStr(payer.Id), base, 0)
            Case "W3" : print.PrepareW3ByFiler(CStr(payer.Id))
            Case "W3C" : print.PrepareW3CByFiler(CStr(payer.Id), "2024")
            Case "1094B", "1094C" : CallByName(print, "Prepare" & name, CallType.Method, CStr(payer.Id), 2)
        End Select
        ' Passes the report, top margin in twips, "0", and bottom margin in twips, then a trailing
        ' False. Take(4) drops the False for names matching "109[45]*", for W2C and for every
        ' summary. For example, "1094B" matches and gets 4 arguments, while "1098" fails the [45]
        ' position and gets 5.
        CallByName(print, "Print" & name & "Preprinted", CallType.Method, New Object() {New ReportDocument(), twips(stored(1)), "0", twips(stored(2)), False}.Take(If(name Like "109[45]*" OrElse name.StartsWith("W2C") OrElse base <> "", 4, 5)).ToArray())

        ' Single throws unless the print left exactly one file in the folder.
        Dim printed = File.ReadAllText(Directory.GetFiles(_printer).Single())
        ' Assert.All also passes when no message box was shown.
        Assert.All(_boxes.Texts, Sub(t) Assert.Equal("Tax form saved.", t))
        Assert.Contains("Printer: Front Desk Laser", printed)
        Assert.Contains("Margins: left 360", printed)
        Assert.Matches("top 720|GroupHeaderSection1: height 720", printed)
        If {"1099Oid", "3921", "3922", "5498", "W2", "W2C"}.Contains(name) Then Assert.Contains("Pages: 0 to 0", printed) ' every page of the gathered forms
        ' Detail forms must show both names and both amounts; "1200.5" also matches "1200.50".
        ' Summaries must show the total 1200.50 + 345.25 = 1545.75, or TotalFormCount=2 for a
        ' 1094.
        For Each shown In If(base = "", {"Acme Supply", "12-3456780", "Ann", "Bob", "1200.5", "345.25"}, {"Acme Supply", "12-3456780", If(form.StartsWith("1094"), "TotalFormCount=2", "1545.75")})
            Assert.Contains(shown, printed)
        Next
        If flag = "" Then Return ' W-3, W-3C and 1096 have no printed mark of their own
        ' Once flagged printed, both rows move from the top list to the bottom list.
        populate()
        Assert.Empty(Listed(top))
        Assert.Equal(2, Listed(bottom).Length)
        ' Clearing the flag on one printed row sends exactly that row back to the top list.
        CallByName(print, "SetNotPrinted" & flag, CallType.Method, CStr(Listed(bottom)(0)("Id")), trans(Listed(bottom)(0))) ' to print again
        populate()
        Assert.Single(Listed(top))
    End Sub

    ' A preprinted run of several recipients and their totals row prints every page, and the totals row shows no TIN.
    <Theory>
    <InlineData("1099-MISC", "1099Misc")>
    <InlineData("1099-S", "1099S")>
    Public Sub PreprintedRunPrintsEveryPageAndTotalsRowWithoutTin(form As String, name As String)
        Dim host As New MdiHostVm()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        Dim print As Object = Activator.CreateInstance(GetType(PrintTaxForms).Assembly.GetType("LanraNix.TaxSoftware.ViewModel.PrintTax" & name, True, True), host)
        For Each r In {AddRecipient(payer, "Ann", "231-54-7896"), AddRecipient(payer, "Bob", "412-68-3579")}
            SaveForm(form, r, "100")
            ' The ClientId the view model stored is what the Prepare and Combined calls take as
            ' their third argument.
            Dim trans = CStr(_data.Query("SELECT ClientId FROM IrsFormData" & form.Replace("-", "") & " WHERE RecipientId = " & r.Id).Rows(0)(0))
            CallByName(print, "Prepare" & name, CallType.Method, CStr(payer.Id), CStr(r.Id), trans)
            CallByName(print, "Combined" & name, CallType.Method, CStr(payer.Id), CStr(r.Id), trans)
        Next
        ' Adds the payer's totals row after both recipients.
        print.PrintTotal(CStr(payer.Id), "99")
        print.PrintLast4Ssn()
        CallByName(print, "Print" & name & "Preprinted", CallType.Method, New ReportDocument(), "0", "0", "0", False)

        Dim printed = File.ReadAllLines(Directory.GetFiles(_printer).Single())
        Assert.Contains("Pages: 0 to 0", printed)
        ' Bob's SSN 412-68-3579 must appear masked to its last four digits.
        Assert.Contains(printed, Function(l) l.Contains("***-**-3579"))
        ' Single also requires that exactly one line carries the totals text.
        Assert.DoesNotContain("***-**-", printed.Single(Function(l) l.Contains("Total number of recipients")))
    End Sub

    <Fact>
    Public Sub FirstPrintWithABlankMarginShowsTheError()
        Dim print As New PrintTax5498(New MdiHostVm())
        ' The top and bottom margins are blank, and exactly one message box must result.
        print.Print5498Preprinted(New ReportDocument(), "", "0", "", False)
        Assert.Single(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub AlignmentAndMessageFlagsReadBack()
        Dim host As New MdiHostVm()
        host.CheckRegistration() ' makes the preparer row that holds the message flags
        Dim tax As New PrintTaxForms()
        ' Emptying FormAlignment makes FormAlignmentList and Update1099NecAlignment rebuild the
        ' rows, which must come to 34.
        _data.Query("DELETE FROM FormAlignment") ' a data file from before the alignment rows
        tax.FormAlignmentList()
        host.Update1099NecAlignment()
        Assert.Equal(34, _data.Query("SELECT * FROM FormAlignment").Rows.Count)
        tax.UpdateAlignment("1098", "0.10 Line", "0.20 Column", "0.30 Line")
        Assert.Equal("1098;0.10 Line;0.20 Column;0.30 Line", tax.DisplayAlignment("1098"))
        ' Forms that were never updated read back as zero offsets.
        Assert.Equal("1098-E;0.00 Line;0.00 Column;0.00 Line", tax.DisplayAlignment("1098-E"))
        Assert.Equal("1099-NEC;0.00 Line;0.00 Column;0.00 Line", tax.DisplayAlignment("1099-NEC"))
        Assert.False(PrintTaxForms.isPrinterOnline("No Such Printer"))

        ' Both popup classes are bound late, so the same calls run on each. "False" is written and
        ' read back first, then "True" overwrites it and is read back too.
        For Each popup As Object In {New PopupMessageVm(), New PopupMessage()}
            For Each shown In {"False", "True"}
                popup.UpdateTestPrintMsg(shown)
                popup.UpdateCorrectMsg(shown)
                Assert.Equal(CBool(shown), popup.CheckTestPrint())
                Assert.Equal(CBool(shown), popup.CheckCorrection())
            Next
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Undoes the constructor's setting and variable so later tests start from the defaults.
        DeleteSetting(BaseVm.SoftwareTitle, "Settings", "Tax Form Printer")
        Environment.SetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR", Nothing)
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
