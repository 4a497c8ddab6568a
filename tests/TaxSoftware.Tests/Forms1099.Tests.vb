''' <summary>Each 1099 form view model saves, reloads, edits and deletes a form, and the payer's 1096 follows.</summary>
Public Class Forms1099Tests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    Private ReadOnly _host As New MdiHostVm()
    Private ReadOnly _payer As FilerVm
    Private ReadOnly _recipient As RecipientVm

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and calls Dispose after it, so every
    ''' test starts from this one payer with one saved recipient.
    ''' </summary>
    Public Sub New()
        _host.GetApplicationSettings()
        _payer = LaunchTests.AddPayer(_host, "Acme Supply", "12-3456780")
        Dim recipient As New RecipientVm(_host, _payer, 0) With {
            .PersonNameFirst = "Dana", .PersonNameLast = "Reyes", .TaxId = "523-41-6789",
            .AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        recipient.EntityAddress = New AddressInfo With {.AddressLine1 = "9 Elm St", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78702", .CountryCode = "US"}
        ' Update returns an empty collection when the recipient is saved; anything in it fails the
        ' setup.
        Assert.Empty(recipient.Update())
        ' The payer is reloaded so that its Recipients list holds the saved recipient; Single then
        ' fails unless there is exactly one.
        _payer.GetData(_payer.Id)
        _recipient = _payer.Recipients.Single()
    End Sub

    ''' <summary>The payer's 1096 screen for one form type: number of forms, box 4 and box 5, or Nothing when it shows none.</summary>
    Private Function Summary1096(formTable As String) As Decimal()
        ' The table name picks the form type whose totals are shown. The summary is read from the
        ' first row only.
        Dim rows = New IrsForm1096Vm(_recipient).RetrieveTaxData(formTable, _payer.Id, "2").Rows
        If rows.Count = 0 Then Return Nothing
        ' The order is form count, box 4, box 5, matching the expected arrays such as {1D,
        ' federal, total} in the theory.
        Return {CDec(rows(0)("totalForms")), CDec(rows(0)("Federal")), CDec(rows(0)("TotalAmout"))}
    End Function

    ''' <summary>Boxes are "Field:Column=value;..."; the first one is an amount that the edit changes to 10.</summary>
    <Theory>
    <InlineData("IrsForm1099Avm", "IrsFormData1099A", "AmtBalance:AmtBalance=1500.25;AmtFairMarket:AmtFairMarket=1200;Desc1:Desc1=Car", 0, 2700.25, 1210)>
    <InlineData("IrsForm1099BVm", "IrsFormData1099b", "AmtProceeds:AmtProceeds=2500;AmtFederalTax:AmtFederalTax=100;PropertyDescription:PropertyDescription=100 sh XYZ", 100, 2500, 10)>
    <InlineData("IrsForm1099CVm", "IrsFormData1099c", "AmtDebt:AmtDebt=4000;Description1:Description1=Card debt", 0, 4000, 10)>
    <InlineData("IrsForm1099CapVm", "IrsFormData1099Cap", "AmtAggregate:AmtAggregate=75000;StockClass:StockClass=Common", 0, 75000, 10)>
    <InlineData("IrsForm1099DivVm", "IrsFormData1099Div", "TotalDividends:AmtTotalDividends=800;FederalTax:AmtFederalTax=80;QualifiedDividends:AmtQualifiedDividends=500", 80, 800, 10)>
    <InlineData("IrsForm1099GVm", "IrsFormData1099G", "AmtUnemployment:AmtUnemployment=6200;AmtFederalTax:AmtFederalTax=620", 620, 6200, 10)>
    <InlineData("IrsForm1099IntVm", "IrsFormData1099Int", "InterestIncome:InterestIncome=310.5;FederalIncome:FederalIncome=31", 31, 310.5, 10)>
    <InlineData("IrsForm1099LtcVm", "IrsFormData1099Ltc", "AmtGrossBenefits:AmtGrossBenefits=12000;InsuredName1:InsuredName1=Lee Park", 0, 12000, 10)>
    <InlineData("IrsForm1099MiscVm", "IrsFormData1099Misc", "Rents:AmtRent=9600;FederalTaxWithheld:AmtFederalIncomeTaxWithheld=960", 960, 9600, 10)>
    <InlineData("IrsForm1099NecVm", "IrsFormData1099Nec", "NonEmployeeCompensation:AmtNonECompensation=5400;FederalTaxWithheld:AmtFederalIncomeTaxWithheld=540", 540, 5400, 10)>
    <InlineData("IrsForm1099oidVM", "IrsFormData1099Oid", "AmtOriginalIssue:AmtOriginalIssue=700;AmtFederalTax:AmtFederalTax=70;AmtBondPremium:AmtBondPremium=30;Description1:Description1=Bond", 70, 730, 40)>
    <InlineData("IrsForm1099PatrVm", "IrsFormData1099Patr", "AmtPatronage:AmtPatronage=1800;AmtFederalTax:AmtFederalTax=180", 180, 1800, 10)>
    <InlineData("IrsForm1099Qvm", "IrsFormData1099Q", "AmtGrossDistribution:AmtGrossDistribution=5000;AmtEarnings:AmtEarnings=1200", 0, 5000, 10)>
    <InlineData("IrsForm1099Rvm", "IrsFormData1099R", "AmtGrossDistribution:AmtGrossDistribution=20000;AmtFederalTax:AmtFederalTax=2000;DistributionCode:DistributionCode=7", 2000, 20000, 10)>
    <InlineData("IrsForm1099Svm", "IrsFormData1099S", "AmtGrossProceeds:AmtGrossProceeds=350000;Description1:Description1=12 Elm St", 0, 350000, 10)>
    <InlineData("IrsForm1099SaVm", "IrsFormData1099Sa", "AmtGrossDistribution:AmtGrossDistribution=2400;DistributionCode:DistributionCode=1", 0, 2400, 10)>
    Public Sub FormIsSavedReloadedEditedAndDeleted(vmType As String, formTable As String, boxes As String, federal As Decimal, total As Decimal, totalAfterEdit As Decimal)
        ' The view model is found by name in the assembly holding BaseVm and is late bound through
        ' Object, so every member below is resolved at run time.
        Dim vm As Object = Activator.CreateInstance(GetType(BaseVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & vmType), _recipient)
        ' Every test here makes this call with an empty third argument before it sets any box or
        ' saves.
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        vm.RecipientId = _recipient.Id
        ' Splitting on both ":" and "=" turns "Rents:AmtRent=9600" into {"Rents", "AmtRent",
        ' "9600"}: property, column, value. A value containing either character would split
        ' further.
        Dim parsed = boxes.Split(";"c).Select(Function(b) b.Split(":"c, "="c)).ToArray()
        For Each box In parsed
            ' Each value is assigned as a string to the property named in the first part.
            CallByName(vm, box(0), CallType.Let, box(2))
        Next
        Assert.Empty(vm.UpdateTaxData())
        AssertStored(vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1"), parsed)
        ' With the 1099-A row, box 5 is 1500.25 + 1200 = 2700.25 and box 4 is 0. With the OID row,
        ' box 5 is 700 + 30 = 730 and box 4 is the 70 withheld.
        Assert.Equal({1D, federal, total}, Summary1096(formTable))
        Assert.Equal(total, CDec(New PrintTax1096().RetrieveTaxData(formTable, _payer.Id, False, 2).Rows(0)("TotalAmout"))) ' the printed 1096's box 5
        ' "IrsFormData1099Nec" becomes "IsFiled1099Nec", the flag column of the 1096 row filed for
        ' that form type.
        Dim filed1096 As String = "SELECT EntityName1 FROM IrsFormData1096 WHERE " & formTable.Replace("IrsFormData", "IsFiled") & " = 1"
        Assert.Empty(New IrsForm1096Vm(_recipient) With {.ContactName = "Lee Park"}.UpdateTaxData(formTable))
        ' Single requires exactly one filed 1096 row for this form type.
        Assert.Equal("Lee Park", _data.Query(filed1096).Rows.Cast(Of DataRow).Single()(0).ToString())

        ' The edit is made on the stored form with trans id "1" rather than as a new form.
        vm.TransId = "1"
        ' The expected value is changed too, so that AssertStored checks the edited amount.
        parsed(0)(2) = "10"
        CallByName(vm, parsed(0)(0), CallType.Let, "10")
        Assert.Empty(vm.UpdateTaxData())
        AssertStored(vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1"), parsed)
        ' Only the first box changes, so box 4 keeps its value. The 1099-A total becomes 10 + 1200
        ' = 1210 and the OID total becomes 10 + 30 = 40.
        Assert.Equal({1D, federal, totalAfterEdit}, Summary1096(formTable))

        vm.Delete()
        Assert.Equal(0, vm.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        Assert.Null(Summary1096(formTable))
        ' Deleting the only form of this type also removes the filed 1096 row.
        Assert.Equal(0, _data.Query(filed1096).Rows.Count)
        Dim temp1096 As String = "SELECT * FROM Temp1096"
        ' Each Temp1096 row is flattened to a "|"-joined string so that the table can be compared
        ' as a whole after the second Delete.
        Dim before = _data.Query(temp1096).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
        vm.Delete() ' no form is left: nothing is deleted, shown or changed
        Assert.Equal(before, _data.Query(temp1096).Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray())
        Assert.Equal(0, _data.Query(filed1096).Rows.Count)
        ' The texts are the form save, the 1096 save, the edit save and one delete; the second
        ' Delete adds none.
        Assert.Equal({"Tax form saved.", "Tax form saved.", "Tax form saved.", "Tax form deleted."}, _boxes.Texts.ToArray())
    End Sub

    <Fact>
    Public Sub Form1096ShowsThePayersTotalsAndSavesItsContact()
        ' Two NEC forms for the same recipient, each withholding 270: box 4 sums to 540 and box 5
        ' to 5400 + 600 = 6000.
        For Each amount In {"5400", "600"}
            Dim nec As New IrsForm1099NecVm(_recipient) With {.NonEmployeeCompensation = amount, .FederalTaxWithheld = "270"}
            nec.RetrieveTaxData(_recipient.Id, _payer.Id, "")
            nec.RecipientId = _recipient.Id
            Assert.Empty(nec.UpdateTaxData())
        Next
        ' ClientId numbers the recipient's forms in insertion order.
        Assert.Equal({"1", "2"}, _data.Query("SELECT ClientId FROM IrsFormData1099Nec ORDER BY Id").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        Assert.Equal({2D, 540D, 6000D}, Summary1096("IrsFormData1099Nec"))
        Dim form1096 As New IrsForm1096Vm(_recipient)
        ' The third argument changes what is returned: "1" gives no rows here, while "0" gives the
        ' totals row.
        Assert.Equal(0, form1096.RetrieveTaxData("IrsFormData1099Nec", _payer.Id, "1").Rows.Count)
        Assert.Equal(2, CInt(form1096.RetrieveTaxData("IrsFormData1099Nec", _payer.Id, "0").Rows(0)("totalForms")))

        ' With no contact name the update returns the error under the key "Contact Update
        ' Exception" instead of saving.
        Assert.Equal("Contact Name is required.", form1096.UpdateTaxData("IrsFormData1099Nec")("Contact Update Exception"))
        form1096.ContactName = "Lee Park"
        form1096.ContactNum = "(555) 222-3333"
        form1096.ContactEmail = "lee@acme.example"
        form1096.Federal = "540"
        form1096.TotalAmout = "6000"
        Assert.Empty(form1096.UpdateTaxData("IrsFormData1099Nec"))
        ' Single requires that the save left exactly one 1096 row flagged for 1099-NEC.
        Dim stored = _data.Query("SELECT EntityName1, Phone, Email, NumberOfForms, Federal, TotalAmout FROM IrsFormData1096 WHERE IsFiled1099Nec = 1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"Lee Park", "(555) 222-3333", "lee@acme.example", "2", "540", "6000"}, stored.ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("Tax form saved.", _boxes.Texts.Last())
    End Sub

    <Fact>
    Public Sub PrintedFormIsVoidedInsteadOfDeletedAndLeavesThe1096()
        Dim nec As New IrsForm1099NecVm(_recipient) With {.NonEmployeeCompensation = "5400"}
        nec.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        nec.RecipientId = _recipient.Id
        Assert.Empty(nec.UpdateTaxData())
        nec.TransId = "1"
        Assert.Equal("False", nec.IsPrinted1099Nec("1099-NEC"))
        ' Only one NEC row exists, so this marks that form as printed without going through the
        ' view model.
        _data.Query("UPDATE IrsFormData1099Nec SET IsPrinted = 1")
        Assert.Equal({"True", "False"}, {nec.IsPrinted1099Nec("1099-NEC"), nec.IsEfiled1099Nec("1099-NEC")})

        ' Once printed, the form is voided and saved, not deleted. The row stays, but the 1096 no
        ' longer counts it.
        nec.IsVoid = True
        Assert.Empty(nec.UpdateTaxData())
        Assert.Equal(1, nec.RetrieveTaxData(_recipient.Id, _payer.Id, "1").Rows.Count)
        Assert.Null(Summary1096("IrsFormData1099Nec"))
        ' Only the first save's text is expected, so the voiding save shows no message.
        Assert.Equal({"Tax form saved."}, _boxes.Texts.ToArray())
    End Sub

    <Theory>
    <InlineData("IrsForm1099LtcVm", "IrsFormData1099Ltc", "AmtGrossBenefits")>
    <InlineData("IrsForm1099CapVm", "IrsFormData1099Cap", "AmtAggregate")>
    <InlineData("IrsForm1099Qvm", "IrsFormData1099Q", "AmtGrossDistribution")>
    <InlineData("IrsForm1099SaVm", "IrsFormData1099Sa", "AmtGrossDistribution")>
    <InlineData("IrsForm1099oidVM", "IrsFormData1099Oid", "AmtOriginalIssue")>
    Public Sub EleventhFormOfARecipientGetsNumberEleven(vmType As String, formTable As String, amount As String)
        ' Ten forms numbered "1" to "10" are inserted directly for the recipient, so the form
        ' saved next must be numbered "11".
        _data.Query($"INSERT INTO {formTable} (RecipientId, ClientId) VALUES " & String.Join(",", Enumerable.Range(1, 10).Select(Function(i) $"({_recipient.Id}, '{i}')")))
        Dim vm As Object = Activator.CreateInstance(GetType(BaseVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & vmType), _recipient)
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        vm.RecipientId = _recipient.Id
        CallByName(vm, amount, CallType.Let, "100")
        Assert.Empty(vm.UpdateTaxData())
        ' The expected numbers "1" to "11" are compared in Id order, so the new form's ClientId
        ' must come last.
        Assert.Equal(Enumerable.Range(1, 11).Select(Function(i) i.ToString()), _data.Query($"SELECT ClientId FROM {formTable} ORDER BY Id").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()))
    End Sub

    <Theory>
    <InlineData("IrsForm1099Avm", "IrsFormData1099A", "AmtBalance")>
    <InlineData("IrsForm1099BVm", "IrsFormData1099b", "AmtProceeds")>
    <InlineData("IrsForm1099CVm", "IrsFormData1099c", "AmtDebt")>
    <InlineData("IrsForm1099CapVm", "IrsFormData1099Cap", "AmtAggregate")>
    <InlineData("IrsForm1099DivVm", "IrsFormData1099Div", "TotalDividends")>
    <InlineData("IrsForm1099GVm", "IrsFormData1099G", "AmtUnemployment")>
    <InlineData("IrsForm1099IntVm", "IrsFormData1099Int", "InterestIncome")>
    <InlineData("IrsForm1099LtcVm", "IrsFormData1099Ltc", "AmtGrossBenefits")>
    <InlineData("IrsForm1099MiscVm", "IrsFormData1099Misc", "Rents")>
    <InlineData("IrsForm1099NecVm", "IrsFormData1099Nec", "NonEmployeeCompensation")>
    <InlineData("IrsForm1099oidVM", "IrsFormData1099Oid", "AmtOriginalIssue")>
    <InlineData("IrsForm1099PatrVm", "IrsFormData1099Patr", "AmtPatronage")>
    <InlineData("IrsForm1099Qvm", "IrsFormData1099Q", "AmtGrossDistribution")>
    <InlineData("IrsForm1099Rvm", "IrsFormData1099R", "AmtGrossDistribution")>
    <InlineData("IrsForm1099Svm", "IrsFormData1099S", "AmtGrossProceeds")>
    <InlineData("IrsForm1099SaVm", "IrsFormData1099Sa", "AmtGrossDistribution")>
    <InlineData("IrsForm3921Vm", "IrsFormData3921", "AmtExercisePrice")>
    <InlineData("IrsForm3922Vm", "IrsFormData3922", "AmtFmvGrant")>
    Public Sub NewFormSavedTwiceIsStoredOnce(vmType As String, formTable As String, amount As String)
        Dim vm As Object = Activator.CreateInstance(GetType(BaseVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & vmType), _recipient)
        vm.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        vm.RecipientId = _recipient.Id
        ' The string is converted on assignment by late binding.
        vm.IsVoid = "False"
        CallByName(vm, amount, CallType.Let, "100")
        Assert.Empty(vm.UpdateTaxData())
        ' The second save uses the same view model after the first one, so it must update the
        ' stored row and not insert a second one.
        CallByName(vm, amount, CallType.Let, "200")
        Assert.Empty(vm.UpdateTaxData())
        Assert.Equal(1, CInt(_data.Query($"SELECT COUNT(*) FROM {formTable}").Rows(0)(0)))
        ' After the first save the view model holds the new form's trans id, which makes the
        ' second save an update.
        Assert.Equal("1", vm.TransId)
    End Sub

    <Theory>
    <InlineData("IrsForm1099Avm", "IsPrinted1099A")>
    <InlineData("IrsForm1099BVm", "IsPrinted1099B")>
    <InlineData("IrsForm1099BVm", "IsEfiled1099B")>
    <InlineData("IrsForm1099NecVm", "IsEfiled1099Nec")>
    Public Sub CheckingTheFlagsLeavesThePayerTable(vmType As String, check As String)
        Dim vm As Object = Activator.CreateInstance(GetType(BaseVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & vmType), _recipient)
        Dim payerId As Integer = _payer.Id
        ' The payer table is fetched before the check is made. The test then requires that the
        ' same DataTable still holds the payer's row afterwards.
        Dim payerTable As DataTable = vm.RetrievePayerData(payerId)
        vm.RecipientId = _recipient.Id
        vm.TransId = "1"
        ' The check method is invoked by name, with the view-model type name as its only argument.
        CallByName(vm, check, CallType.Method, vmType)
        Assert.Equal("Acme Supply", payerTable.Rows(0)("EntityName1"))
    End Sub

    <Fact>
    Public Sub Form1099NecKeepsTheFatcaFilingRequirement()
        Dim nec As New IrsForm1099NecVm(_recipient) With {.NonEmployeeCompensation = "5400", .IsFatcaFilingRequirement = True}
        nec.RetrieveTaxData(_recipient.Id, _payer.Id, "")
        nec.RecipientId = _recipient.Id
        Assert.Empty(nec.UpdateTaxData())
        ' The flag set on the view model must reach the IsFATCA column of the stored row.
        Assert.True(CBool(_data.Query("SELECT IsFATCA FROM IrsFormData1099Nec").Rows(0)(0)))
    End Sub

    ''' <summary>
    ''' Values that parse as Decimal are compared as numbers, so "1200" matches a stored 1200.00 and
    ''' "7" matches a stored 7. Any other value, such as "Car", is compared as text.
    ''' </summary>
    Private Shared Sub AssertStored(stored As DataTable, boxes As String()())
        Assert.Equal(1, stored.Rows.Count)
        For Each box In boxes
            Dim value As Decimal
            If Decimal.TryParse(box(2), value) Then Assert.Equal(value, CDec(stored.Rows(0)(box(1)))) Else Assert.Equal(box(2), stored.Rows(0)(box(1)).ToString())
        Next
    End Sub

    ''' <summary>
    ''' _boxes is disposed before _data.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
