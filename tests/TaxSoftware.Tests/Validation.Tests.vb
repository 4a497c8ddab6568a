Imports System.Reflection

''' <summary>Each form type's validators pass a correct form and report each rule under the code's key and message.</summary>
Public Class ValidationTests
    Implements IDisposable

    Private ReadOnly _data As New DataFile()
    Private ReadOnly _boxes As New MessageBoxes()
    Private ReadOnly _payer As FilerVm = LaunchTests.AddPayer(New MdiHostVm(), "Acme Supply", "27-1234567")

    Public Sub New()
        _payer.KindOfPayer = "941 (Regular)"
        _payer.KindOfEmployer = "None apply"
    End Sub

    ''' <summary>
    ''' Per form type: its view model, the boxes of a correct form ("Field=value;...") and its validators: the form
    ''' screen's first, then those the Excel imports call.
    ''' </summary>
    Private Shared ReadOnly Cases As New Dictionary(Of String, String()) From {
        {"1094-C", {"IrsForm1094Cvm", "FilerContactFirstName=Pat;FilerContactLastName=Lee;ContactTitle=Manager", "Validator1094C"}},
        {"1095-B", {"IrsForm1095BVm", "OriginCoverage=B;FNameList.0=Ann;LNameList.0=Lee;SsnList.0=401-23-4567;CheckAllMonthList.0=True", "Validator1095B"}},
        {"1095-C", {"IrsForm1095Cvm", "StartMonth=01;CoverageAllMonths=1H", "Validator1095C"}},
        {"1096", {"IrsForm1096Vm", "ContactName=Pat Lee;ContactNum=(555) 123-4567", "Validator1096 Form1096Validator"}},
        {"1098", {"IrsForm1098Vm", "Mortage=1500.00;OutStandingMor=150000.00;OriginationDate=03/15/2020;Origination=03/15/2020;PropetyDescription1=12 Elm St", "Validator1098 Form1098Validator"}},
        {"1098-E", {"IrsForm1098Evm", "AmtLoanInterest=650.00", "Validator1098E _1098EValidator"}},
        {"1098-T", {"IrsForm1098Tvm", "AmtQualifiledReceived=4000.00", "Validator1098T Form1098TValidator"}},
        {"1099-A", {"IrsForm1099Avm", "AcquisitionDate=06/01/{Y};AmtBalance=20000.00;AmtFairMarket=18000.00;Desc1=12 Elm St", "Validator1099A Form1099AValidator"}},
        {"1099-B", {"IrsForm1099BVm", "PropertyDescription=100 sh XYZ;DateAcquired=01/10/2020;DateSold=06/01/{Y};AmtProceeds=1500.00;AmtCost=1000.00", "Validator1099B _1099BValidator"}},
        {"1099-C", {"IrsForm1099CVm", "EventDate=06/01/{Y};Description1=Credit card debt;EventCode=G;AmtDebt=2500.00", "Validator1099C"}},
        {"1099-CAP", {"IrsForm1099CapVm", "ExchangeDate=06/01/{Y};AmtAggregate=5000.00;NumberOfShares=100;StockClass=Common", "Validator1099Cap _1099CAPValidator"}},
        {"1099-DIV", {"IrsForm1099DivVm", "TotalDividends=300.00", "Validator1099Div Validation.FormValidation._1099DivValidator"}},
        {"1099-G", {"IrsForm1099GVm", "AmtUnemployment=1200.00", "Validator1099G"}},
        {"1099-INT", {"IrsForm1099IntVm", "InterestIncome=75.00", "Validator1099Int Validation.FormValidation._1099INTValidator"}},
        {"1099-LTC", {"IrsForm1099LtcVm", "AmtGrossBenefits=2000.00;InsuredTaxId=401-23-4567;InsuredName1=Ann Lee;InsuredAddress1=2 Oak St;InsuredCity=Austin;InsuredProvince=TX;InsuredCountry=US;InsuredPostal=78701", "Validator1099Ltc"}},
        {"1099-MISC", {"IrsForm1099MiscVm", "Rents=900.00", "Validator1099Misc"}},
        {"1099-NEC", {"IrsForm1099NecVm", "NonEmployeeCompensation=1200.00", "Validator1099Nec"}},
        {"1099-OID", {"IrsForm1099OidVm", "AmtOriginalIssue=150.00;Description1=Bond 2031", "Validator1099Oid"}},
        {"1099-PATR", {"IrsForm1099PatrVm", "AmtPatronage=400.00;IsCoop=", "Validator1099Patr"}},
        {"1099-Q", {"IrsForm1099Qvm", "AmtGrossDistribution=3000.00;AmtEarnings=500.00;AmtBasis=2500.00", "Validator1099Q"}},
        {"1099-R", {"IrsForm1099Rvm", "AmtGrossDistribution=5000.00;AmtTaxable=5000.00;DistributionCode=7", "Validator1099R Form1099RValidator"}},
        {"1099-S", {"IrsForm1099Svm", "ClosingDate=06/01/{Y};AmtGrossProceeds=250000.00;AmtCashProceeds=250000.00;Description1=12 Elm St", "Validator1099S"}},
        {"1099-SA", {"IrsForm1099SaVm", "AmtGrossDistribution=800.00;DistributionCode=1;IsHsa=True", "Validator1099Sa Validation.FormValidation._1099SaValidator"}},
        {"3921", {"IrsForm3921Vm", "Dategranted=01/15/2022;DateExercised=06/01/{Y};AmtExercisePrice=10.00;AmtFairMarket=25.00;NumberOfShares=100", "Validator3921"}},
        {"3922", {"IrsForm3922Vm", "Dategranted=01/15/{Y};DateExercised=06/30/{Y};AmtFmvGrant=20.00;AmtFmvExercise=22.00;AmtExercisePrice=17.00;NumberOfShares=50;DateTransferred=07/15/{Y}", "Validator3922"}},
        {"5498", {"IrsForm5498Vm", "AmtIraContributions=6000.00;AmtFairMarket=26000.00;IsIra=True", "Validator5498"}},
        {"5498-ESA", {"IrsForm5498EsaVm", "Esa=2000.00", "Validator5498Esa"}},
        {"5498-SA", {"IrsForm5498SaVm", "AmtTotalContributions=3000.00;AmtFairMarket=5000.00;IsHsa=True", "Validator5498Sa"}},
        {"W-2", {"IrsFormW2Vm", "Wages=40000.00;FedTax=4000.00;SsWages=40000.00;SsTax=2480.00;MedicareWagesTips=40000.00;MedicareTax=580.00", "W2Validator"}},
        {"W-2C", {"IrsFormW2CVm", "YearCorrected={P};WagesReported=40000.00;WagesCorrect=41000.00", "W2CValidator Validation.FormValidation.W2CValidator"}},
        {"W-2G", {"IrsFormW2GVm", "AmtReportWinnings=1500.00;DateWon=06/01/{Y};WagerType=1", "ValidatorW2G W2GValidator"}},
        {"W-3", {"IrsFormW3Vm", "ContactPerson=Pat Lee;PhoneNum=(555) 123-4567", "W3Validator"}},
        {"W-3C", {"IrsFormW3CVm", "ContactPerson=Pat Lee;PhoneNum=(555) 123-4567", "ValidatorW3C"}}}

    ''' <summary>A form as the form screen hands it over: blank boxes, unchecked flags, then the case's boxes and extra.</summary>
    Private Function NewForm(form As String, Optional extra As String = "") As Object
        ' The recipient is never stored. Its parent is the shared payer, so a TaxId set on _payer
        ' reaches the next form built.
        Dim recipient As New RecipientVm() With {.ParentFilerVm = _payer, .PersonNameFirst = "Ann", .PersonNameLast = "Lee", .TaxId = "401-23-4567", .IsTaxIdSsn = True}
        recipient.EntityAddress = New AddressInfo With {.AddressLine1 = "2 Oak St", .AddressLine2 = "", .City = "Austin", .StateOrProvince = "TX", .PostalCode = "78701", .CountryCode = "US"}
        ' The view model type is looked up by name in the namespace of RecipientVm's assembly. The
        ' lookup ignores case and throws for an unknown name.
        Dim vm = Activator.CreateInstance(GetType(RecipientVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & Cases(form)(0), True, True), recipient)
        ' Brings every public field and writable property to the blank state the form screen hands
        ' over.
        For Each member As MemberInfo In vm.GetType().GetMembers(BindingFlags.Public Or BindingFlags.Instance)
            Dim field = TryCast(member, FieldInfo), prop = TryCast(member, PropertyInfo)
            ' Read-only and indexed properties are skipped because SetValue cannot set them.
            ' Methods and events fall through because their type stays Nothing.
            If prop IsNot Nothing AndAlso (Not prop.CanWrite OrElse prop.GetIndexParameters().Length > 0) Then Continue For
            Dim type = If(field IsNot Nothing, field.FieldType, If(prop IsNot Nothing, prop.PropertyType, Nothing))
            Dim value = If(field IsNot Nothing, field.GetValue(vm), If(prop IsNot Nothing, prop.GetValue(vm), Nothing))
            Dim blank As Object = Nothing
            ' A string that is Nothing, "" or "Null" becomes "False" for a name that starts with
            ' Is or Has, and "" otherwise. For example, an unset IsHsa becomes "False". Text the
            ' constructor already filled is kept.
            If type Is GetType(String) AndAlso (value Is Nothing OrElse {"", "Null"}.Contains(CStr(value))) Then
                blank = If(member.Name.StartsWith("Is") OrElse member.Name.StartsWith("Has"), "False", "")
            ElseIf type Is GetType(List(Of String)) AndAlso value Is Nothing Then
                ' Lists that are Nothing get 12 entries, so that a dotted box such as FNameList.0
                ' has an item to replace.
                blank = Enumerable.Repeat("", 12).ToList()
            ElseIf type Is GetType(List(Of List(Of String))) AndAlso value Is Nothing Then
                ' 12 lists of 12 "False" marks.
                blank = Enumerable.Range(0, 12).Select(Function(i) Enumerable.Repeat("False", 12).ToList()).ToList()
            ElseIf type Is GetType(List(Of Boolean)) AndAlso value Is Nothing Then
                blank = Enumerable.Repeat(False, 12).ToList()
            End If
            If blank IsNot Nothing Then SetBox(vm, member.Name, blank)
        Next
        ' The case's boxes come before extra, so an extra box overrides a case box of the same
        ' name, as "Wages=12x" replaces "Wages=40000.00". {Y} becomes the tax year and {P} the
        ' year before it. An empty extra leaves a trailing separator, which RemoveEmptyEntries
        ' drops.
        For Each box In (Cases(form)(1) & ";" & extra).Replace("{Y}", CStr(BaseVm.SoftwareTaxYear)).Replace("{P}", CStr(BaseVm.SoftwareTaxYear - 1)).Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            ' The name ends at the first "=" and the value may be empty. For example, "IsCoop="
            ' sets IsCoop to "".
            SetBox(vm, box.Substring(0, box.IndexOf("="c)), box.Substring(box.IndexOf("="c) + 1))
        Next
        Return vm
    End Function

    Private Shared Sub SetBox(vm As Object, name As String, value As Object)
        ' A dotted name sets one item of a list property, such as "CheckAllMonthList.0". The text
        ' is converted to the current item's type, so "True" becomes a Boolean. The item must not
        ' be Nothing, because its type is taken from it.
        If name.Contains(".") Then
            Dim list = CType(vm.GetType().GetProperty(name.Split("."c)(0)).GetValue(vm), IList)
            Dim index = CInt(name.Split("."c)(1))
            list(index) = Convert.ChangeType(value, list(index).GetType())
            Return
        End If
        ' A field is tried before a property of the same name.
        Dim field = vm.GetType().GetField(name)
        If field IsNot Nothing Then
            ' Text is converted to the member's type. Anything else, including Nothing and
            ' prebuilt lists, is assigned as it is.
            field.SetValue(vm, If(TypeOf value Is String, Convert.ChangeType(value, field.FieldType), value))
        Else
            Dim prop = vm.GetType().GetProperty(name)
            prop.SetValue(vm, If(TypeOf value Is String, Convert.ChangeType(value, prop.PropertyType), value))
        End If
    End Sub

    ''' <summary>Runs one check (Valid, ValidForm or ValidImport) of a validator on the form; Nothing when it has none.</summary>
    Private Shared Function Check(validatorName As String, method As String, form As Object) As Dictionary(Of String, String)
        ' A validator name may hold a namespace part, such as "Validation.W2CValidator", below the
        ' view model namespace.
        Dim type = GetType(RecipientVm).Assembly.GetType("LanraNix.TaxSoftware.ViewModel." & validatorName)
        ' The method must take one parameter whose element type is the form's type, so the
        ' by-reference (or array) overload of that name is chosen. A parameter passed plainly has
        ' no element type and is never picked.
        Dim info = type.GetMethods().FirstOrDefault(Function(m) m.Name = method AndAlso m.GetParameters().Length = 1 AndAlso
                                                           m.GetParameters()(0).ParameterType.GetElementType() Is form.GetType())
        ' Nothing lets callers fall back from Valid to ValidForm, or treat a missing check as
        ' passed.
        If info Is Nothing Then Return Nothing
        Dim validator = Activator.CreateInstance(type)
        info.Invoke(validator, {form})
        ' The errors are read from the non-public RetErrors of ValidatorBase on this validator
        ' instance, as key to message.
        Return CType(GetType(Validation.ValidatorBase).GetField("RetErrors", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(validator), Dictionary(Of String, String))
    End Function

    ''' <summary>
    ''' One theory row for each form type in Cases.
    ''' </summary>
    Public Shared ReadOnly Property FormTypes As IEnumerable(Of Object()) = Cases.Keys.Select(Function(form) New Object() {form})

    ''' <summary>A correct form of each type passes Valid, ValidForm and ValidImport of each of its validators.</summary>
    <Theory, MemberData(NameOf(FormTypes))>
    Public Sub CorrectFormPassesEveryCheck(form As String)
        ' A form's validators are listed with spaces between them. Each check gets a freshly built
        ' form, so no check sees what another one changed.
        For Each validatorName In Cases(form)(2).Split(" "c)
            For Each method In {"Valid", "ValidForm", "ValidImport"}
                ' A validator without this method counts as passing, because its Nothing becomes
                ' an empty dictionary.
                Assert.Empty(If(Check(validatorName, method, NewForm(form)), New Dictionary(Of String, String)))
            Next
        Next
    End Sub

    ''' <summary>Per form type: the first amount box its validators check, its key and its number in the message.</summary>
    Private Shared ReadOnly FirstAmount As New Dictionary(Of String, String) From {
        {"1095-C", "ContributionAllMonths AMT_15_ALL AMT_15_ALL"}, {"1096", "Federal f1 1"}, {"1098", "Mortage f1 1"}, {"1098-E", "AmtLoanInterest BOX1 1"},
        {"1098-T", "AmtQualifiledReceived f1 1"}, {"1099-A", "AmtBalance BOX2 2"}, {"1099-B", "AmtProceeds f1d 1d"}, {"1099-C", "AmtDebt f2 2"},
        {"1099-CAP", "AmtAggregate BOX2 2"}, {"1099-DIV", "TotalDividends f1a 1a"}, {"1099-G", "AmtUnemployment BOX1 1"}, {"1099-INT", "InterestIncome f1 1"},
        {"1099-LTC", "AmtGrossBenefits BOX1 1"}, {"1099-MISC", "Rents f1 1"}, {"1099-NEC", "NonEmployeeCompensation f1a 1a"}, {"1099-OID", "AmtOriginalIssue BOX1 1"},
        {"1099-PATR", "AmtPatronage BOX1 1"}, {"1099-Q", "AmtGrossDistribution BOX1 1"}, {"1099-R", "AmtGrossDistribution f1 1"}, {"1099-S", "AmtGrossProceeds f2a 2a"},
        {"1099-SA", "AmtGrossDistribution BOX1 1"}, {"3921", "AmtExercisePrice BOX3 3"}, {"3922", "AmtFmvGrant BOX3 3"}, {"5498", "AmtIraContributions BOX1 1"},
        {"5498-ESA", "Esa BOX1 1"}, {"5498-SA", "AmtTotalContributions BOX1 1"}, {"W-2", "Wages f1 1"}, {"W-2C", "WagesReported PRE_BOX1 PRE_1"},
        {"W-2G", "AmtReportWinnings BOX1 1"}, {"W-3", "Wages f1 1"}, {"W-3C", "WagesReported BOX1 1"}}

    ''' <summary>
    ''' One row per form type in FirstAmount. The 1094-C and 1095-B are absent there, so they are
    ''' not run.
    ''' </summary>
    Public Shared ReadOnly Property FormsWithAmounts As IEnumerable(Of Object()) = FirstAmount.Keys.Select(Function(form) New Object() {form})

    ''' <summary>
    ''' Text that is no amount is reported for its box by every validator of the form; so is a negative amount where
    ''' the form checks its boxes against the IRS amount rule.
    ''' </summary>
    <Theory, MemberData(NameOf(FormsWithAmounts))>
    Public Sub AmountThatIsNoIrsAmountIsReported(form As String)
        ' The three parts are the property, the key's box and the box number. For 1099-B,
        ' AmtProceeds=12x is expected under "InValid amount value|f1d" with "Invalid amount in Box
        ' 1d".
        Dim box = FirstAmount(form).Split(" "c)
        For Each validatorName In Cases(form)(2).Split(" "c)
            ' Valid is tried first and ValidForm is used when the validator has no Valid for this
            ' form.
            Dim errors = If(Check(validatorName, "Valid", NewForm(form, box(0) & "=12x")), Check(validatorName, "ValidForm", NewForm(form, box(0) & "=12x")))
            Assert.Equal("Invalid amount in Box " & box(2), errors("InValid amount value|" & box(1)))
        Next
        ' For these six forms only, the first validator must also refuse -5 under the same key and
        ' message as text that is no amount.
        If {"1098", "1099-C", "1099-DIV", "1099-MISC", "1099-NEC", "W-2"}.Contains(form) Then
            Assert.Equal("Invalid amount in Box " & box(2), Check(Cases(form)(2).Split(" "c)(0), "Valid", NewForm(form, box(0) & "=-5"))("InValid amount value|" & box(1)))
        End If
    End Sub

    ''' <summary>An amount made only of commas is reported for its box like any other text that is no amount.</summary>
    <Fact>
    Public Sub AmountOfOnlyCommasIsReported()
        ' "," alone must be refused as an amount in Box 1 (key f1) and not be read as empty or
        ' zero.
        Assert.Equal("Invalid amount in Box 1", Check("W2Validator", "Valid", NewForm("W-2", "Wages=,"))("InValid amount value|f1"))
    End Sub

    ''' <summary>Recipient TIN rule where it differs from the usual one: key, bad-TIN message, missing-TIN message
    ''' ("" where the validator leaves that TIN alone).</summary>
    Private Shared ReadOnly RecipientTin As New Dictionary(Of String, String()) From {
        {"1094-C", {""}}, {"W-3", {""}}, {"W-3C", {""}}, {"1098-T", {""}},
        {"1095-B", {"Validation tax id is ssn|rfin,TIN,BOX9_TIN,SSN", "SSN (Box 2) is invalid.", "Either SSN or other TIN (Box 2) or DOB (Box 3) is required if both are blank."}},
        {"1095-C", {"Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "Employee's SSN is invalid.", "Employee's TIN is required."}},
        {"W-2", {"Validation EmployeeSSN|rfin", "Employee's SSN is invalid.", ""}},
        {"W-2C", {"Validation EmployerSSN|CORR_SSN", "You have entered an invalid SSN. If the number you have entered is an ITIN, fill out form 1042-S.", "Employee's SSN is required."}}}

    ''' <summary>
    ''' Every form type except the 1096 takes part in the TIN checks.
    ''' </summary>
    Public Shared ReadOnly Property FormsWithPayer As IEnumerable(Of Object()) = Cases.Keys.Where(Function(form) form <> "1096").Select(Function(form) New Object() {form})

    ''' <summary>An EIN with a prefix the IRS does not issue and an SSN that is never issued, then both blank.</summary>
    <Theory, MemberData(NameOf(FormsWithPayer))>
    Public Sub BadOrMissingTinIsReported(form As String)
        ' The usual rule applies to forms not listed. A listed rule of a single "" means the
        ' recipient's TIN is not checked on that form.
        Dim recipientRule = If(RecipientTin.ContainsKey(form), RecipientTin(form), {"Validation tax id is ssn|rfin,TIN,BOX9_SSN,SSN", "Recipient's SSN is invalid.", "Recipient's TIN is required."})
        ' The ACA forms call the payer "Company" in the missing-EIN message.
        Dim payer = If({"1094-C", "1095-B", "1095-C"}.Contains(form), "Company", "Payer")
        ' Each round holds the payer's TIN, the recipient's TIN, the payer's error key and its
        ' message: first bad TINs, then both blank.
        Dim rounds = {New String() {"07-1234567", "666-12-3456", "Validation_TaxId", "The Payer Id (EIN) is not valid."},
                     New String() {"", "", "Validation EmployerEIN", payer & "'s identification number (EIN) is required."}}
        For Each tins In rounds
            ' Setting the shared payer's TaxId before building the form is what puts this TIN on
            ' it.
            _payer.TaxId = tins(0)
            Dim vm = NewForm(form)
            vm.CurrRecipientVm.TaxId = tins(1)
            Dim errors = Check(Cases(form)(2).Split(" "c)(0), "Valid", vm)
            Assert.Equal(tins(3), errors(tins(2)))
            ' The bad round takes message 1 and the blank round takes message 2. Mod maps a
            ' one-entry rule to its "" (1 Mod 1 = 0, 2 Mod 1 = 0), and for the W-2 the blank round
            ' takes its "" message 2, so neither recipient check runs.
            Dim message = recipientRule(If(tins(0) = "", 2, 1) Mod recipientRule.Length)
            If message <> "" Then Assert.Equal(message, errors(recipientRule(0)))
        Next
    End Sub

    ''' <summary>The state ID formats of the forms that can be filed directly with a state (good ID, then the wrong
    ''' format), and the state check of the other forms that name a state (good code, then an unknown one).</summary>
    <Theory>
    <InlineData("1099-NEC", "StateCode1=OR;StateIncome1=1200.00;StateTaxWithheld1=50.00", "StateId1", "01234567-8", "1234567-8", "Valid not full state information|f6a", "Please enter a valid Payer's State No. in Box 6a.")>
    <InlineData("1099-MISC", "StateCode1=AR;StateIncome1=900.00;StateTaxWithheld1=30.00", "StateId1", "12345678WHW", "12345678", "Valid not full state information|f17a", "Please enter a valid Payer’s State No. in Box 17a.")>
    <InlineData("1099-MISC", "StateCode1=ar;StateIncome1=900.00;StateTaxWithheld1=30.00", "StateId1", "12345678WHW", "12345678", "Valid not full state information|f17a", "Please enter a valid Payer’s State No. in Box 17a.")>
    <InlineData("1099-G", "State1=UT;StateTaxWithheld1=40.00", "StateIdNo1", "12345678901WTH", "12345678901", "Valid not full state information|BOX11B_1", "Please enter a valid Payer’s State Identification No. in Box 11b.")>
    <InlineData("1099-INT", "State1=ME;StateTaxWithheld1=5.00", "StateIdNo1", "2468-1357", "1234-5678", "Valid not full state information|f16a", "Please enter a valid Payer’s State Identification No. in Box 16a.")>
    <InlineData("1099-INT", "State1=me;StateTaxWithheld1=5.00", "StateIdNo1", "2468-1357", "1234-5678", "Valid not full state information|f16a", "Please enter a valid Payer’s State Identification No. in Box 16a.")>
    <InlineData("1099-R", "State1=VT;StateTaxWithheld1=200.00;StateDistribution1=5000.00", "StateIdNo1", "WHT12345678", "VT12345678", "Valid incorrect state information|f15a", "Please enter a valid Payer's State No. in Box 15a.")>
    <InlineData("W-2", "StateCode1=MN;StateWages1=40000.00;StateIncome1=2000.00", "StateId1", "7654321", "1234567", "Valid not full state information|f15a", "Please enter a valid Employer’s State ID Number in Box 15a.")>
    <InlineData("1099-B", "StateIdNo1=12345;StateTaxWithheld1=10.00", "State1", "TX", "ZZ", "Valid State|f14a", "State 'ZZ' is invalid.")>
    <InlineData("1099-DIV", "StateIdNo1=12345;StateTaxWithheld1=10.00", "State1", "TX", "ZZ", "Valid State|f14a", "State 'ZZ' is invalid.")>
    <InlineData("1099-OID", "StateIDNo1=12345;StateTaxWithheld1=10.00", "State1", "TX", "ZZ", "Valid State|BOX12_1", "State 'ZZ' is invalid.")>
    <InlineData("W-2G", "StateId=12345;StateWinnings=1500.00;StateTaxWithheld=60.00", "StateName", "TX", "ZZ", "Valid State|STATE_NAME", "State 'ZZ' is invalid.")>
    Public Sub StateIdInTheWrongFormatIsReported(form As String, stateBoxes As String, box As String, good As String, bad As String, key As String, message As String)
        Dim validatorName = Cases(form)(2).Split(" "c)(0)
        ' The first validator must pass a form with the good ID or state in full and then report
        ' the bad one under the key. The lowercase "ar" and "me" rows expect the same outcome as
        ' the uppercase ones.
        Assert.Empty(Check(validatorName, "Valid", NewForm(form, stateBoxes & ";" & box & "=" & good)))
        Assert.Equal(message, Check(validatorName, "Valid", NewForm(form, stateBoxes & ";" & box & "=" & bad))(key))
    End Sub

    ''' <summary>One rule of each form type's own (the form screen's validator), and the dates of 3921, 3922, 1099-CAP and 1099-LTC against the tax year's last day.</summary>
    <Theory>
    <InlineData("1094-C", "ContactTitle=", "Validation TitleName", "The title in Part II is required.")>
    <InlineData("1094-C", "IsAuthoritative=True;P3AllMonthsALEmemberCount=ten", "Validation All Month number", "Line 23:  Part III boxes B and C must be whole numbers.")>
    <InlineData("1095-B", "OriginCoverage=", "Validation OriginCoverageALL|POLICY_ORIGIN", "One of the following codes is required in Box 8: A, B, C, D, E, F, or G.")>
    <InlineData("1095-C", "StartMonth=", "Validation StartMonth|MONTH_START", "Plan start month (MM) in Part II is required.  If there is no health plan under which coverage is offered to the employee, enter '00'.")>
    <InlineData("1096", "ContactName=", "Validation of ContactPerson", "Name of Person to Contact is required.")>
    <InlineData("1098", "OriginationDate=", "Validation Box 3|f3", "Box 3 is required and must be between 1/1/1800 and 12/31/{Y}.")>
    <InlineData("1098-E", "AmtLoanInterest=", "Validation Box 1|BOX1", "An amount greater than 0 is required in Box 1.")>
    <InlineData("1098-T", "AmtQualifiledReceived=", "Validation Box ALL|f1", "A value is required in at least one of Boxes 1, 4, 5, 6, or 10.")>
    <InlineData("1099-A", "Desc1=", "Validation no description BOX6|BOX6_1", "Description in Box 6 is required.")>
    <InlineData("1099-B", "PropertyDescription=", "Validation Box f1a|f1a", "Box 1a (Description of property) is required.")>
    <InlineData("1099-B", "DateAcquired=;DateSold=;AmtProceeds=;AmtCost=;IsLongTerm=True;AmtAggregateProfit=100.00", "Validation Box ALL|f13", "If Boxes 8, 9, 10, and 11 are completed, then Boxes 1b-3, 5-7, 12-13, and 'Applicable checkbox on Form 8949' should not be used.")>
    <InlineData("1099-C", "EventCode=", "Valid not full code information|f6", "Please enter a code in Box 6.  Allowable codes are: A, B, C, D, E, F, G, and H.")>
    <InlineData("1099-CAP", "NumberOfShares=", "Validation Box 3 required|BOX3", "Box 3, No. of shares exchanged, is required.")>
    <InlineData("1099-CAP", "ExchangeDate=", "Valid not full date information|BOX1", "A date between 1/1/1900 and 12/31/{Y} is required in Box 1.")>
    <InlineData("1099-DIV", "QualifiedDividends=400.00", "Valid box2e|f2e", "Values in Box 1b + 2e + 6 must be less than or equal to the value in Box 1a.")>
    <InlineData("1099-G", "AmtUnemployment=", "Validation Amounts|BOX1", "An amount greater than zero is required in Box 1, 2, 5, 6, 7, 9, or 10.")>
    <InlineData("1099-INT", "InterestIncome=", "Valid not full state information|f1", "There must be at least one value entered in boxes 1, 3, 8, 10, 11, or 13.")>
    <InlineData("1099-LTC", "InsuredName1=", "Validation Insured Data|INSURED_NAME", "Insured's TIN, Insured's name, street address, city or town, state or province, country, and ZIP or foreign postal are all required.")>
    <InlineData("1099-LTC", "DateCertified=12/31/1899", "Valid not full date DateCertified|DATE_CERTIFIED", "Date Certified must be between 1/1/1900 and 12/31/{Y}.")>
    <InlineData("1099-MISC", "Rents=", "Valid Box 7 unchecked and without an amount entered|f1", "You must enter an amount greater than 0 in either Boxes 1, 2, 3, 5, 6, 8, 9, 10, 11, 12, or 15, Or check Box 7.")>
    <InlineData("1099-NEC", "CashTips=100.00", "Blank TTOC|f1c_1", "Box 1c Treasury Tipped Occupation Code (TTOC) is required when Box 1b Cash tips is greater than zero.")>
    <InlineData("1099-OID", "Description1=", "Valid not full desc information|BOX7_1", "Description in Box 7 is required.")>
    <InlineData("1099-PATR", "IsCoop=X", "Validation box 13 Valid|BOX13", "Invalid value in Box 13.")>
    <InlineData("1099-Q", "AmtGrossDistribution=", "Validation Box 1 Valid|BOX1", "Amount in Box 1 is required.")>
    <InlineData("1099-R", "DistributionCode=", "Validation Box 7a Code Missing|f7a", "Box 7a (Distribution Code) is required.")>
    <InlineData("1099-R", "FirstYearOfRoth=20.5", "Validation Box 11|f11", "The year in Box 11 is incorrect.")>
    <InlineData("1099-S", "AmtCashProceeds=100.00", "Valid not equal proceeds|f2b", "Total of Boxes 2b + 2c must be equal to Box 2a.")>
    <InlineData("1099-SA", "IsHsa=False", "Validation Box 5 Valid|Box5_HSA", "You must select one type of account in Box 5 - HSA, Archer MSA, or MA MSA.")>
    <InlineData("3921", "NumberOfShares=", "Validation Box 5 blank|BOX5", "Box 5, No. of shares transferred, is required.")>
    <InlineData("3921", "DateExercised=", "Valid not full date exercised|BOX2", "A date in Box 2 between 1/1/1800 and 12/31/{Y} is required.")>
    <InlineData("3922", "DateTransferred=", "Valid not full date exercised|BOX7", "A date in Box 7 between 1/1/1800 and 12/31/{Y} is required.")>
    <InlineData("5498", "AmtFairMarket=", "Invalid BOX 7 Checkboxes|BOX7_SEP", "A value greater than zero is required in Box 2, Box 5, or Box 15a when an option in Box 7 is selected.")>
    <InlineData("5498-ESA", "Esa=", "Validation Box 1|BOX1", "An amount is required in Box 1 or Box 2.")>
    <InlineData("5498-SA", "IsHsa=False", "Validation Box 6 Valid|HSA", "Type of Account in Box 6 (HSA, Archer MSA, or MA MSA) is required.")>
    <InlineData("W-2", "SsWages=190000.00;SsTax=11439.00", "Validation Box 3 and 7|f3", "The sum of Box 3 and Box 7 must not be greater than $184,500.00.")>
    <InlineData("W-2C", "YearCorrected=", "Validation YearCorrecter|Year", "Box c must be after the year of 1900 and cannot be greater than current tax year.")>
    <InlineData("W-2G", "WagerType=", "Validation BOX3 amount Valid|BOX3", "A wager code is required in Box 3. Valid codes include 1, 2, 3, 4, 5, 6, 7, 8, or 9.")>
    <InlineData("W-3", "TotalW2=0", "Validation Box C|C", " Box C must be greater than 0.")>
    <InlineData("W-3C", "ContactPerson=", "Validation of ContactPerson", "The contact name is required.")>
    <InlineData("W-3C", "WagesCorrect=41000.00", "Validation Box 1 PREblank|PRE_BOX1", " When Box 1 correcting a value, the corresponding previously reported Box 1 amount must be provided.")>
    Public Sub FormRuleGivesItsKeyAndMessage(form As String, boxes As String, key As String, message As String)
        Dim validatorName = Cases(form)(2).Split(" "c)(0)
        ' The rule is taken from Valid or, where the validator has none, from ValidForm.
        Dim errors = If(Check(validatorName, "Valid", NewForm(form, boxes)), Check(validatorName, "ValidForm", NewForm(form, boxes)))
        ' {Y} in the expected message stands for the software's tax year, for example "12/31/{Y}".
        Assert.Equal(message.Replace("{Y}", CStr(BaseVm.SoftwareTaxYear)), errors(key))
    End Sub

    ''' <summary>A 1095-B with the recipient's SSN and the form screen's placeholder date in Box 3 passes; a recipient in
    ''' Puerto Rico is reported though Part II is blank.</summary>
    <Fact>
    Public Sub Form1095BPlaceholderDobPassesAndTerritoryIsReported()
        ' A Box 3 date of 1/1/1900 next to the recipient's SSN raises no error at all.
        Assert.Empty(Check("Validator1095B", "Valid", NewForm("1095-B", "RecipientDob=1/1/1900")))
        Dim vm = NewForm("1095-B")
        ' Only the recipient's state changes, and PR alone must raise the territory message under
        ' "Valid State|STATE".
        vm.CurrRecipientVm.StateOrProvince = "PR"
        Assert.Equal("ACA Forms cannot be filed with these states: AS, GU, MP, PR and VI.", Check("Validator1095B", "Valid", vm)("Valid State|STATE"))
    End Sub

    ''' <summary>A W-3 for 250 forms or more passes but warns that the IRS wants them filed electronically.</summary>
    <Fact>
    Public Sub W3For250FormsWarnsToEfile()
        ' The warning comes as a message box, which MessageBoxes records, while the returned
        ' errors stay empty. The box must be the only one opened.
        Assert.Empty(Check("W3Validator", "Valid", NewForm("W-3", "TotalW2=250")))
        Assert.Equal({"You have a value of 250 or greater in Box C; the IRS requires that you electronically file."}, _boxes.Texts)
    End Sub

    ''' <summary>A state or date box never set (Nothing) is checked, not met with an exception that aborts the check.</summary>
    <Theory>
    <InlineData("1099-S", "Validation.Validator1099S", "ClosingDate")>
    <InlineData("W-2G", "Validation.ValidatorW2G", "StateName")>
    <InlineData("W-3", "Validation.W3Validator", "StateCode")>
    <InlineData("W-2G", "ValidatorW2G", "StateName")>
    <InlineData("W-2G", "ValidatorW2G", "WagerType")>
    <InlineData("W-3", "W3Validator", "StateCode")>
    <InlineData("W-3C", "ValidatorW3C", "ReturnDate")>
    <InlineData("1099-R", "Validator1099R", "DistributionCode")>
    Public Sub BoxNeverSetIsChecked(form As String, validatorName As String, box As String)
        Dim vm = NewForm(form)
        ' The member gets Nothing unconverted, so the validator meets a box that was never set.
        SetBox(vm, box, Nothing)
        ' A non-null result means Valid was found and ran to its end. An exception inside it would
        ' fail the test through Invoke.
        Assert.NotNull(Check(validatorName, "Valid", vm))
    End Sub

    ''' <summary>Boxes 3 to 7 filled in are reported for a CT-1 payer, not for a 941 payer.</summary>
    <Theory>
    <InlineData("W-3", "Validation.W3Validator", "SsWages=40000.00")>
    <InlineData("W-3C", "Validation.ValidatorW3C", "SSwagesReported=40000.00")>
    Public Sub SocialSecurityBoxesAreReportedForCt1PayerOnly(form As String, validatorName As String, boxes As String)
        ' KindOfPayer is set on the form itself, so the first call has a 941 payer and the second
        ' a CT-1 payer, over the kind set on the shared payer.
        Assert.DoesNotContain("Validation KindEmploye|KindEmploye", Check(validatorName, "Valid", NewForm(form, boxes & ";KindOfPayer=941 (Regular)")).Keys)
        Assert.Contains("Validation KindEmploye|KindEmploye", Check(validatorName, "Valid", NewForm(form, boxes & ";KindOfPayer=Railroad (CT-1)")).Keys)
    End Sub

    ''' <summary>A W-2c employee SSN with a digit more than the dashed 3-2-4 form is reported as invalid.</summary>
    <Theory>
    <InlineData("W2CValidator")>
    <InlineData("Validation.W2CValidator")>
    Public Sub W2cSsnWithAnExtraDigitIsInvalid(validatorName As String)
        Dim vm = NewForm("W-2C")
        ' Ten digits laid out as 3-2-5 instead of the nine in 3-2-4.
        vm.CurrRecipientVm.TaxId = "401-23-45678"
        Assert.Equal("Employee's SSN is invalid.", Check(validatorName, "Valid", vm)("Validation EmployerSSN|CORR_SSN"))
    End Sub

    ''' <summary>Box 19a local tax equal to Box 18a local wages is allowed, as the message says.</summary>
    <Fact>
    Public Sub W2LocalTaxEqualToLocalWagesPasses()
        ' Local wages and local tax are both 500.00, the equal case the key must not be raised
        ' for.
        Dim errors = Check("Validation.W2Validator", "Valid", NewForm("W-2", "LocalityName1=Austin;LocalWages1=500.00;LocalIncome1=500.00"))
        Assert.DoesNotContain("Validation Box 18a and Box 19a|f18a", errors.Keys)
    End Sub

    ''' <summary>1099-S Boxes 2b and 2c that add up to Box 2a in cents are equal to it.</summary>
    <Fact>
    Public Sub Proceeds1099SThatAddUpInCentsPass()
        ' 1000.10 plus 0.20 makes exactly 1000.30, so Boxes 2b and 2c equal Box 2a.
        Dim errors = Check("Validator1099S", "Valid", NewForm("1099-S", "AmtGrossProceeds=1000.30;AmtCashProceeds=1000.10;AmtDigitalProceeds=0.20"))
        Assert.DoesNotContain("Valid not equal proceeds|f2b", errors.Keys)
    End Sub

    ''' <summary>The payer screen's checks: e-mail (top-level domains from the data file), password, direct state filing.</summary>
    <Fact>
    Public Sub PayerChecksEmailPasswordAndDirectStateFiling()
        Dim validator As New FilerAndRecipientValidator()
        Assert.Empty(validator.EmailValid("pat.lee@acme.com"))
        ' Direct state filing for Oregon is allowed for the 1099-NEC and refused for the 1099-INT.
        Assert.True(validator.StateFilingDirectNEC("OR"))
        Assert.False(validator.StateFilingDirectINT("OR"))
        Assert.Equal("The email is not valid.", validator.EmailValid("pat.lee@acme.notadomain")("Validation_Email"))
        ' "secret" is refused under Validation_Password and "Secret#2026" passes. Each password
        ' check uses a new validator.
        Assert.Contains("Validation_Password", New FilerAndRecipientValidator().PasswordValid("secret"))
        Assert.Empty(New FilerAndRecipientValidator().PasswordValid("Secret#2026"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Answering boxes stops first, then the copy of the data file is removed.
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
