''' <summary>The 1098, 3921/3922, 5498, W-2 and ACA form view models save, reload, edit and delete a form, and the
''' payer's summary (1096, W-3, W-3C, 1094) follows.</summary>
Public Class FormsOtherTests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    Private ReadOnly _host As New MdiHostVm()
    Private ReadOnly _payer As FilerVm
    Private ReadOnly _recipient As RecipientVm

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test starts with one payer
    ''' and one recipient of its own and disposes them afterwards.
    ''' </summary>
    Public Sub New()
        ' The host's settings are read before the payer is added, as the program's start does.
        _host.GetApplicationSettings()
        _payer = LaunchTests.AddPayer(_host, "Acme Supply", "12-3456780")
        _recipient = AddRecipient(_payer)
    End Sub

    Private Function AddRecipient(payer As FilerVm) As RecipientVm
        Dim recipient As New RecipientVm(_host, payer, 0) With {
            .PersonNameFirst = "Dana", .PersonNameLast = "Reyes", .TaxId = "523-41-6789",
            .AddressLine1 = "2 Oak Ave", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        ' EntityAddress is set in addition to the flat address properties above, so both address
        ' forms on the view model carry the same values.
        recipient.EntityAddress = New AddressInfo With {.AddressLine1 = "2 Oak Ave", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        Assert.Empty(recipient.Update())
        ' The Id is read from the first Recipient row, which relies on this being the only
        ' recipient in the test's data file.
        recipient.Id = CInt(_data.Query("SELECT Id FROM Recipient").Rows(0)(0))
        Return recipient
    End Function

    ''' <summary>Sets the boxes ("Property:Column=value;...") on the form view model, as the form screen does.</summary>
    Private Shared Function SetBoxes(vm As Object, boxes As String) As String()()
        ' Each "Property:Column=value" entry becomes a three-part array, so
        ' "Mortage:AmtMortgageInterest=1200.5" gives {"Mortage", "AmtMortgageInterest", "1200.5"}.
        ' A value must therefore hold no ";", ":" or "=".
        Dim parsed = boxes.Split(";"c).Select(Function(b) b.Split(":"c, "="c)).ToArray()
        For Each box In parsed
            ' The property is set late-bound by name with the value still a string, as a text box
            ' would pass it.
            CallByName(vm, box(0), CallType.Let, box(2))
        Next
        Return parsed
    End Function

    Private Shared Sub AssertStored(row As DataRow, boxes As String()())
        For Each box In boxes
            Dim value As Decimal
            ' A value that parses as a Decimal is compared as a number against the stored column,
            ' so "300" matches a stored 300.00. Any other value, such as "L-77", "TX" or "True",
            ' is compared with the column's text.
            If Decimal.TryParse(box(2), value) Then Assert.Equal(value, CDec(row(box(1)))) Else Assert.Equal(box(2), row(box(1)).ToString())
        Next
    End Sub

    <Theory>
    <InlineData(GetType(IrsForm1098Vm), "IsFiled1098", "Mortage:AmtMortgageInterest=1200.5;PointPaid:AmtPointPaid=300;PropetyDescription1:PropertyDesc1=12 Elm St", 1500.5, 310)>
    <InlineData(GetType(IrsForm1098Evm), "IsFiled1098E", "AmtLoanInterest:AmtLoanInterest=845.25;AccountNumber:AccountNumber=L-77", 845.25, 10)>
    <InlineData(GetType(IrsForm1098Enm), "IsFiled1098E", "AmtLoanInterest:AmtLoanInterest=845.25;AccountNumber:AccountNumber=L-77", 845.25, 10)>
    <InlineData(GetType(IrsForm1098Tvm), "IsFiled1098T", "AmtQualifiledReceived:AmtTuition=9000;AmtScholarships:AmtGrants=2500;IsHalfTime:IsHalfTime=True", 0, 0)>
    <InlineData(GetType(IrsForm3921Vm), "IsFiled3921", "AmtExercisePrice:AmtExercisePrice=12.5;AmtFairMarket:AmtFairMarket=30;NumberOfShares:NumberOfShares=100", 42.5, 40)>
    <InlineData(GetType(IrsForm3922Vm), "IsFiled3922", "AmtFmvGrant:AmtFMVGrant=20;AmtFmvExercise:AmtFMVExercise=25;AmtExercisePrice:AmtExercisePrice=17", 62, 52)>
    <InlineData(GetType(IrsForm5498Vm), "IsFiled5498", "AmtIraContributions:AmtIraContributions=6000;AmtFairMarket:AmtFairMarket=41000.75;IsIra:IsIRA=True", 47000.75, 41010.75)>
    <InlineData(GetType(IrsForm5498EsaVm), "IsFiled5498Esa", "Esa:AmtESA=2000;Rollover:AmtRollover=150", 2150, 160)>
    <InlineData(GetType(IrsForm5498SaVm), "IsFiled5498Sa", "AmtTotalContributions:AmtTotalContributions=3850;AmtFairMarket:AmtFairMarket=9100;IsHsa:IsHSA=True", 3850, 10)>
    <InlineData(GetType(IrsFormW2GVm), "IsFiledW2G", "AmtReportWinnings:AmtReportWinnings=5000;AmtFederalTax:AmtFederalTax=1200;StateName:StateName=TX", 5000, 10)>
    Public Sub FormIsSavedReloadedEditedAndDeleted(vmType As Type, filedFlag As String, boxes As String, total As Decimal, totalAfterEdit As Decimal)
        ' The view model is created from the Type with the recipient as its one constructor
        ' argument, and the calls that follow are late-bound.
        Dim vm As Object = Activator.CreateInstance(vmType, _recipient)
        ' For a new form the retrieval runs with an empty third argument before the boxes are set,
        ' the same order the other tests keep.
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        vm.RecipientId = _recipient.Id
        vm.IsVoid = "False"
        Dim parsed = SetBoxes(vm, boxes)
        Assert.Empty(vm.UpdateTaxData())
        ' The saved form is the recipient's first, so it reloads under number "1".
        AssertStored(vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0), parsed)
        ' The expected totals are sums of the set amounts. 1098 gives 1200.5 + 300 = 1500.5, 3922
        ' gives 20 + 25 + 17 = 62 and 5498 gives 6000 + 41000.75 = 47000.75. Some boxes are not
        ' counted, such as the 3921 share count, the 5498-SA fair market value and the W-2G
        ' federal tax, and 1098-T expects 0.
        AssertSummary(filedFlag, 1, total)

        ' With TransId "1" the next save must change the stored form rather than add one, so the
        ' 1096 count stays at 1.
        vm.TransId = "1"
        ' The parsed copy is changed too, so that AssertStored checks the edited value.
        parsed(0)(2) = "10"
        CallByName(vm, parsed(0)(0), CallType.Let, "10")
        Assert.Empty(vm.UpdateTaxData())
        AssertStored(vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0), parsed)
        ' Only the first box becomes 10, so 1098 goes from 1500.5 to 10 + 300 = 310 and 3921 from
        ' 42.5 to 10 + 30 = 40.
        AssertSummary(filedFlag, 1, totalAfterEdit)
        ' Method names are built from the flag without its seven-letter "IsFiled" prefix:
        ' "IsFiled1098E" gives IsPrinted1098E and IsEfiled1098E. Types that lack such a method are
        ' skipped.
        For Each check In {"IsPrinted", "IsEfiled"}.Select(Function(c) vmType.GetMethod(c & filedFlag.Substring(7))).Where(Function(m) m IsNot Nothing)
            ' Each check receives the view model's type name and must report "False" after the
            ' edit.
            Assert.Equal("False", check.Invoke(vm, {vmType.Name}))
        Next

        vm.Delete()
        Assert.Equal(0, vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        ' Deleting the only form of this type must also leave no 1096 row flagged for it.
        Assert.Equal(0, _data.Query($"SELECT * FROM IrsFormData1096 WHERE {filedFlag} = 1").Rows.Count)
        ' Two saves and one delete must have shown exactly these three messages, in order.
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    <Fact>
    Public Sub SecondFormOfARecipientGetsTheNextNumberAndThe1096CountsBoth()
        ' The two forms of 700 and 300.25 give the 1096 total of 1000.25 expected below.
        For Each interest In {"700", "300.25"}
            Dim vm As New IrsForm1098Vm(_recipient) With {.RecipientId = _recipient.Id, .Mortage = interest}
            vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
            Assert.Empty(vm.UpdateTaxData())
        Next
        ' ClientId numbers each recipient's forms in turn, so the second form gets "2".
        Assert.Equal({"1", "2"}, _data.Query("SELECT ClientId FROM IrsFormData1098 ORDER BY ClientId").AsEnumerable().Select(Function(r) r(0).ToString()))
        AssertSummary("IsFiled1098", 2, 1000.25D)

        Dim first As New IrsForm1098Vm(_recipient) With {.RecipientId = _recipient.Id, .TransId = "1"}
        first.RetrieveTaxData(_recipient.Id, _payer.Id, "1")
        first.Delete()
        ' Removing form 1 leaves one form with the 300.25 of the second.
        AssertSummary("IsFiled1098", 1, 300.25D)
    End Sub

    <Theory>
    <InlineData(GetType(IrsForm3921Vm), "IrsFormData3921", "AmtExercisePrice")>
    <InlineData(GetType(IrsForm3922Vm), "IrsFormData3922", "AmtFmvGrant")>
    <InlineData(GetType(IrsForm5498EsaVm), "IrsFormData5498Esa", "Esa")>
    <InlineData(GetType(IrsForm5498SaVm), "IrsFormData5498Sa", "AmtTotalContributions")>
    Public Sub EleventhFormOfARecipientGetsNumberEleven(vmType As Type, formTable As String, amount As String)
        ' Ten rows with ClientId '1' to '10' are stored as text. Compared as text, the largest of
        ' these is '9', not '10'.
        _data.Query($"INSERT INTO {formTable} (RecipientId, ClientId) VALUES " & String.Join(",", Enumerable.Range(1, 10).Select(Function(i) $"({_recipient.Id}, '{i}')")))
        Dim vm As Object = Activator.CreateInstance(vmType, _recipient)
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        vm.RecipientId = _recipient.Id
        vm.IsVoid = "False"
        CallByName(vm, amount, CallType.Let, "100")
        Assert.Empty(vm.UpdateTaxData())
        ' Reading in Id order puts the new row last, and the test expects "11". That is one more
        ' than the numeric maximum of 10, not a number derived from the text order.
        Assert.Equal(Enumerable.Range(1, 11).Select(Function(i) i.ToString()), _data.Query($"SELECT ClientId FROM {formTable} ORDER BY Id").AsEnumerable().Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub W2SaveAndDeleteRebuildTheW3WithStateTotals()
        ' Code "D" with 1500 in the first box 12 slot is what the W-3 check below sums as deferred
        ' compensation.
        Dim w2 As New IrsFormW2Vm(_recipient) With {.CurrFilerId = _payer.Id, .RecipientId = _recipient.Id, .Wages = "52000", .FedTax = "6100.5",
            .CodeA = "D", .AmtA = "1500", .StateCode1 = "CA", .StateId1 = "123-4567-8", .StateWages1 = "52000", .StateIncome1 = "2100"}
        Assert.Empty(w2.UpdateTaxData())
        Dim row = w2.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)
        Assert.Equal({52000D, 6100.5D, 1500D}, {CDec(row("AmtWages")), CDec(row("AmtFedIncomeTWH")), CDec(row("AmtA"))})
        Assert.Equal("CA", row("StateCode1"))

        Dim w3 As New IrsFormW3Vm(_recipient)
        Dim totals = w3.RetrieveTaxData(_payer.Id, 2, "X", "").Rows(0)
        ' One W-2 gives TotalW2 1. The W-3 carries the W-2's wages and withholding, and the code D
        ' amount of 1500 appears as DeferredCompensation.
        Assert.Equal({1D, 52000D, 6100.5D, 1500D}, {CDec(totals("TotalW2")), CDec(totals("AmtWages")), CDec(totals("AmtFedIncomeTWH")), CDec(totals("DeferredCompensation"))})
        Assert.Equal(1500D, CDec(totals("Box12Amt")))
        ' DataTable.Select picks the California row from the W-3's per-state rows.
        Dim ca = w3.RetrieveTaxStates(_payer.Id, 2).Select("StateCode = 'CA'")(0)
        Assert.Equal({52000D, 2100D}, {CDec(ca("StateWages")), CDec(ca("StateTax"))})

        ' Taking the Id from the totals row makes the save below update that W-3 rather than add
        ' another.
        w3.Id = CInt(totals("Id"))
        w3.ContactPerson = "Pat Lee"
        w3.Email = "pat@acme.example"
        Assert.Empty(w3.UpdateTaxData())
        Assert.Equal("Pat Lee", w3.RetrieveTaxData(_payer.Id, 2, "X", "").Rows(0)("EmployerContactPerson"))

        w2.TransId = "1"
        w2.Wages = "60000"
        Assert.Empty(w2.UpdateTaxData())
        ' Editing the W-2's wages must flow through to the stored W-3 total.
        Assert.Equal(60000D, CDec(w3.RetrieveTaxData(_payer.Id, 2, "X", "").Rows(0)("AmtWages")))

        w2.Delete()
        Assert.Equal(0, w2.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        totals = w3.RetrieveTaxData(_payer.Id, 2, "X", "").Rows(0)
        ' After the delete a W-3 row must still be read, but with zero forms and zero amounts.
        Assert.Equal({0D, 0D, 0D}, {CDec(totals("TotalW2")), CDec(totals("AmtWages")), CDec(totals("Box12Amt"))})
        ' The four messages come from the W-2 save, the W-3 save, the W-2 edit and the delete.
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    <Fact>
    Public Sub W2cSaveAndDeleteRebuildTheW3cWithBox12()
        ' The reported and correct values differ (50000 against 52000, code D 1000 against 1500),
        ' so the W-3C checks can tell the two columns apart.
        Dim w2c As New IrsFormW2CVm(_recipient) With {.RecipientId = _recipient.Id, .YearCorrected = "2025", .WagesReported = "50000", .WagesCorrect = "52000",
            .ReportedCodeA = "D", .ReportedAmtA = "1000", .CorrectCodeA = "D", .CorrectAmtA = "1500", .CorrSsn = "523-41-6789",
            .StateCode1Reported = "CA", .StateCode1Correct = "CA", .AmtStateWages1Reported = "50000", .AmtStateWages1Correct = "52000"}
        w2c.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        Assert.Empty(w2c.UpdateTaxData())
        Dim row = w2c.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)
        Assert.Equal({50000D, 52000D, 1500D}, {CDec(row("WagesReported")), CDec(row("WagesCorrect")), CDec(row("CorrectAmtA"))})

        Dim w3c As New IrsFormW3CVm(_recipient)
        ' The corrected year of the W-2c must be offered by the W-3C's year list.
        Assert.Equal("2025", w3c.RetrieveYearData(_payer.Id, 2).Rows(0)("YearCorrected").ToString())
        Dim totals = w3c.RetrieveTaxData(_payer.Id, 2, "CA", "", "CA", "", 2025).Rows(0)
        Assert.Equal({1D, 50000D, 52000D, 1000D, 1500D}, {CDec(totals("TotalW2C")), CDec(totals("WagesReported")), CDec(totals("WagesCorrect")),
                                                          CDec(totals("Box12AmtReported")), CDec(totals("Box12AmtCorrected"))})
        Dim ca = w3c.RetrieveTaxStates(_payer.Id, 2, 2025).Select("StateCode = 'CA'")(0)
        Assert.Equal({50000D, 52000D}, {CDec(ca("StateWages")), CDec(ca("StateWagesCorrected"))})
        ' The box 12 totals must be stored in the IrsFormDataW3c table itself, not only returned
        ' by the query.
        Dim stored = _data.Query("SELECT Box12AmtReported, Box12AmtCorrected FROM IrsFormDataW3c").Rows(0)
        Assert.Equal({1000D, 1500D}, {CDec(stored(0)), CDec(stored(1))})

        w3c.Id = CInt(totals("Id"))
        w3c.YearCorrected = "2025"
        w3c.ContactPerson = "Pat Lee"
        Assert.Empty(w3c.UpdateTaxData())
        ' The W-3C is read back by payer and corrected year.
        Assert.Equal("Pat Lee", w3c.Getw3COtherDataByYear(_payer.Id, 2025).Rows(0)("EmployerContactPerson"))

        w2c.TransId = "1"
        w2c.WagesCorrect = "53000"
        Assert.Empty(w2c.UpdateTaxData())
        ' An edited correct-wages value must reach the W-3C total.
        Assert.Equal(53000D, CDec(w3c.Getw3COtherDataByYear(_payer.Id, 2025).Rows(0)("WagesCorrect")))

        w2c.Delete()
        Assert.Equal(0, w2c.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        totals = w3c.Getw3COtherDataByYear(_payer.Id, 2025).Rows(0)
        ' After the delete the W-3C row for the year remains with zeros.
        Assert.Equal({0D, 0D, 0D}, {CDec(totals("TotalW2C")), CDec(totals("WagesCorrect")), CDec(totals("Box12AmtCorrected"))})
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    ''' <summary>The covered-people and month lists of a 1095 form as its screen fills them: the first person covered all year.</summary>
    Private Shared Sub FillCoveredPeople(vm As Object)
        ' Every List(Of String) property is given 18 empty slots, because the indexes set below
        ' must already exist.
        For Each p In vm.GetType().GetProperties().Where(Function(x) x.PropertyType Is GetType(List(Of String)))
            p.SetValue(vm, Enumerable.Repeat("", 18).ToList())
        Next
        vm.CheckAllMonthList = Enumerable.Repeat(False, 18).ToList()
        ' Each of the 18 slots gets 12 month flags, all "0".
        vm.CheckMonthList = Enumerable.Range(0, 18).Select(Function(i) Enumerable.Repeat("0", 12).ToList()).ToList()
        vm.FNameList(0) = "Dana"
        vm.LNameList(0) = "Reyes"
        ' Only the first slot is filled and marked as covered in all months.
        vm.CheckAllMonthList(0) = True
    End Sub

    <Fact>
    Public Sub Form1095bSaveAndDeleteKeepThe1094bCount()
        Dim vm As New IrsForm1095BVm(_recipient) With {.RecipientId = _recipient.Id, .OriginCoverage = "B", .EmployerName = "Acme Supply",
            .EmployerEin = "12-3456780", .EmployerStreet = "1 Main St", .EmployerCity = "Austin", .EmployerState = "TX", .EmployerPostal = "78701"}
        ' The 1095-B takes its payer data through RetrievePayerData before it is saved.
        vm.RetrievePayerData(_payer.Id)
        FillCoveredPeople(vm)
        Assert.Empty(vm.UpdateTaxData())
        Dim row = vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)
        ' The first covered person is stored in the L17 columns of the 1095-B row.
        Assert.Equal({"B", "Dana", "True"}, {row("OriginCoverage"), row("L17_FirstName"), row("Is17AllMonths").ToString()})

        Dim vm1094 As New IrsForm1094Bvm(_recipient)
        ' No 1094-B exists until one is saved from its own view model.
        Assert.Equal(0, vm1094.RetrieveTaxData(_payer.Id).Rows.Count)
        ' The form count is taken from the stored 1095-B forms, which is 1 here.
        vm1094.TotalFormCount = CInt(vm1094.RetrieveTotalFormCount(_payer.Id).Rows(0)("CountNum"))
        vm1094.ContactTitle = "HR Manager"
        Assert.Empty(vm1094.UpdateTaxData())
        Dim summary = vm1094.RetrieveTaxData(_payer.Id).Rows(0)
        Assert.Equal({"1", "HR Manager"}, {summary("TotalFormCount").ToString(), summary("ContactTitle")})

        vm.TransId = "1"
        vm.OriginCoverage = "C"
        Assert.Empty(vm.UpdateTaxData())
        Assert.Equal("C", vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)("OriginCoverage"))

        vm.Delete()
        Assert.Equal(0, vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        ' Deleting the payer's only 1095-B must also remove its 1094-B.
        Assert.Equal(0, vm1094.RetrieveTaxData(_payer.Id).Rows.Count)
        ' The count is expected as a Long, so a boxed Integer zero would not equal it.
        Assert.Equal(0L, vm1094.RetrieveTotalFormCount(_payer.Id).Rows(0)("CountNum"))
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    <Fact>
    Public Sub Form1095cSaveAndDeleteKeepThe1094cCount()
        Dim vm As New IrsForm1095Cvm(_recipient) With {.RecipientId = _recipient.Id, .CoverageAllMonths = "1E", .CurrentAge = "41"}
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        FillCoveredPeople(vm)
        ' FormatMonthStart pads "3" to the "03" checked below.
        vm.StartMonth = vm.FormatMonthStart("3")
        Assert.Empty(vm.UpdateTaxData())
        Dim row = vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)
        ' On the 1095-C the first covered person lands in the L18 columns.
        Assert.Equal({"03", "1E", "Dana", "True"}, {row("StartMonth"), row("CoverageAllMonths"), row("L18_FirstName"), row("Is18AllMonths").ToString()})

        Dim vm1094 As New IrsForm1094Cvm(_recipient) With {.ProviderName = "Acme Supply", .ContactTitle = "HR Manager"}
        Assert.Equal(0, vm1094.RetrieveTaxData(_payer.Id).Rows.Count)
        ' This view model takes the count as text from Get1095CTotalNumber.
        vm1094.TotalFormCount = vm1094.Get1095CTotalNumber(_payer.Id).Rows(0)("CountTotal").ToString()
        Assert.Empty(vm1094.UpdateTaxData())
        Dim summary = vm1094.RetrieveTaxData(_payer.Id).Rows(0)
        Assert.Equal({"1", "Acme Supply"}, {summary("TotalFormCount").ToString(), summary("ProviderName")})

        vm.TransId = "1"
        vm.CoverageAllMonths = "1H"
        Assert.Empty(vm.UpdateTaxData())
        Assert.Equal("1H", vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows(0)("CoverageAllMonths"))

        vm.Delete()
        Assert.Equal(0, vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
        ' After the delete the count must be zero and the 1094-C gone.
        Assert.Equal(0L, vm1094.Get1095CTotalNumber(_payer.Id).Rows(0)("CountTotal"))
        Assert.Equal(0, vm1094.RetrieveTaxData(_payer.Id).Rows.Count)
    End Sub

    <Theory>
    <InlineData(GetType(IrsForm1094Bvm), "IrsFormData1094b")>
    <InlineData(GetType(IrsForm1094Cvm), "IrsFormData1094C")>
    Public Sub Form1094SavedTwiceFromOneScreenStaysOneReturn(vmType As Type, table As String)
        Dim vm As Object = Activator.CreateInstance(vmType, _recipient)
        ' The screen retrieves the payer's summary first, and both saves then go through this one
        ' view model.
        vm.RetrieveTaxData(_payer.Id)
        vm.ContactTitle = "HR Manager"
        Assert.Empty(vm.UpdateTaxData())
        vm.ContactTitle = "Payroll Lead"
        Assert.Empty(vm.UpdateTaxData())
        ' Two saves must leave a single row that holds the later title.
        Assert.Equal({"Payroll Lead"}, _data.Query($"SELECT ContactTitle FROM {table}").AsEnumerable().Select(Function(r) r(0).ToString()))
    End Sub

    <Fact>
    Public Sub Form1098tSavesWithTheVoidFlagUntouchedAndDeleteTellsIfARowWent()
        ' IsVoid is not set here, unlike in the theory above.
        Dim vm As New IrsForm1098Tvm(_recipient) With {.RecipientId = _recipient.Id, .AmtQualifiledReceived = "9000"}
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        Assert.Empty(vm.UpdateTaxData())
        ' A 1098-T still adds a 1096 entry, but its total stays 0 although 9000 was entered.
        AssertSummary("IsFiled1098T", 1, 0D)
        vm.TransId = "1"
        ' Delete returns "1" when a row was removed and "0" when none was left.
        Assert.Equal("1", vm.Delete())
        Assert.Equal("0", vm.Delete())
        ' The second delete removes nothing and must show no second message.
        Assert.Equal({"Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    <Fact>
    Public Sub Form1098eAfterTenFormsOfARecipientGetsNumberEleven()
        ' Rows '9' and '10' are stored as text for this payer and recipient, so the new form must
        ' be numbered '11'.
        _data.Query($"INSERT INTO IrsFormData1098E (RecipientId, FilerId, ClientId) VALUES ({_recipient.Id}, {_payer.Id}, '9'), ({_recipient.Id}, {_payer.Id}, '10')")
        Dim vm As New IrsForm1098Enm(_recipient) With {.RecipientId = _recipient.Id, .AmtLoanInterest = "845.25"}
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        Assert.Empty(vm.UpdateTaxData())
        ' The expected order "10", "11", "9" is the text sort of ClientId.
        Assert.Equal({"10", "11", "9"}, _data.Query("SELECT ClientId FROM IrsFormData1098E ORDER BY ClientId").AsEnumerable().Select(Function(r) r(0).ToString()))
    End Sub

    ''' <summary>The payer's stored 1096 of the form type holds the number of forms and the box 5 total.</summary>
    Private Sub AssertSummary(filedFlag As String, forms As Integer, total As Decimal)
        ' Exactly one 1096 row per payer and form flag is expected, holding the count and the
        ' TotalAmout sum.
        Dim rows = _data.Query($"SELECT NumberOfForms, TotalAmout FROM IrsFormData1096 WHERE FilerId = {_payer.Id} AND {filedFlag} = 1").Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal(forms, CInt(rows(0)(0)))
        Assert.Equal(total, CDec(rows(0)(1)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The message recorder is disposed before the data file.
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
