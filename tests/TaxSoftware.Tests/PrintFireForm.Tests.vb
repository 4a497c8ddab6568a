Imports System.Reflection
Imports System.Windows.Forms

''' <summary>The FireForm print classes list a payer's forms, view copy B as a PDF in the program's Temp folder,
''' print it to the printer folder, and flag the forms printed.</summary>
Public Class PrintFireFormTests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    ''' <summary>
    ''' Declared after _data because its initializer reads _data.Folder.
    ''' </summary>
    Private ReadOnly _printer As String = Path.Combine(_data.Folder, "printer")
    Private ReadOnly _host As New MdiHostVm()
    Private ReadOnly _payer As FilerVm
    ''' <summary>
    ''' The first recipient gets Amounts(0) and the second gets Amounts(1); each PDF must contain
    ''' both.
    ''' </summary>
    Private Shared ReadOnly Amounts As String() = {"1234.56", "2345.67"}

    Public Sub New()
        Environment.SetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR", _printer)
        ' Both output folders must exist before PrintCopyB lists their files.
        Directory.CreateDirectory(_printer)
        Directory.CreateDirectory(BaseVm.TempFolderPath)   ' the program folder ships a Temp folder
        _host.GetApplicationSettings()
        _payer = LaunchTests.AddPayer(_host, "Acme Supply", "12-3456780")
        ' TotalsRowOf1098ENamesTheLender expects both name lines to appear together as "Acme
        ' Supply Acme Supply Inc".
        _payer.EntityName2 = "Acme Supply Inc"   ' the forms print an EIN payer's second name line
        Assert.Empty(_payer.Update())
    End Sub

    ''' <summary>A recipient with one form made through the form's view model: the amount box (first) gets the
    ''' recipient's amount, the other boxes ("Property=value") what the form needs to be valid.</summary>
    Private Function AddRecipientWithForm(first As String, last As String, tin As String, vmType As Type, boxes As String, amount As String) As RecipientVm
        Dim recipient As New RecipientVm(_host, _payer, 0) With {
            .PersonNameFirst = first, .PersonNameLast = last, .TaxId = tin,
            .AddressLine1 = "2 Oak Ave", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        Assert.Empty(recipient.Update())
        ' Takes the highest Recipient Id as the row just saved.
        recipient.Id = CInt(_data.Query("SELECT MAX(Id) FROM Recipient").Rows(0)(0))
        Dim vm As Object = Activator.CreateInstance(vmType, recipient)
        vm.RetrieveTaxData(recipient.Id, _payer.Id, "")
        vm.RecipientId = recipient.Id
        vm.IsVoid = False
        ' The first part names the amount property; each later "Property=value" part is split on
        ' "=" and set late-bound. For example, "AmtDebt;EventDate=01/15/2026;EventCode=A" puts the
        ' amount in AmtDebt, then sets EventDate and EventCode.
        Dim parts = boxes.Split(";"c)
        CallByName(vm, parts(0), CallType.Let, amount)
        For Each box In parts.Skip(1).Select(Function(b) b.Split("="c))
            CallByName(vm, box(0), CallType.Let, box(1))
        Next
        Assert.Empty(vm.UpdateTaxData())
        Return recipient
    End Function

    ''' <summary>Fills the two lists as the print screen does and returns their rows (recipient id, client id).</summary>
    Private Function Listed(printer As Object, notPrinted As Boolean) As String()()
        ' Each list gets its own BindingContext because neither sits on a form. The rows are read
        ' from Items, which a data-bound list fills through that context.
        Dim top As New ListBox() With {.BindingContext = New BindingContext()}, bottom As New ListBox() With {.BindingContext = New BindingContext()}
        printer.PopulateRecipientsForPrinting(_payer.Id, top, bottom, "", "Select Sort Option", "Search for Recipient", False, 2, True)
        ' The top list holds unprinted forms and the bottom list printed ones. Each row becomes
        ' {Id, last space-separated word of TaxIdAndEntityName}.
        Return If(notPrinted, top, bottom).Items.Cast(Of DataRowView)().
            Select(Function(r) {r("Id").ToString(), r("TaxIdAndEntityName").ToString().Split(" "c).Last()}).ToArray()
    End Function

    ''' <summary>Prepares the forms and asks for copy B with the given top margin.</summary>
    Private Sub RequestCopyB(printer As Object, forms As String()(), output As String, Optional topmargin As String = "0")
        ' Takes the first method whose name starts with "Prepare" and drops those 7 letters. For
        ' example, Prepare1098E gives "1098E", which then names Print1098E.
        Dim name As String = printer.GetType().GetMethods().First(Function(m) m.Name.StartsWith("Prepare")).Name.Substring(7)
        For Each form In forms
            CallByName(printer, "Prepare" & name, CallType.Method, _payer.Id.ToString(), form(0), form(1))
        Next
        Dim print As MethodInfo = printer.GetType().GetMethod("Print" & name)
        ' Arguments are matched to each Print method's parameters by name, ignoring case, so
        ' classes that order their parameters differently still receive the right values. A
        ' parameter name missing from this map throws KeyNotFoundException.
        Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
            {"output", output}, {"copy", "B"}, {"topmargin", topmargin}, {"leftright", "0"}, {"bottomposition", "0"},
            {"printOption", "Laser Generated"}, {"year", 4}}
        print.Invoke(printer, print.GetParameters().Select(Function(p) args(p.Name)).ToArray())
    End Sub

    ''' <summary>Prepares both forms and prints copy B, returning the one new PDF's text in folder.</summary>
    Private Function PrintCopyB(printer As Object, forms As String()(), output As String, folder As String) As String
        ' Files present before the request are excluded, so only the PDF this request made is
        ' counted. Deleting it afterwards keeps the next call's count at one.
        Dim before = Directory.GetFiles(folder)
        RequestCopyB(printer, forms, output)
        Dim made = Directory.GetFiles(folder).Except(before).ToArray()
        ' On failure the message lists the texts of any message boxes shown.
        Assert.True(made.Length = 1, String.Join(" | ", _boxes.Texts))
        Dim pdf As String = File.ReadAllText(made(0))
        File.Delete(made(0))
        Return pdf
    End Function

    <Theory>
    <InlineData(GetType(PrintTax1098E), GetType(IrsForm1098Evm), "AmtLoanInterest")>
    <InlineData(GetType(PrintTax1099A), GetType(IrsForm1099Avm), "AmtBalance;AcquisitionDate=01/15/2026")>
    <InlineData(GetType(PrintTax1099B), GetType(IrsForm1099BVm), "AmtProceeds;PropertyDescription=100 sh XYZ;DateSold=03/02/2026")>
    <InlineData(GetType(PrintTax1099C), GetType(IrsForm1099CVm), "AmtDebt;EventDate=01/15/2026;EventCode=A")>
    <InlineData(GetType(PrintTax1099Cap), GetType(IrsForm1099CapVm), "AmtAggregate;ExchangeDate=01/15/2026")>
    <InlineData(GetType(PrintTax1099Div), GetType(IrsForm1099DivVm), "TotalDividends")>
    <InlineData(GetType(PrintTax1099G), GetType(IrsForm1099GVm), "AmtUnemployment")>
    <InlineData(GetType(PrintTax1099Int), GetType(IrsForm1099IntVm), "InterestIncome")>
    <InlineData(GetType(PrintTax1099Ltc), GetType(IrsForm1099LtcVm), "AmtGrossBenefits;IsPerDiem=True")>
    <InlineData(GetType(PrintTax1099Nec), GetType(IrsForm1099NecVm), "NonEmployeeCompensation")>
    <InlineData(GetType(PrintTax1099Patr), GetType(IrsForm1099PatrVm), "AmtPatronage;IsCoop=False")>
    <InlineData(GetType(PrintTax1099Q), GetType(IrsForm1099Qvm), "AmtGrossDistribution;IsPrivate=True;IsTrustee=False;IsState=False;IsCoverdell=False;IsBeneficiary=False")>
    <InlineData(GetType(PrintTax1099Sa), GetType(IrsForm1099SaVm), "AmtGrossDistribution;DistributionCode=1;IsHsa=True")>
    <InlineData(GetType(PrintTax5498Esa), GetType(IrsForm5498EsaVm), "Esa")>
    <InlineData(GetType(PrintTax5498Sa), GetType(IrsForm5498SaVm), "AmtTotalContributions;IsHsa=True")>
    <InlineData(GetType(PrintTaxW2G), GetType(IrsFormW2GVm), "AmtReportWinnings;DateWon=01/15/2026")>
    Public Sub CopyBIsViewedAndPrintedAndFlaggedPrinted(printClass As Type, vmType As Type, boxes As String)
        AddRecipientWithForm("Dana", "Reyes", "345-67-8912", vmType, boxes, Amounts(0))
        AddRecipientWithForm("Lee", "Park", "234-56-7891", vmType, boxes, Amounts(1))
        ' Nulls out stored middle and company names so the listing and printing are also run with
        ' those fields empty.
        _data.Query("UPDATE BusinessEntity SET PersNameMiddle = NULL, EntityName2 = NULL WHERE Id IN (SELECT RecipientEntityId FROM Recipient)") ' no middle or company name stored (NULL)
        Dim printer As Object = Activator.CreateInstance(printClass, _host)
        Dim forms = Listed(printer, True)
        Assert.Equal(2, forms.Length)
        Assert.Empty(Listed(printer, False))

        ' The same two forms are viewed into the Temp folder and then printed into the printer
        ' folder. Each resulting PDF must name both recipients with their TINs and amounts.
        For Each pdf In {PrintCopyB(printer, forms, "View", BaseVm.TempFolderPath), PrintCopyB(printer, forms, "Print", _printer)}
            For Each expected In {"Acme Supply", "12-3456780", "Dana", "Reyes", "345-67-8912", Amounts(0), "Lee", "Park", "234-56-7891", Amounts(1)}
                Assert.Contains(expected, pdf)
            Next
        Next

        ' The flag method is found by its "SetPrinted" prefix because its suffix differs per
        ' class.
        Dim setPrinted = printer.GetType().GetMethods().First(Function(m) m.Name.StartsWith("SetPrinted")).Name
        For Each form In forms
            CallByName(printer, setPrinted, CallType.Method, form(0), form(1))
        Next
        Assert.Empty(Listed(printer, True))
        ' Ids are sorted on both sides, so list order does not matter.
        Assert.Equal(forms.Select(Function(f) f(0)).OrderBy(Function(id) id), Listed(printer, False).Select(Function(f) f(0)).OrderBy(Function(id) id))
    End Sub

    ' After a print fails on a non-numeric margin the next request is skipped; its rows are dropped, not printed with the one after.
    <Theory>
    <InlineData(GetType(PrintTax1098E), GetType(IrsForm1098Evm), "AmtLoanInterest")>
    <InlineData(GetType(PrintTax1099C), GetType(IrsForm1099CVm), "AmtDebt;EventDate=01/15/2026;EventCode=A")>
    <InlineData(GetType(PrintTax1099Nec), GetType(IrsForm1099NecVm), "NonEmployeeCompensation")>
    <InlineData(GetType(PrintTax1099Q), GetType(IrsForm1099Qvm), "AmtGrossDistribution;IsPrivate=True;IsTrustee=False;IsState=False;IsCoverdell=False;IsBeneficiary=False")>
    Public Sub RequestSkippedAfterFailedPrintIsNotPrintedLater(printClass As Type, vmType As Type, boxes As String)
        AddRecipientWithForm("Dana", "Reyes", "345-67-8912", vmType, boxes, Amounts(0))
        AddRecipientWithForm("Lee", "Park", "234-56-7891", vmType, boxes, Amounts(1))
        Dim printer As Object = Activator.CreateInstance(printClass, _host)
        Dim forms = Listed(printer, True)
        ' The top margin "x" is non-numeric, so this print must fail with a message box and make
        ' no file.
        RequestCopyB(printer, forms, "View", "x")
        Assert.NotEmpty(_boxes.Texts)
        ' This request comes right after the failure, and the test expects it to be skipped.
        RequestCopyB(printer, {forms(0)}, "View")
        Dim pdf = PrintCopyB(printer, {forms(1)}, "View", BaseVm.TempFolderPath)
        ' Exactly one of the two names may appear, so forms(0) from the skipped request must not
        ' reach this PDF.
        Assert.Single({"Dana", "Lee"}.Where(Function(n) pdf.Contains(n)))
    End Sub

    ' The totals row of a run carries no payer TIN; it names the lender as PrintTotal made it.
    <Fact>
    Public Sub TotalsRowOf1098ENamesTheLender()
        AddRecipientWithForm("Dana", "Reyes", "345-67-8912", GetType(IrsForm1098Evm), "AmtLoanInterest", Amounts(0))
        Dim printer As New PrintTax1098E(_host)
        Dim form = Listed(printer, True).Single()
        printer.Prepare1098E(_payer.Id.ToString(), form(0), form(1))
        printer.Combined1098E(_payer.Id.ToString(), form(0), form(1))
        printer.PrintTotal(_payer.Id.ToString(), "99")
        ' An empty form list adds nothing new, so the PDF holds only the row prepared above and
        ' the totals row made by PrintTotal.
        Dim pdf = PrintCopyB(printer, {}, "View", BaseVm.TempFolderPath)
        Assert.Contains("LENDERS_name1_: Acme Supply Acme Supply Inc", pdf)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the printer folder variable so the next test class does not inherit this one's
        ' folder.
        Environment.SetEnvironmentVariable("TAXSOFTWARE_PRINTER_DIR", Nothing)
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
