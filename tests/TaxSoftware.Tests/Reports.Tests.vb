Imports System.Windows.Forms
Imports LanraNix.Utilities

''' <summary>The reports read the forms, payers and recipients of two payers; the payer filter narrows them; the export collects both.</summary>
Public Class ReportsTests
    Implements IDisposable

    ''' <summary>
    ''' Fields are initialised in declaration order, so the data file copy exists, and the program's
    ''' path points at it, before the host and the payers touch any data.
    ''' </summary>
    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    Private ReadOnly _host As New MdiHostVm()
    Private ReadOnly _payers As FilerVm()
    Private ReadOnly _recipients As RecipientVm()

    ''' <summary>
    ''' Index 0 pairs Acme Supply with Dana Reyes and index 1 pairs Blue Harbor with Lee Park. Every
    ''' filtered assertion relies on this pairing, for example when the second payer alone yields
    ''' Park or 250.
    ''' </summary>
    Public Sub New()
        _host.GetApplicationSettings()
        _payers = {LaunchTests.AddPayer(_host, "Acme Supply", "12-3456780"), LaunchTests.AddPayer(_host, "Blue Harbor", "27-1234567")}
        _recipients = {AddRecipient(_payers(0), "Dana", "Reyes", "611-22-3344"), AddRecipient(_payers(1), "Lee", "Park", "523-41-6789")}
    End Sub

    Private Function AddRecipient(payer As FilerVm, first As String, last As String, tin As String) As RecipientVm
        ' Id 0 makes this a new recipient. The address is set both on the flat properties and on
        ' EntityAddress.
        Dim recipient As New RecipientVm(_host, payer, 0) With {.PersonNameFirst = first, .PersonNameLast = last, .TaxId = tin,
            .AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        recipient.EntityAddress = New AddressInfo With {.AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        ' Update returns the errors it found, and an empty result means the recipient was stored.
        Assert.Empty(recipient.Update())
        ' Reloading the payer fills Recipients with the stored row and its Id. Single requires
        ' each payer to hold exactly one recipient.
        payer.GetData(payer.Id)
        Return payer.Recipients.Single()
    End Function

    ''' <summary>Saves a form of the recipient through its view model, as the form screen does; setup fills what else the form needs.</summary>
    Private Sub SaveForm(vmType As Type, i As Integer, Optional box As String = Nothing, Optional value As String = Nothing, Optional setup As Action(Of Object) = Nothing)
        ' The view model is typed Object, so calls such as RetrieveTaxData bind by name at run
        ' time. This lets one helper save every form type.
        Dim vm As Object = Activator.CreateInstance(vmType, _recipients(i))
        ' Loads the form first so that the assignments after it are not overwritten by the stored
        ' data.
        vm.RetrieveTaxData(_recipients(i).Id, _payers(i).Id, "")
        vm.RecipientId = _recipients(i).Id
        vm.IsVoid = False
        ' Only some form view models have a CurrFilerId property. When it is missing, the
        ' null-conditional call skips the assignment.
        vmType.GetProperty("CurrFilerId")?.SetValue(vm, _payers(i).Id)
        ' Sets the named box by name to the given text, for example Rents to "100".
        If box IsNot Nothing Then CallByName(vm, box, CallType.Let, value)
        setup?.Invoke(vm)
        ' UpdateTaxData returns the errors it found. An empty result means the form was stored and
        ' the "Tax form saved." box was shown.
        Assert.Empty(vm.UpdateTaxData())
    End Sub

    ''' <summary>Runs a report, for all payers or for the second one, and returns the column of its rows.</summary>
    Private Function Report(name As String, form As String, column As String, Optional secondPayerOnly As Boolean = False, Optional sort As String = "Last Name") As String()
        ' "0" in StrRecipient and StrWhere asks for every recipient and payer. A payer's Id in
        ' StrWhere narrows the report to that payer.
        Dim container As New ReportContainerVm With {.StrReport = name, .StrTaxForm = form, .StrRecipient = "0", .StrSort = sort,
            .StrWhere = If(secondPayerOnly, _payers(1).Id.ToString(), "0")}
        Assert.True(container.LoadReport())
        ' Dt is read through the class rather than through the container, so the rows are those of
        ' the latest LoadReport.
        Return ReportContainerVm.Dt.Rows.Cast(Of DataRow).Select(Function(r) r(column).ToString()).ToArray()
    End Function

    ''' <summary>Each payer's recipient gets one form (100 and 250 in the box); summary rows and totals hold them.</summary>
    <Theory>
    <InlineData("1098", GetType(IrsForm1098Vm), "Mortage", "AmtMortgageInterest", True)>
    <InlineData("1098-E", GetType(IrsForm1098Evm), "AmtLoanInterest", "AmtLoanInterest", True)>
    <InlineData("1098-T", GetType(IrsForm1098Tvm), "AmtQualifiledReceived", "AmtTuition", True)>
    <InlineData("1099-A", GetType(IrsForm1099Avm), "AmtBalance", "AmtBalance", True)>
    <InlineData("1099-B", GetType(IrsForm1099BVm), "AmtProceeds", "AmtProceeds", True)>
    <InlineData("1099-C", GetType(IrsForm1099CVm), "AmtDebt", "AmtDebt", True)>
    <InlineData("1099-CAP", GetType(IrsForm1099CapVm), "AmtAggregate", "AmtAggregate", False)>
    <InlineData("1099-DIV", GetType(IrsForm1099DivVm), "TotalDividends", "AmtTotalDividends", True)>
    <InlineData("1099-G", GetType(IrsForm1099GVm), "AmtUnemployment", "AmtUnemployment", True)>
    <InlineData("1099-INT", GetType(IrsForm1099IntVm), "InterestIncome", "InterestIncome", True)>
    <InlineData("1099-LTC", GetType(IrsForm1099LtcVm), "AmtGrossBenefits", "AmtGrossBenefits", False)>
    <InlineData("1099-MISC", GetType(IrsForm1099MiscVm), "Rents", "AmtRent", True)>
    <InlineData("1099-NEC", GetType(IrsForm1099NecVm), "NonEmployeeCompensation", "AmtNonECompensation", True)>
    <InlineData("1099-OID", GetType(IrsForm1099oidVM), "AmtOriginalIssue", "AmtOriginalIssue", False)>
    <InlineData("1099-PATR", GetType(IrsForm1099PatrVm), "AmtPatronage", "AmtPatronage", True)>
    <InlineData("1099-Q", GetType(IrsForm1099Qvm), "AmtGrossDistribution", "AmtGrossDistribution", False)>
    <InlineData("1099-R", GetType(IrsForm1099Rvm), "AmtGrossDistribution", "AmtGrossDistribution", True)>
    <InlineData("1099-S", GetType(IrsForm1099Svm), "AmtGrossProceeds", "AmtGrossProceeds", True)>
    <InlineData("1099-SA", GetType(IrsForm1099SaVm), "AmtGrossDistribution", "AmtGrossDistribution", False)>
    <InlineData("3921", GetType(IrsForm3921Vm), "AmtExercisePrice", "AmtExercisePrice", False)>
    <InlineData("3922", GetType(IrsForm3922Vm), "AmtExercisePrice", "AmtExercisePrice", False)>
    <InlineData("5498", GetType(IrsForm5498Vm), "AmtIraContributions", "AmtIraContributions", True)>
    <InlineData("5498-ESA", GetType(IrsForm5498EsaVm), "Esa", "AmtESA", False)>
    <InlineData("5498-SA", GetType(IrsForm5498SaVm), "AmtTotalContributions", "AmtTotalContributions", False)>
    <InlineData("W-2G", GetType(IrsFormW2GVm), "AmtReportWinnings", "AmtReportWinnings", True)>
    <InlineData("W-2", GetType(IrsFormW2Vm), "Wages", "AmtWages", True)>
    Public Sub SummaryAndTotalsHoldTheFormsOfEachPayer(form As String, vmType As Type, box As String, column As String, hasSummary As Boolean)
        ' The first payer's form holds 100 and the second's holds 250. The all-payer reports are
        ' expected to list 100 before 250.
        SaveForm(vmType, 0, box, "100")
        SaveForm(vmType, 1, box, "250")
        ' Form types without a summary report are checked through the Totals Report alone.
        For Each name In If(hasSummary, {"Summary Report", "Totals Report"}, {"Totals Report"})
            Assert.Equal({100D, 250D}, Report(name, form, column).Select(Function(v) CDec(v)))
            ' Filtering to the second payer must leave only its 250.
            Assert.Equal({250D}, Report(name, form, column, True).Select(Function(v) CDec(v)))
        Next
        ' Each payer saved exactly one form, so each totals row counts 1.
        Assert.Equal({"1", "1"}, Report("Totals Report", form, "TotalForms"))
    End Sub

    <Fact>
    Public Sub PayerAndRecipientListsAndImportErrorsFollowThePayerFilter()
        ' With both payers listed, Park comes before Reyes in the recipient list.
        Assert.Equal({"Acme Supply", "Blue Harbor"}, Report("List of Payers Report", "", "name1"))
        Assert.Equal({"Park", "Reyes"}, Report("List of Recipients Report", "", "R_LNAME"))
        For Each name In {"Payer/Recipient Report", "Company/Employee Report"}
            ' The rows of these two reports are sorted before comparison because their order is
            ' not asserted. Filtered to the second payer, only Park remains.
            Assert.Equal({"Park", "Reyes"}, Report(name, "", "R_LNAME").OrderBy(Function(n) n))
            Assert.Equal({"Park"}, Report(name, "", "R_LNAME", True))
        Next
        For i = 0 To 1
            ' Import errors are written straight into ErrorExcel, one per payer, with the last
            ' names Cal0 and Cal1. FileType '1099NEC' is the same text passed as the Error
            ' report's form.
            _data.Query($"INSERT INTO ErrorExcel (FilerId, FileType, RecordCountPerFiler, LastName, ValidationError) VALUES ({_payers(i).Id}, '1099NEC', 1, 'Cal{i}', 'Address is required.')")
        Next
        Assert.Equal({"Cal0", "Cal1"}, Report("Error", "1099NEC", "LastName"))
        ' P_NAME carries the payer's name, so the filter is seen to keep only Blue Harbor's error
        ' row.
        Assert.Equal({"Blue Harbor"}, Report("Error", "1099NEC", "P_NAME", True))
    End Sub

    <Fact>
    Public Sub SummaryOfOnePayerWithNoRecipientChosenHoldsItsForms()
        SaveForm(GetType(IrsForm1099NecVm), 1, "NonEmployeeCompensation", "250")
        ' StrRecipient and StrSort are left unset here, and the report must still load the chosen
        ' payer's forms.
        Assert.True(New ReportContainerVm With {.StrReport = "Summary Report", .StrTaxForm = "1099-NEC", .StrWhere = _payers(1).Id.ToString()}.LoadReport())
        Assert.Equal({"Park"}, ReportContainerVm.Dt.Rows.Cast(Of DataRow).Select(Function(r) r("R_LNAME").ToString()))
    End Sub

    <Fact>
    Public Sub SummarySortedByTinDecryptsToSortAndKeepsTheTinsEncrypted()
        SaveForm(GetType(IrsForm1099NecVm), 0, "NonEmployeeCompensation", "100")
        SaveForm(GetType(IrsForm1099NecVm), 1, "NonEmployeeCompensation", "250")
        ' Sorting by TIN puts 523-41-6789 (Park) before 611-22-3344 (Reyes).
        Assert.Equal({"Park", "Reyes"}, Report("Summary Report", "1099-NEC", "R_LNAME", sort:="TIN"))
        ' R_SSN still holds encrypted text. Decrypting it shows that the order follows the plain
        ' TINs.
        Assert.Equal({"523-41-6789", "611-22-3344"}, ReportContainerVm.Dt.Rows.Cast(Of DataRow).Select(Function(r) DataEncryption.Decrypt(r("R_SSN").ToString())))
    End Sub

    ''' <summary>The first payer's recipient has seven covered people, more than the first page holds; the second's has one.</summary>
    <Theory>
    <InlineData("1095-B", GetType(IrsForm1095BVm))>
    <InlineData("1095-C", GetType(IrsForm1095Cvm))>
    Public Sub Form1095SummaryKeepsTheFormsWithAContinuationPage(form As String, vmType As Type)
        For i = 0 To 1
            ' Seven people for the first payer's recipient need a continuation page; one person
            ' for the second's does not.
            Dim people = If(i = 0, 7, 1)
            SaveForm(vmType, i, setup:=Sub(vm)
                                           ' Only the 1095-B is given the payer data and origin
                                           ' code "B" here; the 1095-C needs neither.
                                           If form = "1095-B" Then vm.RetrievePayerData(_payers(i).Id) : vm.OriginCoverage = "B"
                                           ' Every list-of-text property gets 18 blank entries, so
                                           ' that every index written below, and any row the form
                                           ' reads, exists.
                                           For Each p In vmType.GetProperties().Where(Function(x) x.PropertyType Is GetType(List(Of String)))
                                               p.SetValue(vm, Enumerable.Repeat("", 18).ToList())
                                           Next
                                           vm.CheckAllMonthList = Enumerable.Repeat(False, 18).ToList()
                                           ' 18 people rows of 12 month marks, all "0", with every
                                           ' all-months flag off until the loop below sets it.
                                           vm.CheckMonthList = Enumerable.Range(0, 18).Select(Function(n) Enumerable.Repeat("0", 12).ToList()).ToList()
                                           ' The first n rows get a name, the last name Reyes and
                                           ' coverage for all months. n is 7 for the first form
                                           ' and 1 for the second.
                                           For n = 0 To people - 1
                                               vm.FNameList(n) = "Kid" & n
                                               vm.LNameList(n) = "Reyes"
                                               vm.CheckAllMonthList(n) = True
                                           Next
                                       End Sub)
        Next
        Dim container As New ReportContainerVm With {.StrReport = "Summary Report", .StrTaxForm = form, .StrRecipient = "0"}
        Assert.True(container.LoadReport())
        ' The all-payer summary holds one row per form in Dt. Dt2 holds one row, the continuation
        ' of the seven-person form.
        Assert.Equal({2, 1}, {ReportContainerVm.Dt.Rows.Count, ReportContainerVm.Dt2.Rows.Count})
        ' Con95 is the text "true" when a continuation page exists.
        Assert.Equal({"Reyes", "true"}, {ReportContainerVm.Dt2.Rows(0)("R_LNAME").ToString(), container.Con95})
        container.StrWhere = _payers(1).Id.ToString()
        Assert.True(container.LoadReport())
        ' For the second payer alone, the single form fits one page, so Dt2 is empty and Con95 is
        ' blank.
        Assert.Equal({1, 0}, {ReportContainerVm.Dt.Rows.Count, ReportContainerVm.Dt2.Rows.Count})
        Assert.Equal("", container.Con95)
    End Sub

    <Fact>
    Public Sub ComboBoxesListThePayersWithFinishedFormsAndTheirRecipients()
        ' Only the second payer has a finished 1099-NEC, which the filtered lists below depend on.
        SaveForm(GetType(IrsForm1099NecVm), 1, "NonEmployeeCompensation", "250")
        Dim reports As New ReportsVm(_host)
        ' A ComboBox that is not on a form needs its own BindingContext before a bound DataSource
        ' fills its items.
        Dim cb As New ComboBox With {.BindingContext = New BindingContext()}
        ' Reads the shown text of each item, trimmed, so the assertions compare what the user
        ' would see.
        Dim items = Function() cb.Items.Cast(Of Object).Select(Function(item) cb.GetItemText(item).Trim()).ToArray()
        reports.PayerList(cb)
        ' With no form chosen, every payer follows "All Payers". With "1099-NEC", only payers that
        ' have that form are listed.
        Assert.Equal({"All Payers", "01  |   Acme Supply", "01  |   Blue Harbor"}, items())
        reports.PayerList(cb, "1099-NEC")
        Assert.Equal({"All Payers", "01  |   Blue Harbor"}, items())
        ' Each payer item is a DataRowView whose Id is the payer's Id.
        Assert.Equal(_payers(1).Id, CInt(CType(cb.Items(1), DataRowView)("Id")))

        reports.RecipientList(_payers(1).Id.ToString(), cb, "1099-NEC")
        ' A recipient item shows the TIN, a bar and the full name.
        Assert.Equal({"All Recipients", "523-41-6789|  Lee Park"}, items())
        reports.RecipientList(_payers(0).Id.ToString(), cb)
        Assert.Equal({"All Recipients", "611-22-3344|  Dana Reyes"}, items())
        reports.RecipientList(_payers(0).Id.ToString(), cb, "1099-NEC")
        ' The first payer has no 1099-NEC, so the list holds only "None".
        Assert.Equal({"None"}, items())
        Assert.Empty(_boxes.Texts.Where(Function(t) t <> "Tax form saved."))
    End Sub

    <Fact>
    Public Sub ComboBoxesListEveryPayerForTheFormPlaceholderAndARecipientWithNoTaxId()
        Dim reports As New ReportsVm(_host)
        Dim cb As New ComboBox With {.BindingContext = New BindingContext()}
        Dim items = Function() cb.Items.Cast(Of Object).Select(Function(item) cb.GetItemText(item).Trim()).ToArray()
        ' The placeholder form choice lists every payer, the same as passing no form.
        reports.PayerList(cb, reports.SelectTaxForm)
        Assert.Equal({"All Payers", "01  |   Acme Supply", "01  |   Blue Harbor"}, items())
        ' A recipient with no TaxId is listed by name alone, with no TIN or bar before it.
        _data.Query("UPDATE BusinessEntity SET TaxId = NULL WHERE PersNameLast = 'Park'")
        reports.RecipientList(_payers(1).Id.ToString(), cb)
        Assert.Equal({"All Recipients", "Lee Park"}, items())
        Assert.Empty(_boxes.Texts)
    End Sub

    <Fact>
    Public Sub ExportCollectsBothPayersAndTheirRecipientsForTheExportReport()
        ' Dropping the export table makes CheckExportTable answer False until
        ' CreateExportPayerTable builds the table again.
        _data.Query("DROP TABLE TempExportPayer")
        Assert.False(_host.CheckExportTable())
        _host.CreateExportPayerTable()
        Assert.True(_host.CheckExportTable())
        ' TableList starts as an empty list; ResetExport later receives this same list.
        Dim efile As New EfileFormsVm With {.TableList = New List(Of DataTable)}
        ' Payers with export mark 0 are those not yet chosen; at the start, both payers are
        ' listed.
        Dim payers = efile.GetPayersToExport(0)
        Assert.Equal({"Acme Supply", "Blue Harbor"}, payers.Rows.Cast(Of DataRow).Select(Function(r) r("EntityName1").ToString()))
        For Each row As DataRow In payers.Rows
            ' Marking a payer with 1 moves it to the chosen list, and collecting its recipients
            ' fills what the Export report reads.
            efile.UpdateBusinessEntityExport(row("Id").ToString(), 1)
            efile.CollectRecipientsOfPayerToExport(row("Id").ToString())
        Next
        ' After both payers are marked, none remain unmarked and two are chosen.
        Assert.Equal({0, 2}, {efile.GetPayersToExport(0).Rows.Count, efile.GetPayersToExport(1).Rows.Count})
        Assert.Equal({"12-3456780", "27-1234567"}, Report("Export", "", "PFIN"))
        Assert.Equal({"611-22-3344", "523-41-6789"}, Report("Export", "", "RFIN"))
        Assert.Equal({"Lee"}, Report("Export", "", "RFirstName", True))
        ' TaxIdAndEntityName joins the TIN and the name with a dash.
        Assert.Equal({"523-41-6789-Lee Park"}, efile.GetEmployeeToExport(2, _payers(1).Id.ToString(), "TIN").Rows.Cast(Of DataRow).Select(Function(r) r("TaxIdAndEntityName")))

        ' Resetting returns both payers to mark 0, and the Export report then has nothing to load.
        efile.ResetExport(efile.TableList)
        Assert.Equal(2, efile.GetPayersToExport(0).Rows.Count)
        Assert.False(New ReportContainerVm With {.StrReport = "Export"}.LoadReport())
        Assert.Empty(_boxes.Texts)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
