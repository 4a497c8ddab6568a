Imports System.Reflection
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>Forms imported for a payer from the program's Excel templates; the rows that fail are kept as import errors, listed and cleared.</summary>
Public Class ExcelImportTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh data file for each test, since xUnit builds a new instance for each one; Imported
    ''' and the ErrorExcel checks query it.
    ''' </summary>
    Private ReadOnly _data As New DataFile()
    ''' <summary>
    ''' Collects message-box texts; tests assert it empty after the import steps, so a dialog from
    ''' any step fails them.
    ''' </summary>
    Private ReadOnly _boxes As New MessageBoxes()

    ' Three recipients in the columns every template shares (under either of their names); the third has no address, which the validators refuse.
    Private Shared ReadOnly Shared3 As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase) From {
        {"rfin TIN SSN CORR_SSN BOX9_SSN", {"123-45-6781", "123-45-6782", "123-45-6783"}}, {"rname1 FIRSTNAME FIRST~NAME", {"Ann", "Ben", "Cal"}},
        {"LastName LASTNAME LAST~NAME", {"Lee", "Lee", "Lee"}}, {"raddress1 ADDRESS1 ADDRESS", {"1 Elm St", "2 Elm St", ""}},
        {"rcity CITY", {"Austin", "Austin", "Austin"}}, {"rstate STATE", {"TX", "TX", "TX"}},
        {"rzip ZIP", {"78701", "78701", "78701"}}, {"CountryCode", {"US", "US", "US"}}}

    ''' <summary>
    ''' The month suffixes as the templates spell them (JUNE, JULY, SEPT), substituted for "@" in
    ''' column names.
    ''' </summary>
    Private Shared ReadOnly Months As String() = {"JAN", "FEB", "MAR", "APR", "MAY", "JUNE", "JULY", "AUG", "SEPT", "OCT", "NOV", "DEC"}

    ''' <summary>The rows as a table: the shared columns, then values ("col=value;...") given to every row, other columns empty; "~" in a name is a space.</summary>
    Private Shared Function Sample(columns As String(), values As String) As DataTable
        Dim table As New DataTable()
        ' "^" stands for the covered-individual lines 18 to 30 (1095-B and C), "@" for the twelve months.
        For Each name In columns.SelectMany(Function(c) If(c.Contains("^"), Enumerable.Range(18, 13).Select(Function(n) c.Replace("^", n.ToString())), {c})).
                SelectMany(Function(c) If(c.Contains("@"), Months.Select(Function(m) c.Replace("@", m)), {c}))
            ' Names are expanded for "^" first, then for "@". "PART3_^_@" gives 13 × 12 = 156
            ' columns, PART3_18_JAN to PART3_30_DEC, and "CODE_14_@" gives 12. A name produced
            ' twice would make Columns.Add throw.
            table.Columns.Add(name.Replace("~", " "))
        Next
        ' Keys compare without case, so "BOX1=..." fills a column named "box1". A key given twice
        ' throws, and any text after a second "=" in a value is dropped.
        Dim given = values.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(v) v.Split("="c)(0), Function(v) v.Split("="c)(1), StringComparer.OrdinalIgnoreCase)
        ' Always makes three rows, one for each entry of each shared column's array.
        For i = 0 To 2
            Dim row = table.NewRow()
            For Each name In table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)
                ' Turns the column name back into its "~" form to match the aliases.
                ' FirstOrDefault on a dictionary yields an empty pair whose Value is Nothing when
                ' no alias matches.
                Dim common = Shared3.FirstOrDefault(Function(c) c.Key.Split(" "c).Contains(name.Replace(" ", "~"), StringComparer.OrdinalIgnoreCase))
                ' A shared column takes its row's value: "rfin" in row 3 gets the third TIN. Any
                ' other column gets the given value in all three rows, or "".
                row(name) = If(common.Value IsNot Nothing, common.Value(i), If(given.ContainsKey(name), given(name), ""))
            Next
            table.Rows.Add(row)
        Next
        Return table
    End Function

    ''' <summary>A workbook in the templates' shape: title, a sheet whose row 1 names the columns, instruction rows, then the rows.</summary>
    Private Function Workbook(title As String, sheet As String, instructionRows As Integer, table As DataTable) As String
        ' Uses a new name per call, so two workbooks made in one test never collide.
        Dim file = Path.Combine(_data.Folder, Guid.NewGuid().ToString("N") & ".xlsx")
        ' Disposing the document at End Using writes the package to the file.
        Using doc = SpreadsheetDocument.Create(file, DocumentFormat.OpenXml.SpreadsheetDocumentType.Workbook)
            ' The imports check this title against the tax year; passing Nothing leaves the
            ' workbook with no title.
            doc.PackageProperties.Title = title
            Dim book = doc.AddWorkbookPart()
            book.Workbook = New Workbook(New Sheets())
            Dim part = book.AddNewPart(Of WorksheetPart)()
            Dim data As New SheetData()
            ' Row 1 holds the column names.
            Dim lines As New List(Of IEnumerable(Of String)) From {table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)}
            ' Rows 2 to instructionRows hold "Instructions", so data starts on row instructionRows
            ' + 1. A value of 9 gives rows 2 to 9 and data from row 10; 1 adds none, and 0 makes
            ' Range throw.
            lines.AddRange(Enumerable.Range(2, instructionRows - 1).Select(Function(n) {"Instructions"}))
            ' Every value is written as its string form.
            lines.AddRange(table.Rows.Cast(Of DataRow).Select(Function(r) r.ItemArray.Select(Function(v) v.ToString())))
            For Each line In lines
                ' Each cell is typed as a string, so amounts and dates reach the import as text.
                data.AppendChild(New Row(line.Select(Function(v) New Cell With {.DataType = CellValues.String, .CellValue = New CellValue(v)})))
            Next
            part.Worksheet = New Worksheet(data)
            ' Adds the only sheet, named as the import expects (such as "1099C") and linked to the
            ' worksheet part by its relationship id.
            book.Workbook.Sheets.AppendChild(New Sheet With {.Id = book.GetIdOfPart(part), .SheetId = 1, .Name = sheet})
        End Using
        Return file
    End Function

    ''' <summary>A payer with a recipient on file already, so the ids of the imported recipients differ from the import's row markers.</summary>
    Private Shared Function PayerWithRecipient(host As MdiHostVm) As FilerVm
        ' Loads the settings that the payer and recipient saves rely on.
        host.GetApplicationSettings()
        Dim payer = LaunchTests.AddPayer(host, "Acme Supply", "12-3456780")
        ' The recipient on file takes a TIN just below the three sample rows and shares their last
        ' name, so it is neither of them.
        Assert.Empty(New RecipientVm(host, payer, 0) With {.TaxId = "123-45-6780", .PersonNameFirst = "Zed", .PersonNameLast = "Lee", .AddressLine1 = "9 Oak Ave",
            .City = "Dallas", .StateOrProvince = "TX", .PostalCode = "75201", .CountryCode = "US"}.Update())
        Return payer
    End Function

    Private Function Imported(formTable As String, filerId As Integer) As String()
        ' Orders rows by the form's id, so a recipient with two forms appears twice and the order
        ' shows which import added which.
        Return _data.Query("select be.PersNameFirst from " & formTable & " f join Recipient r on r.Id = f.RecipientId join BusinessEntity be on be.Id = r.RecipientEntityId where r.FilerId = " & filerId & " order by f.Id").
            Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray()
    End Function

    ''' <summary>
    ''' Each case gives the import type, its sheet name, its number of instruction rows, its form
    ''' table, the values for every row and its column list. The two 1099-C cases differ only in
    ''' whether f1_date is given as text or as a number.
    ''' </summary>
    <Theory>
    <InlineData(GetType(ExcelImport1095Cvm), "1095C", 9, "IrsFormData1095C", "CODE_14_ALL=1E;AMT_15_ALL=100.00;MONTH_START=01", "rfin rname1 MiddleName LastName raddress1 raddress2 rcity rstate rzip rphone CURRENT_AGE MONTH_START PART3_COVERAGE CODE_14_ALL CODE_14_@ AMT_15_ALL AMT_15_@ CODE_16_ALL CODE_16_@ ZIPCODE_17_ALL ZIPCODE_17_@ PART3_^A_a PART3_^A_b PART3_^A_c PART3_^B PART3_^C PART3_^D PART3_^_@")>
    <InlineData(GetType(ExcelImport1098EVm), "1098E", 2, "IrsFormData1098E", "BOX1=100.00", "rfin rname1 MiddleName LastName Suffix raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO BOX1 BOX2")>
    <InlineData(GetType(ExcelImport1098TVm), "1098T", 9, "IrsFormData1098T", "f1=100.00", "rfin rname1 MiddleName LastName Suffix raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno RFINcert f1 f4 f5 f6 f7_bit f8_bit f9_bit f10")>
    <InlineData(GetType(ExcelImport1099CVm), "1099C", 9, "IrsFormData1099C", "f1_date=03/01/2026;f2=100.00;f4a=Card debt;f6=A", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2 f3 f4a f4b f5_bit f6 f7")>
    <InlineData(GetType(ExcelImport1099CVm), "1099C", 9, "IrsFormData1099C", "f1_date=46082.5;f2=100.00;f4a=Card debt;f6=A", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2 f3 f4a f4b f5_bit f6 f7")>
    <InlineData(GetType(ExcelImport1099CapVm), "1099CAP", 2, "IrsFormData1099Cap", "BOX1=03/01/2026;BOX2=1000.00;BOX3=10;BOX4=A", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_1 BOX5_2")>
    <InlineData(GetType(ExcelImport1099GVm), "1099G", 2, "IrsFormData1099G", "BOX1=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO TIN_2 BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX9 BOX10 BOX11A_1 BOX11A_2 BOX11B_1 BOX11B_2 BOX12_1 BOX12_2 BOXD2S_1 BOXD2S_2")>
    <InlineData(GetType(ExcelImport1099LtcVm), "1099LTC", 2, "IrsFormData1099Ltc", "BOX1=100.00;INSURED_TIN=123-45-6784;INSURED_NAME=Pat Lee;INSURED_ADDRESS=1 Oak St;INSURED_CITY=Austin;INSURED_PROVINCE=TX;INSURED_POSTAL=78701;INSURED_COUNTRYCODE=US", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3_PERDIEM BOX3_REIMBURSED BOX4 BOX5_CHRONICALLY BOX5_TERMINALLY DATE_CERTIFIED INSURED_NAME INSURED_TIN INSURED_ADDRESS INSURED_CITY INSURED_PROVINCE INSURED_POSTAL INSURED_COUNTRYCODE")>
    <InlineData(GetType(ExcelImport1099MiscVm), "1099MISC", 9, "IrsFormData1099Misc", "f1=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1 f2 f3 f4 f5 f6 f7_bit f8 f9 f10 f11 f12 f13a f13b_1 f13b_2 f14 f15 f16a f16b f17a f17aNum f17a_bit f17b f17bNum f17b_bit f18a f18b")>
    <InlineData(GetType(ExcelImport1099NecVm), "1099NEC", 9, "IrsFormData1099Nec", "f1a=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice f1a f1b f1c_1 f1c_2 f1d f2_bit f3 f4 f5a f5b f6a f6aNum f6a_bit f6b f6bNum f6b_bit f7a f7b")>
    <InlineData(GetType(ExcelImport1099OidVm), "1099OID", 2, "IrsFormData1099Oid", "BOX1=100.00;BOX7_1=City bond", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO TIN_2 FATCA BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7_1 BOX7_2 BOX8 BOX9 BOX10 BOX11 BOX12_1 BOX12_2 BOX13_1 BOX13_2 BOX14_1 BOX14_2")>
    <InlineData(GetType(ExcelImport1099PatrVm), "1099PATR", 2, "IrsFormData1099Patr", "BOX1=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO TIN_2 BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX9 BOX10 BOX11 BOX12 BOX12_Notes BOX13")>
    <InlineData(GetType(ExcelImport1099Rvm), "1099R", 9, "IrsFormData1099R", "f1=100.00;f2a=100.00;f7a=7", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno rfatca rpaymentdate f1 f2a f2b1_bit f2b2_bit f3 f4 f5 f6 f7a f7b_bit f7c_bit f7d f8a f8b f9a f9b f10 f11 f14a f14b f15a f15aNum f15a_bit f15b f15bNum f15b_bit f16a f16b f17a f17b f18a f18b f19a f19b")>
    <InlineData(GetType(ExcelImport1099Svm), "1099S", 9, "IrsFormData1099S", "f1_date=03/01/2026;f2a=100000.00;f2b=100000.00;f3_Line1=1 Oak St", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2a f2b f2c f3_Line1 f3_Line2 f3_Line3 f4 f6_bit f7_bit f8a f8b f8c f8d_date")>
    <InlineData(GetType(ExcelImport3921Vm), "3921", 2, "IrsFormData3921", "BOX1=01/15/2026;BOX2=02/15/2026;BOX3=10.00;BOX4=12.00;BOX5=10", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5 BOX6_1 BOX6_2 BOX6_3 BOX6_4")>
    <InlineData(GetType(ExcelImport3922Vm), "3922", 2, "IrsFormData3922", "BOX1=01/15/2026;BOX2=02/15/2026;BOX3=10.00;BOX4=12.00;BOX5=9.00;BOX6=10;BOX7=03/01/2026", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8")>
    <InlineData(GetType(ExcelImport5498EsaVm), "5498ESA", 2, "IrsFormData5498Esa", "BOX1=100.00", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2")>
    <InlineData(GetType(ExcelImport5498Vm), "5498", 2, "IrsFormData5498", "BOX1=100.00;BOX5=1000.00;BOX7_IRA=TRUE", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7_IRA BOX7_SEP BOX7_SIMPLE BOX7_ROTH_IRA BOX8 BOX9 BOX10 BOX11 BOX12A BOX12B BOX13A BOX13B BOX13C BOX14A BOX14B BOX15A BOX15B")>
    Public Sub ImportsAWorkbookAndKeepsTheBadRowAsAnError(importType As Type, sheet As String, instructionRows As Integer, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' The temp folder must exist before the import runs.
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ' The workbook is titled with this tax year, so it passes the title check.
        Dim file = Workbook("Import template " & BaseVm.SoftwareTaxYear, sheet, instructionRows, Sample(columns.Split(" "c), values))
        Dim import = CType(Activator.CreateInstance(importType, payer), BaseExcelImport)
        ' The null-conditional skips the set for import types that have no CurrMdiHostVm property.
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing

        ' An empty answer means the workbook was read into table.
        Assert.Equal("", import.GetExcelData(file, 3, table))
        ' The steps follow the import screen's order. Each works on the table and on state the
        ' previous step left in the import, so the order must stay.
        import.ValidateExcelData(table)
        import.GetImportErrorData(errors)
        import.DeleteExcelErrorData(table)
        import.SaveToErrorExcel(table)
        import.Modify(table)
        import.Update(table)
        import.PrepareData()
        import.UpdateTaxForm(table)

        Assert.Empty(_boxes.Texts)
        ' Only the first two rows got forms; the third row, with no address, did not.
        Assert.Equal({"Ann", "Ben"}, Imported(formTable, payer.Id))
        ' Single: the third row is the only error.
        Dim message = errors.Rows.Cast(Of DataRow).Single()("Error").ToString()
        Assert.Contains("Address is required.", message)
        Dim review As New ExcelErrorVm(host)
        ' The error review lists the payer under its name once trimmed.
        Assert.Equal("Acme Supply", review.GetFilerAndErrCount().Rows(0)("FilerAndErrCount").ToString().Trim())
        ' The form type listed is the sheet name.
        Assert.Equal(sheet, review.GetFormTypes(payer.Id).Rows(0)(0))
        Dim listed = review.GetErrorList(payer.Id, sheet).Rows.Cast(Of DataRow).Single()
        ' The listed error keeps the third row's TIN as typed, along with its names.
        Assert.Equal({"123-45-6783", "Cal", "Lee"}, {listed("SSN"), listed("FirstName"), listed("LastName")})
        ' The text stored in ErrorExcel is the same message GetImportErrorData returned.
        Assert.Equal(message, CStr(_data.Query("select ValidationError from ErrorExcel").Rows(0)(0)))
        review.DeleteErrors(payer.Id, sheet)
        ' DeleteErrors clears that payer's errors for this form type.
        Assert.Equal(0, review.GetErrorList(payer.Id, sheet).Rows.Count)
        import.DeleteData()
        ' DeleteData removes the forms this import saved.
        Assert.Empty(Imported(formTable, payer.Id))

        ' The same rows, titled with the year before; a new import instance refuses them with the
        ' template message.
        Dim lastYear = Workbook("Import template " & (BaseVm.SoftwareTaxYear - 1), sheet, instructionRows, Sample(columns.Split(" "c), values))
        Assert.Contains("template and try again.", CType(Activator.CreateInstance(importType, payer), BaseExcelImport).GetExcelData(lastYear, 3, table))
    End Sub

    ''' <summary>The cases of the theory named for the given import types, to run them through more steps.</summary>
    Private Shared Function CasesOf(theory As String, ParamArray types As Type()) As IEnumerable(Of Object())
        ' Reads the theory's InlineData attributes by reflection. GetData(Nothing) yields each
        ' case as an object array, which is kept when its first item is one of the types. A
        ' misspelled theory name makes GetMethod return Nothing and the class fail to initialize.
        Return GetType(ExcelImportTests).GetMethod(theory).GetCustomAttributes(Of InlineDataAttribute)().SelectMany(Function(a) a.GetData(Nothing)).Where(Function(c) types.Contains(CType(c(0), Type))).ToList()
    End Function

    ''' <summary>
    ''' These cases keep the first theory's six-item shape: type, sheet, instruction rows, form
    ''' table, values and columns. Tests read them as c(0) to c(5).
    ''' </summary>
    Public Shared ReadOnly Property CurrentImports As IEnumerable(Of Object()) = CasesOf(NameOf(ImportsAWorkbookAndKeepsTheBadRowAsAnError), GetType(ExcelImport1095Cvm),
        GetType(ExcelImport1098EVm), GetType(ExcelImport1098TVm), GetType(ExcelImport3921Vm), GetType(ExcelImport3922Vm), GetType(ExcelImport5498EsaVm), GetType(ExcelImport5498Vm))
    ''' <summary>
    ''' These keep the four-item shape of OlderImportsSaveTheRowsOfATable: type, form table, values
    ''' and columns.
    ''' </summary>
    Public Shared ReadOnly Property OlderImports As IEnumerable(Of Object()) = CasesOf(NameOf(OlderImportsSaveTheRowsOfATable), GetType(ExcelImport1095BVM), GetType(ExcelImport5498SaVM), GetType(ExcelImport1099Qvm))

    ''' <summary>Runs an older import's steps, as ImportRows does, on rows whose first is the payer's recipient on file (Zed); returns the error rows.</summary>
    Private Shared Function ImportZedFirst(import As _BaseExcelImport, host As MdiHostVm, values As String, columns As String) As DataTable
        Dim rows = Sample(columns.Split(" "c), values)
        ' Column 0 is the TIN and column 1 the first name in every older template listed, so row 1
        ' becomes the recipient PayerWithRecipient put on file. The shared last name already
        ' matches.
        rows.Rows(0)(0) = "123-45-6780"
        rows.Rows(0)(1) = "Zed"
        import.GetType().GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' Sets the protected rows field directly, then runs the private builders of the import's
        ' field and error tables, because no workbook is read here.
        GetType(_BaseExcelImport).GetField("DtImportedExcel", flags).SetValue(import, rows)
        GetType(_BaseExcelImport).GetMethod("CreateImportDataTableFields", flags).Invoke(import, Nothing)
        GetType(_BaseExcelImport).GetMethod("CreateImportDataErrors", flags).Invoke(import, Nothing)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        ' There is no SaveToErrorExcel in this run, unlike ImportRows, so nothing is written to
        ' ErrorExcel.
        import.ValidateExcelData(table)
        import.GetImportErrorData(errors)
        import.DeleteExcelErrorData(table)
        import.Modify(table)
        import.Update(table)
        import.PrepareData()
        import.UpdateTaxForm(table)
        ' The error rows of this run alone; callers count them to see what a second run on the
        ' same instance refused.
        Return errors
    End Function

    ''' <summary>An older import's row whose recipient PrepareData does not find (his number on file is the plain "TIN first last" key) gets no form, not one under the recipient whose id is the row's "2".</summary>
    <Theory, MemberData(NameOf(OlderImports))>
    Public Sub OlderImportSavesNoFormUnderTheRowStatus(importType As Type, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' Gives every recipient's number the plain "TIN first last" text of the recipient on file.
        _data.Query("update Recipient set FilerRecipientNumber = '123-45-6780 Zed Lee'")
        ImportZedFirst(CType(Activator.CreateInstance(importType, payer), _BaseExcelImport), host, values, columns)

        ' Only the second row's recipient gets a form: the on-file recipient's row gets none, and
        ' the third row fails validation.
        Assert.Equal({"Ben"}, Imported(formTable, payer.Id))
    End Sub

    ''' <summary>
    ''' A date cell holding a serial past the last date stops the validation at its row: no form goes under a recipient whose id is a row's
    ''' status, and the rows the validation did not reach are kept as errors, not imported unchecked.
    ''' </summary>
    <Theory>
    <InlineData(GetType(ExcelImport3921Vm), "BOX1")>
    <InlineData(GetType(ExcelImport3922Vm), "BOX1")>
    <InlineData(GetType(ExcelImport5498Vm), "BOX12A")>
    Public Sub AValidationStoppedAtARowImportsNoUncheckedRow(importType As Type, dateBox As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ' Takes the case of the first theory for this type, read by index below.
        Dim c = CurrentImports.Single(Function(x) x(0) Is importType)
        Dim rows = Sample(CStr(c(5)).Split(" "c), CStr(c(4)))
        ' Only the second row's date cell gets the serial; the first row stays valid.
        rows.Rows(1)(dateBox) = "9999999"
        ImportWorkbook(importType, host, payer, CStr(c(1)), CInt(c(2)), rows)

        ' Any form saved belongs to the first row; Except also passes when none is saved.
        Assert.Empty(Imported(CStr(c(3)), payer.Id).Except({"Ann"}))
        ' Neither the second nor the third row's recipient was created.
        Assert.Equal(0L, _data.Query("select count(*) from BusinessEntity where PersNameFirst in ('Ben', 'Cal')").Rows(0)(0))
    End Sub

    ''' <summary>The same workbook imported twice on one view model lists its bad row once, not again with the first import's.</summary>
    <Theory, MemberData(NameOf(CurrentImports))>
    Public Sub ASecondImportOnOneViewModelListsOnlyItsOwnErrors(importType As Type, sheet As String, instructionRows As Integer, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ' One import instance serves both runs, so error rows kept from the first run would show
        ' in the second.
        Dim import = CType(Activator.CreateInstance(importType, payer), BaseExcelImport)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        For Each run In {1, 2}
            ' Each run writes a fresh workbook of the same rows.
            Assert.Equal("", import.GetExcelData(Workbook("Import template " & BaseVm.SoftwareTaxYear, sheet, instructionRows, Sample(columns.Split(" "c), values)), 3, table))
            import.ValidateExcelData(table)
            import.GetImportErrorData(errors)
        Next

        ' After two runs the errors table holds the third row once.
        Assert.Single(errors.Rows)
    End Sub

    ''' <summary>
    ''' An older import finds the recipient on file by the key PrepareData reads, so his row's form is his. The sheet imported again on the same view model is
    ''' refused for both recipients as on record, each checked by his own id, and lists only its own error rows.
    ''' </summary>
    <Theory, MemberData(NameOf(OlderImports))>
    Public Sub OlderImportSavesTheFormOfTheRecipientOnFileOnce(importType As Type, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' The same instance runs twice below.
        Dim import = CType(Activator.CreateInstance(importType, payer), _BaseExcelImport)
        ' The first run keeps only the row with no address as an error.
        Assert.Single(ImportZedFirst(import, host, values, columns).Rows)
        ' The second run refuses both valid rows as already on record, plus the row with no
        ' address: 3 errors.
        Assert.Equal(3, ImportZedFirst(import, host, values, columns).Rows.Count)

        Assert.Empty(_boxes.Texts)
        ' These are the forms of the first run only: the recipient on file, then the second row's
        ' recipient.
        Assert.Equal({"Zed", "Ben"}, Imported(formTable, payer.Id))
    End Sub

    ''' <summary>An amount of 16 characters that validation passes is saved whole, not cut to its first 13 or 14.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1098EVm), "BOX1", "AmtLoanInterest")>
    <InlineData(GetType(ExcelImport1098TVm), "f1", "AmtTuition")>
    Public Sub SavesAnAmountOf16CharactersWhole(importType As Type, box As String, field As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim c = CurrentImports.Single(Function(x) x(0) Is importType)
        ' "1,234,567,890.55" is 16 characters with its separators; it goes into the first box of
        ' every row.
        ImportWorkbook(importType, host, payer, CStr(c(1)), CInt(c(2)), Sample(CStr(c(5)).Split(" "c), box & "=1,234,567,890.55"))

        ' Both valid rows save 1234567890.55; the third row fails validation.
        Assert.Equal({1234567890.55, 1234567890.55}, _data.Query("select " & field & " from " & CStr(c(3))).Rows.Cast(Of DataRow).Select(Function(r) CDbl(r(0))).ToArray())
    End Sub

    ''' <summary>A workbook whose first row is a recipient on file (id 2, so not the "1" of a new row): Modify handles that row, and Update must still give each later row its own recipient.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport3922Vm), "3922", "IrsFormData3922", "BOX1=01/15/2026;BOX2=02/15/2026;BOX3=10.00;BOX4=12.00;BOX5=9.00;BOX6=10;BOX7=03/01/2026", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8")>
    <InlineData(GetType(ExcelImport5498EsaVm), "5498ESA", "IrsFormData5498Esa", "BOX1=100.00", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2")>
    Public Sub ImportsTheRecipientOnFileFirstAndTheNewOnesUnderTheirOwnIds(importType As Type, sheet As String, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' Adds a second recipient on file. On a fresh data file it takes id 2, after the recipient
        ' PayerWithRecipient added.
        Assert.Empty(New RecipientVm(host, payer, 0) With {.TaxId = "123-45-6784", .PersonNameFirst = "Yan", .PersonNameLast = "Lee", .AddressLine1 = "8 Oak Ave",
            .City = "Dallas", .StateOrProvince = "TX", .PostalCode = "75201", .CountryCode = "US"}.Update())
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim rows = Sample(columns.Split(" "c), values)
        ' Row 1 now carries that recipient's TIN and first name.
        rows.Rows(0)("TIN") = "123-45-6784"
        rows.Rows(0)("FIRSTNAME") = "Yan"
        ' These templates have two instruction rows, so data starts on row 3.
        ImportWorkbook(importType, host, payer, sheet, 2, rows)

        Assert.Empty(_boxes.Texts)
        ' Row 1's form goes to that recipient and row 2's to its own new recipient; row 3 is an
        ' error.
        Assert.Equal({"Yan", "Ben"}, Imported(formTable, payer.Id))
    End Sub

    ''' <summary>Importing the same 1095-C rows again finds their recipients, though a name was typed with a trailing space.</summary>
    <Fact>
    Public Sub ImportingA1095CWorkbookAgainAddsNoRecipient()
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim rows = Sample(("rfin rname1 MiddleName LastName raddress1 raddress2 rcity rstate rzip rphone CURRENT_AGE MONTH_START PART3_COVERAGE CODE_14_ALL CODE_14_@ AMT_15_ALL AMT_15_@ " &
            "CODE_16_ALL CODE_16_@ ZIPCODE_17_ALL ZIPCODE_17_@ PART3_^A_a PART3_^A_b PART3_^A_c PART3_^B PART3_^C PART3_^D PART3_^_@").Split(" "c), "CODE_14_ALL=1E;AMT_15_ALL=100.00;MONTH_START=01")
        ' Only the first row's name gets the trailing space.
        rows.Rows(0)("rname1") = "Ann "
        For Each run In {1, 2}
            ' The same table is written to a new workbook in each run, on a new import instance.
            ImportWorkbook(GetType(ExcelImport1095Cvm), host, payer, "1095C", 9, rows)
        Next

        Assert.Empty(_boxes.Texts)
        ' The recipient on file and the two imported, with none added by the second run.
        Assert.Equal(3L, _data.Query("select count(*) from Recipient where FilerId = " & payer.Id).Rows(0)(0))
        ' Each run files a form for both valid rows, in row order.
        Assert.Equal({"Ann", "Ben", "Ann", "Ben"}, Imported("IrsFormData1095C", payer.Id))
    End Sub

    ''' <summary>The sheet imported again after an import that saved only its first recipient: the new recipient's form goes to that recipient.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099OidVm), "1099OID", "IrsFormData1099Oid", "BOX1=100.00;BOX7_1=City bond", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO TIN_2 FATCA BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7_1 BOX7_2 BOX8 BOX9 BOX10 BOX11 BOX12_1 BOX12_2 BOX13_1 BOX13_2 BOX14_1 BOX14_2")>
    <InlineData(GetType(ExcelImport1099LtcVm), "1099LTC", "IrsFormData1099Ltc", "BOX1=100.00;INSURED_TIN=123-45-6784;INSURED_NAME=Pat Lee;INSURED_ADDRESS=1 Oak St;INSURED_CITY=Austin;INSURED_PROVINCE=TX;INSURED_POSTAL=78701;INSURED_COUNTRYCODE=US", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3_PERDIEM BOX3_REIMBURSED BOX4 BOX5_CHRONICALLY BOX5_TERMINALLY DATE_CERTIFIED INSURED_NAME INSURED_TIN INSURED_ADDRESS INSURED_CITY INSURED_PROVINCE INSURED_POSTAL INSURED_COUNTRYCODE")>
    Public Sub ASecondImportSavesTheNewRecipientsForm(importType As Type, sheet As String, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim first = Sample(columns.Split(" "c), values)
        ' The first import gets only the first and third rows, so only the first row's recipient
        ' is saved.
        first.Rows.RemoveAt(1)
        For Each rows In {first, Sample(columns.Split(" "c), values)}
            ' Each import uses its own instance and workbook.
            ImportWorkbook(importType, host, payer, sheet, 2, rows)
        Next

        Assert.Empty(_boxes.Texts)
        ' The first row's recipient gets a form in each run, and the second row's recipient only
        ' in the second run.
        Assert.Equal({"Ann", "Ann", "Ben"}, Imported(formTable, payer.Id))
    End Sub

    ''' <summary>
    ''' The older imports read the workbook through the ACE OLE DB provider, which Mono lacks: their later steps run on a table holding the rows.
    ''' A workbook titled with this tax year passes their title check; one titled with another year is refused.
    ''' </summary>
    <Theory>
    <InlineData(GetType(ExcelImport1095BVM), "IrsFormData1095B", "POSTALCODE=78701;POLICY_ORIGIN=B;PART4_23A_a=Kim;PART4_23A_c=Lee;PART4_23C=01/02/2010;PART4_23D=TRUE", "SSN FIRST~NAME MI LAST~NAME SUFFIX DOB ADDRESS CITY STATE POSTALCODE PHONE POLICY_ORIGIN EMPLOYERNAME EMPLOYER_EIN EMPLOYER_ADDR EMPLOYER_CITY EMPLOYER_STATE EMPLOYER_POSTAL " &
        "PART4_^A_a PART4_^A_b PART4_^A_c PART4_^A_d PART4_^B PART4_^C PART4_^D PART4_^_@")>
    <InlineData(GetType(ExcelImport1098Vm), "IrsFormData1098", "f1=100.00;f2=50000.00;f3=01/15/2015;f7_bit=TRUE", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1 f2 f3 f4 f5 f6 f7_bit f8_address_1 f8_address_2 f8_address_3 f9_1 f9_2 f9_3 f9_4 f10 f11a f11b")>
    <InlineData(GetType(ExcelImport1099Avm), "IrsFormData1099A", "BOX1=03/01/2026;BOX2=1000.00;BOX4=1000.00;BOX6_1=House", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX4 BOX5 BOX6_1 BOX6_2 BOX6_3")>
    <InlineData(GetType(ExcelImport1099bVm), "IrsFormData1099B", "f1a=10 sh XYZ;f1b_date=01/02/2025;f1c_date=03/01/2026;f1d=1000.00;f1e=800.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca cusip f1a f1b_date f1c_date f1d f1e f1f f1g f2a_bit f2b_bit f2c_bit f3_bit f4 f5_bit f6a_bit f6b_bit f7_bit f8 f8949 f9 f10 f11 f12_bit f13 f14a f14b f15a f15b f16a f16b")>
    <InlineData(GetType(ExcelImport1099DivVm), "IrsFormData1099Div", "f1a=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1a f1b f2a f2b f2c f2d f3 f4 f5 f6 f7 f8 f9 f10 f11 f12a f12b f13a f13b f14a f14b")>
    <InlineData(GetType(ExcelImport1099IntVm), "IrsFormData1099Int", "f1=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca prtn f1 f2 f3 f4 f5 f6 f7 f8 f9 f10 f11 f12 f13 f14 f15a f15b f16a f16b f17a f17b")>
    <InlineData(GetType(ExcelImport1099Qvm), "IrsFormData1099Q", "BOX1=100.00;BOX2=10.00;BOX3=90.00", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_PRIVATE BOX5_STATE BOX5_COVERDELL BOX6 DISTRIBUTION_CODE FMV")>
    <InlineData(GetType(ExcelImport5498SaVM), "IrsFormData5498Sa", "BOX1=100.00;BOX5=1000.00;HSA=TRUE", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5 HSA Archer_MSA MA_MSA")>
    <InlineData(GetType(ExcelImport1099SaVM), "IrsFormData1099Sa", "BOX1=100.00;BOX3=1", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 Archer_MSA MA_MSA H#S#A#")>
    <InlineData(GetType(ExcelImportW2Gvm), "IrsFormDataW2G", "BOX1=1000.00;BOX3=1", "BOX9_SSN FIRSTNAME MIDNAME LASTNAME ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX10 BOX11 BOX12 BOX14 BOX15 BOX16 BOX17 BOX18 STATE_ID STATE_NAME")>
    <InlineData(GetType(ExcelImportw2cvm), "IrsFormDataW2C", "CORR_BOX1=1000.00;PRE_BOX1=900.00", "CORR_SSN INCORR_SSN FIRSTNAME MI LASTNAME INCORR_NAME CORR_NAME ADDRESS1 ADDRESS2 CITY STATE ZIP PROVINCE POSTALCODE " &
        "PRE_BOX1 CORR_BOX1 PRE_BOX2 CORR_BOX2 PRE_BOX3 CORR_BOX3 PRE_BOX4 CORR_BOX4 PRE_BOX5 CORR_BOX5 PRE_BOX6 CORR_BOX6 PRE_BOX7 CORR_BOX7 PRE_BOX8 CORR_BOX8 PRE_BOX10 CORR_BOX10 PRE_BOX11 CORR_BOX11 " &
        "PRE_CODE12A CORR_CODE12A PRE_AMT12A CORR_AMT12A PRE_CODE12B CORR_CODE12B PRE_AMT12B CORR_AMT12B PRE_CODE12C CORR_CODE12C PRE_AMT12C CORR_AMT12C PRE_CODE12D CORR_CODE12D PRE_AMT12D CORR_AMT12D " &
        "PRE_STAT_EMP CORR_STAT_EMP PRE_RET_PLAN CORR_RET_PLAN PRE_SICKPAY CORR_SICKPAY PRE_BOX14_1 CORR_BOX14_1 PRE_BOX14_2 CORR_BOX14_2 PRE_BOX14_3 CORR_BOX14_3 " &
        "PRE_STATE1 CORR_STATE1 PRE_ST_ID1 CORR_ST_ID1 PRE_ST_WAGE1 CORR_ST_WAGE1 PRE_ST_TAX1 CORR_ST_TAX1 PRE_LC_WAGE1 CORR_LC_WAGE1 PRE_LC_TAX1 CORR_LC_TAX1 PRE_LC_NAME1 CORR_LC_NAME1 " &
        "PRE_STATE2 CORR_STATE2 PRE_ST_ID2 CORR_ST_ID2 PRE_ST_WAGE2 CORR_ST_WAGE2 PRE_ST_TAX2 CORR_ST_TAX2 PRE_LC_WAGE2 CORR_LC_WAGE2 PRE_LC_TAX2 CORR_LC_TAX2 PRE_LC_NAME2 CORR_LC_NAME2")>
    Public Sub OlderImportsSaveTheRowsOfATable(importType As Type, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Dim import = CType(Activator.CreateInstance(importType, payer), _BaseExcelImport)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' Same reflection set-up as ImportZedFirst, on the unchanged sample rows.
        GetType(_BaseExcelImport).GetField("DtImportedExcel", flags).SetValue(import, Sample(columns.Split(" "c), values))
        GetType(_BaseExcelImport).GetMethod("CreateImportDataTableFields", flags).Invoke(import, Nothing)
        GetType(_BaseExcelImport).GetMethod("CreateImportDataErrors", flags).Invoke(import, Nothing)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing

        import.ValidateExcelData(table)
        import.GetImportErrorData(errors)
        import.DeleteExcelErrorData(table)
        ' This test also stores the error rows in ErrorExcel.
        import.SaveToErrorExcel(table)
        import.Modify(table)
        import.Update(table)
        import.PrepareData()
        import.UpdateTaxForm(table)

        Assert.Empty(_boxes.Texts)
        ' Both valid rows got forms under their own new recipients.
        Assert.Equal({"Ann", "Ben"}, Imported(formTable, payer.Id))
        ' The single error is the third row's missing address.
        Assert.Contains("Address is required.", errors.Rows.Cast(Of DataRow).Single()("Error").ToString())

        ' Mono's OleDbConnection throws, and its finalizer then ends the run, so the read is stopped just before ACE: past the title
        ' check the import adds its instruction rows to the count for the range it reads, and here they are no number.
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ' DeclaredOnly, with the non-public flags, finds the property on the concrete import type
        ' itself rather than on a base.
        importType.GetProperty("CountOfInstructionRows", flags Or BindingFlags.DeclaredOnly).SetValue(import, "none")
        Dim thisYear = Workbook("Import template " & BaseVm.SoftwareTaxYear, "Sheet1", 2, Sample(columns.Split(" "c), values))
        ' This year's workbook gets past the title check and fails only at the count, which proves
        ' the check let it through.
        Assert.Throws(Of InvalidCastException)(Function() import.GetExcelData(thisYear, 3, table))
        Dim lastYear = Workbook("Import template " & (BaseVm.SoftwareTaxYear - 1), "Sheet1", 2, Sample(columns.Split(" "c), values))
        ' Last year's workbook is refused with this message before the count is read.
        Assert.Equal("Please get the template and try again.", import.GetExcelData(lastYear, 3, table))
    End Sub

    ''' <summary>An import run twice by the same instance lists the bad row once and keeps it once, not again with the first run's.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1098Vm), "f1=100.00;f2=50000.00;f3=01/15/2015;f7_bit=TRUE", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1 f2 f3 f4 f5 f6 f7_bit f8_address_1 f8_address_2 f8_address_3 f9_1 f9_2 f9_3 f9_4 f10 f11a f11b")>
    <InlineData(GetType(ExcelImport1099Avm), "BOX1=03/01/2026;BOX2=1000.00;BOX4=1000.00;BOX6_1=House", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX4 BOX5 BOX6_1 BOX6_2 BOX6_3")>
    <InlineData(GetType(ExcelImportW2Gvm), "BOX1=1000.00;BOX3=1", "BOX9_SSN FIRSTNAME MIDNAME LASTNAME ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX10 BOX11 BOX12 BOX14 BOX15 BOX16 BOX17 BOX18 STATE_ID STATE_NAME")>
    <InlineData(GetType(ExcelImportw2cvm), "CORR_BOX1=1000.00;PRE_BOX1=900.00", "CORR_SSN INCORR_SSN FIRSTNAME MI LASTNAME INCORR_NAME CORR_NAME ADDRESS1 ADDRESS2 CITY STATE ZIP PROVINCE POSTALCODE " &
        "PRE_BOX1 CORR_BOX1 PRE_BOX2 CORR_BOX2 PRE_BOX3 CORR_BOX3 PRE_BOX4 CORR_BOX4 PRE_BOX5 CORR_BOX5 PRE_BOX6 CORR_BOX6 PRE_BOX7 CORR_BOX7 PRE_BOX8 CORR_BOX8 PRE_BOX10 CORR_BOX10 PRE_BOX11 CORR_BOX11 " &
        "PRE_CODE12A CORR_CODE12A PRE_AMT12A CORR_AMT12A PRE_CODE12B CORR_CODE12B PRE_AMT12B CORR_AMT12B PRE_CODE12C CORR_CODE12C PRE_AMT12C CORR_AMT12C PRE_CODE12D CORR_CODE12D PRE_AMT12D CORR_AMT12D " &
        "PRE_STAT_EMP CORR_STAT_EMP PRE_RET_PLAN CORR_RET_PLAN PRE_SICKPAY CORR_SICKPAY PRE_BOX14_1 CORR_BOX14_1 PRE_BOX14_2 CORR_BOX14_2 PRE_BOX14_3 CORR_BOX14_3 " &
        "PRE_STATE1 CORR_STATE1 PRE_ST_ID1 CORR_ST_ID1 PRE_ST_WAGE1 CORR_ST_WAGE1 PRE_ST_TAX1 CORR_ST_TAX1 PRE_LC_WAGE1 CORR_LC_WAGE1 PRE_LC_TAX1 CORR_LC_TAX1 PRE_LC_NAME1 CORR_LC_NAME1 " &
        "PRE_STATE2 CORR_STATE2 PRE_ST_ID2 CORR_ST_ID2 PRE_ST_WAGE2 CORR_ST_WAGE2 PRE_ST_TAX2 CORR_ST_TAX2 PRE_LC_WAGE2 CORR_LC_WAGE2 PRE_LC_TAX2 CORR_LC_TAX2 PRE_LC_NAME2 CORR_LC_NAME2")>
    <InlineData(GetType(ExcelImport1099bVm), "f1a=10 sh XYZ;f1b_date=01/02/2025;f1c_date=03/01/2026;f1d=1000.00;f1e=800.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca cusip f1a f1b_date f1c_date f1d f1e f1f f1g f2a_bit f2b_bit f2c_bit f3_bit f4 f5_bit f6a_bit f6b_bit f7_bit f8 f8949 f9 f10 f11 f12_bit f13 f14a f14b f15a f15b f16a f16b")>
    <InlineData(GetType(ExcelImport1099DivVm), "f1a=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1a f1b f2a f2b f2c f2d f3 f4 f5 f6 f7 f8 f9 f10 f11 f12a f12b f13a f13b f14a f14b")>
    <InlineData(GetType(ExcelImport1099CVm), "f1_date=03/01/2026;f2=100.00;f4a=Card debt;f6=A", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2 f3 f4a f4b f5_bit f6 f7")>
    Public Sub AnImportRunTwiceKeepsTheBadRowOnce(importType As Type, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' Typed As Object, so one late-bound loop drives both base types.
        Dim import As Object = Activator.CreateInstance(importType, payer)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        For Each run In {1, 2}
            ' The sheet name and nine instruction rows are those of the 1099-C template in the
            ' first theory.
            If TypeOf import Is BaseExcelImport Then
                import.GetExcelData(Workbook("Import template " & BaseVm.SoftwareTaxYear, "1099C", 9, Sample(columns.Split(" "c), values)), 3, table)
            Else
                ' Types read through reflection get their rows set the way ImportRows sets them.
                GetType(_BaseExcelImport).GetField("DtImportedExcel", flags).SetValue(import, Sample(columns.Split(" "c), values))
                GetType(_BaseExcelImport).GetMethod("CreateImportDataTableFields", flags).Invoke(import, Nothing)
                GetType(_BaseExcelImport).GetMethod("CreateImportDataErrors", flags).Invoke(import, Nothing)
            End If
            ' Each run validates, reads the errors and stores them in ErrorExcel.
            import.ValidateExcelData(table)
            import.GetImportErrorData(errors)
            import.SaveToErrorExcel(table)
        Next

        Assert.Empty(_boxes.Texts)
        ' After two runs there is one error row in the table and one in ErrorExcel.
        Assert.Equal(1, errors.Rows.Count)
        Assert.Equal(1L, _data.Query("select count(*) from ErrorExcel").Rows(0)(0))
    End Sub

    ''' <summary>A row whose recipient the import cannot look up when it saves the forms (here the payer's recipient is keyed by the row's plain TIN and name) is not saved under the recipient whose id is its marker "2".</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1098Vm), "IrsFormData1098", "f1=100.00;f2=50000.00;f3=01/15/2015;f7_bit=TRUE", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1 f2 f3 f4 f5 f6 f7_bit f8_address_1 f8_address_2 f8_address_3 f9_1 f9_2 f9_3 f9_4 f10 f11a f11b")>
    <InlineData(GetType(ExcelImport1099Avm), "IrsFormData1099A", "BOX1=03/01/2026;BOX2=1000.00;BOX4=1000.00;BOX6_1=House", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX4 BOX5 BOX6_1 BOX6_2 BOX6_3")>
    <InlineData(GetType(ExcelImport1099bVm), "IrsFormData1099B", "f1a=10 sh XYZ;f1b_date=01/02/2025;f1c_date=03/01/2026;f1d=1000.00;f1e=800.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca cusip f1a f1b_date f1c_date f1d f1e f1f f1g f2a_bit f2b_bit f2c_bit f3_bit f4 f5_bit f6a_bit f6b_bit f7_bit f8 f8949 f9 f10 f11 f12_bit f13 f14a f14b f15a f15b f16a f16b")>
    <InlineData(GetType(ExcelImport1099DivVm), "IrsFormData1099Div", "f1a=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1a f1b f2a f2b f2c f2d f3 f4 f5 f6 f7 f8 f9 f10 f11 f12a f12b f13a f13b f14a f14b")>
    <InlineData(GetType(ExcelImport1099IntVm), "IrsFormData1099Int", "f1=100.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca prtn f1 f2 f3 f4 f5 f6 f7 f8 f9 f10 f11 f12 f13 f14 f15a f15b f16a f16b f17a f17b")>
    <InlineData(GetType(ExcelImport1099SaVM), "IrsFormData1099Sa", "BOX1=100.00;BOX3=1", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 Archer_MSA MA_MSA H#S#A#")>
    <InlineData(GetType(ExcelImportW2Gvm), "IrsFormDataW2G", "BOX1=1000.00;BOX3=1", "BOX9_SSN FIRSTNAME MIDNAME LASTNAME ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX10 BOX11 BOX12 BOX14 BOX15 BOX16 BOX17 BOX18 STATE_ID STATE_NAME")>
    <InlineData(GetType(ExcelImportw2cvm), "IrsFormDataW2C", "CORR_BOX1=1000.00;PRE_BOX1=900.00", "CORR_SSN INCORR_SSN FIRSTNAME MI LASTNAME INCORR_NAME CORR_NAME ADDRESS1 ADDRESS2 CITY STATE ZIP PROVINCE POSTALCODE " &
        "PRE_BOX1 CORR_BOX1 PRE_BOX2 CORR_BOX2 PRE_BOX3 CORR_BOX3 PRE_BOX4 CORR_BOX4 PRE_BOX5 CORR_BOX5 PRE_BOX6 CORR_BOX6 PRE_BOX7 CORR_BOX7 PRE_BOX8 CORR_BOX8 PRE_BOX10 CORR_BOX10 PRE_BOX11 CORR_BOX11 " &
        "PRE_CODE12A CORR_CODE12A PRE_AMT12A CORR_AMT12A PRE_CODE12B CORR_CODE12B PRE_AMT12B CORR_AMT12B PRE_CODE12C CORR_CODE12C PRE_AMT12C CORR_AMT12C PRE_CODE12D CORR_CODE12D PRE_AMT12D CORR_AMT12D " &
        "PRE_STAT_EMP CORR_STAT_EMP PRE_RET_PLAN CORR_RET_PLAN PRE_SICKPAY CORR_SICKPAY PRE_BOX14_1 CORR_BOX14_1 PRE_BOX14_2 CORR_BOX14_2 PRE_BOX14_3 CORR_BOX14_3 " &
        "PRE_STATE1 CORR_STATE1 PRE_ST_ID1 CORR_ST_ID1 PRE_ST_WAGE1 CORR_ST_WAGE1 PRE_ST_TAX1 CORR_ST_TAX1 PRE_LC_WAGE1 CORR_LC_WAGE1 PRE_LC_TAX1 CORR_LC_TAX1 PRE_LC_NAME1 CORR_LC_NAME1 " &
        "PRE_STATE2 CORR_STATE2 PRE_ST_ID2 CORR_ST_ID2 PRE_ST_WAGE2 CORR_ST_WAGE2 PRE_ST_TAX2 CORR_ST_TAX2 PRE_LC_WAGE2 CORR_LC_WAGE2 PRE_LC_TAX2 CORR_LC_TAX2 PRE_LC_NAME2 CORR_LC_NAME2")>
    Public Sub OlderImportSavesNoFormUnderItsRowMarker(importType As Type, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' Keys the recipient on file by the first row's plain TIN and name, so at save time that
        ' row finds no recipient of its own.
        _data.Query("update Recipient set FilerRecipientNumber = '123-45-6781 Ann Lee' where FilerId = " & payer.Id)

        ImportRows(importType, host, payer, values, columns)

        Assert.Empty(_boxes.Texts)
        ' The first row files no form and the third fails validation, which leaves the second
        ' row's form.
        Assert.Equal({"Ben"}, Imported(formTable, payer.Id))
    End Sub

    ''' <summary>An amount typed with thousands separators is saved whole, as validated (up to 16 characters), not cut short.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099CVm), "1099C", 9, "IrsFormData1099C", "AmtDebt", "f1_date=03/01/2026;f2=1,234,567,890.12;f4a=Card debt;f6=A", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2 f3 f4a f4b f5_bit f6 f7")>
    <InlineData(GetType(ExcelImport1099GVm), "1099G", 2, "IrsFormData1099G", "AmtUnemployment", "BOX1=1,234,567,890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO TIN_2 BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX9 BOX10 BOX11A_1 BOX11A_2 BOX11B_1 BOX11B_2 BOX12_1 BOX12_2 BOXD2S_1 BOXD2S_2")>
    <InlineData(GetType(ExcelImport1099NecVm), "1099NEC", 9, "IrsFormData1099Nec", "AmtNonECompensation", "f1a=1,234,567,890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice f1a f1b f1c_1 f1c_2 f1d f2_bit f3 f4 f5a f5b f6a f6aNum f6a_bit f6b f6bNum f6b_bit f7a f7b")>
    Public Sub ImportSavesAnAmountAsLongAsValidated(importType As Type, sheet As String, instructionRows As Integer, formTable As String, amountColumn As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ' Uses each template's own sheet name and number of instruction rows.
        ImportWorkbook(importType, host, payer, sheet, instructionRows, Sample(columns.Split(" "c), values))

        Assert.Empty(_boxes.Texts)
        ' The one value with a comma, such as "1,234,567,890.12".
        Dim typed = values.Split(";"c).Select(Function(v) v.Split("="c)(1)).Single(Function(v) v.Contains(","))
        ' CDec reads the separators, so the typed text and the saved first form both compare as
        ' 1234567890.12.
        Assert.Equal(CDec(typed), CDec(_data.Query("select " & amountColumn & " from " & formTable & " order by Id").Rows(0)(0)))
    End Sub

    ''' <summary>A workbook without a title is refused and closed again, so the next import of the same program run can copy over it.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1098Vm))>
    <InlineData(GetType(ExcelImport1099Avm))>
    <InlineData(GetType(ExcelImportW2Gvm))>
    <InlineData(GetType(ExcelImportw2cvm))>
    <InlineData(GetType(ExcelImport1099bVm))>
    <InlineData(GetType(ExcelImport1099DivVm))>
    <InlineData(GetType(ExcelImport1099IntVm))>
    Public Sub OlderImportClosesAWorkbookWithoutATitle(importType As Type)
        ' PayerWithRecipient also loads the settings on the host it is given.
        Dim payer = PayerWithRecipient(New MdiHostVm())
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim table As DataTable = Nothing
        For Each run In {1, 2}
            ' Each run builds a new import, which reads a new untitled workbook of three rows
            ' holding only a TIN.
            Dim import = CType(Activator.CreateInstance(importType, payer), _BaseExcelImport)
            ' The untitled workbook is refused with the template message in both runs.
            Assert.Equal("Please get the template and try again.", import.GetExcelData(Workbook(Nothing, "Sheet1", 2, Sample({"TIN"}, "")), 3, table))
        Next
    End Sub

    ''' <summary>A 1099-A row whose Box 1 holds text that is no date is kept as an import error, not saved under another date.</summary>
    <Fact>
    Public Sub OlderImportKeepsA1099AWhoseBox1IsNoDateAsAnError()
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' Every row gets the same text in BOX1.
        ImportRows(GetType(ExcelImport1099Avm), host, payer, "BOX1=not a date;BOX2=1000.00;BOX4=1000.00;BOX6_1=House", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX4 BOX5 BOX6_1 BOX6_2 BOX6_3")

        Assert.Empty(_boxes.Texts)
        ' No row is imported.
        Assert.Empty(Imported("IrsFormData1099A", payer.Id))
        ' The first stored error names Box 1's date format.
        Assert.Contains("Invalid date format for Box 1.", CStr(_data.Query("select ValidationError from ErrorExcel order by Id").Rows(0)(0)))
    End Sub

    ''' <summary>Runs a workbook of this tax year through the steps of an import, as its screen does.</summary>
    Private Sub ImportWorkbook(importType As Type, host As MdiHostVm, payer As FilerVm, sheet As String, instructionRows As Integer, rows As DataTable)
        Dim import = CType(Activator.CreateInstance(importType, payer), BaseExcelImport)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        ' Titled with this tax year, so the title check passes; an empty answer means the rows
        ' were read.
        Assert.Equal("", import.GetExcelData(Workbook("Import template " & BaseVm.SoftwareTaxYear, sheet, instructionRows, rows), 3, table))
        import.ValidateExcelData(table)
        import.GetImportErrorData(errors)
        ' There is no SaveToErrorExcel here, so ErrorExcel stays empty; tests that read it use
        ' ImportRows.
        import.DeleteExcelErrorData(table)
        import.Modify(table)
        import.Update(table)
        import.PrepareData()
        import.UpdateTaxForm(table)
    End Sub

    ''' <summary>Runs an older import's steps on the rows of a table for a payer, as OlderImportsSaveTheRowsOfATable does.</summary>
    Private Shared Sub ImportRows(importType As Type, host As MdiHostVm, payer As FilerVm, values As String, columns As String)
        Dim import = CType(Activator.CreateInstance(importType, payer), _BaseExcelImport)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
        ' The rows are set where the import keeps what it read, and its field and error tables are
        ' then built by its private methods.
        GetType(_BaseExcelImport).GetField("DtImportedExcel", flags).SetValue(import, Sample(columns.Split(" "c), values))
        GetType(_BaseExcelImport).GetMethod("CreateImportDataTableFields", flags).Invoke(import, Nothing)
        GetType(_BaseExcelImport).GetMethod("CreateImportDataErrors", flags).Invoke(import, Nothing)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        import.ValidateExcelData(table)
        import.GetImportErrorData(errors)
        import.DeleteExcelErrorData(table)
        ' Unlike ImportWorkbook, this stores the error rows in ErrorExcel.
        import.SaveToErrorExcel(table)
        import.Modify(table)
        import.Update(table)
        import.PrepareData()
        import.UpdateTaxForm(table)
    End Sub

    ''' <summary>A recipient whose forms are numbered up to 10 gets 11 for the next one: "9" sorts above "10" only as text.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099bVm), "IrsFormData1099B", "f1a=10 sh XYZ;f1b_date=01/02/2025;f1c_date=03/01/2026;f1d=1000.00;f1e=800.00", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca cusip f1a f1b_date f1c_date f1d f1e f1f f1g f2a_bit f2b_bit f2c_bit f3_bit f4 f5_bit f6a_bit f6b_bit f7_bit f8 f8949 f9 f10 f11 f12_bit f13 f14a f14b f15a f15b f16a f16b")>
    <InlineData(GetType(ExcelImport1099SaVM), "IrsFormData1099Sa", "BOX1=100.00;BOX3=1", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 Archer_MSA MA_MSA H#S#A#")>
    Public Sub OlderImportsNumberTheFormAfterTheTenth(importType As Type, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        ' The first import files one form for each of the first two rows.
        ImportRows(importType, host, payer, values, columns)
        ' Sets every existing form's number to 9, then copies the forms with a null Id, so the
        ' file assigns new ids, and with number 10. Each recipient now has forms 9 and 10.
        _data.Query("update " & formTable & " set ClientId = '9'; create temp table tenth as select * from " & formTable & "; update tenth set Id = null, ClientId = '10'; insert into " & formTable & " select * from tenth;")

        ' Imports the same rows again, so each recipient needs one more number.
        ImportRows(importType, host, payer, values, columns)

        Assert.Empty(_boxes.Texts)
        ' Taken as text the highest number is "9", which would give 10 again; taken as numbers it
        ' is 10, so both new forms get 11.
        Assert.Equal({"9", "9", "10", "10", "11", "11"}, _data.Query("select ClientId from " & formTable & " order by Id").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    ''' <summary>An older import looks its rows up among the current payer's recipients: another payer's recipient with the same key takes none of its forms.</summary>
    <Fact>
    Public Sub OlderImportLooksRecipientsUpUnderTheCurrentPayer()
        Dim host As New MdiHostVm()
        Dim first = PayerWithRecipient(host)
        ' The first payer's recipient carries the first row's plain key.
        _data.Query("update Recipient set FilerRecipientNumber = '123-45-6781 Ann Lee' where FilerId = " & first.Id)
        ' A second payer with no recipients.
        Dim second = LaunchTests.AddPayer(host, "Blue Harbor", "27-1234567")

        ImportRows(GetType(ExcelImport1099SaVM), host, second, "BOX1=100.00;BOX3=1", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 Archer_MSA MA_MSA H#S#A#")

        Assert.Empty(_boxes.Texts)
        ' Both valid rows get new recipients and forms under the second payer.
        Assert.Equal({"Ann", "Ben"}, Imported("IrsFormData1099Sa", second.Id))
    End Sub

    ''' <summary>An amount with thousands separators, or a share count after a space, is saved as the whole value that validation took.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099CapVm), "1099CAP", 2, "IrsFormData1099Cap", "AmtAggregate", "BOX1=03/01/2026;BOX2=1,234,567,890.12;BOX3=10;BOX4=A", "1234567890.12", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_1 BOX5_2")>
    <InlineData(GetType(ExcelImport1099CapVm), "1099CAP", 2, "IrsFormData1099Cap", "NumberOfShares", "BOX1=03/01/2026;BOX2=1000.00;BOX3= 12345678;BOX4=A", "12345678", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_1 BOX5_2")>
    <InlineData(GetType(ExcelImport1099MiscVm), "1099MISC", 9, "IrsFormData1099Misc", "AmtRent", "f1=1,234,567,890.12", "1234567890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1 f2 f3 f4 f5 f6 f7_bit f8 f9 f10 f11 f12 f13a f13b_1 f13b_2 f14 f15 f16a f16b f17a f17aNum f17a_bit f17b f17bNum f17b_bit f18a f18b")>
    <InlineData(GetType(ExcelImport1099PatrVm), "1099PATR", 2, "IrsFormData1099Patr", "AmtPatronage", "BOX1=1,234,567,890.12", "1234567890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO TIN_2 BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX9 BOX10 BOX11 BOX12 BOX12_Notes BOX13")>
    <InlineData(GetType(ExcelImport1099Rvm), "1099R", 9, "IrsFormData1099R", "AmtGrossDistribution", "f1=1,234,567,890.12;f2a=100.00;f7a=7", "1234567890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno rfatca rpaymentdate f1 f2a f2b1_bit f2b2_bit f3 f4 f5 f6 f7a f7b_bit f7c_bit f7d f8a f8b f9a f9b f10 f11 f14a f14b f15a f15aNum f15a_bit f15b f15bNum f15b_bit f16a f16b f17a f17b f18a f18b f19a f19b")>
    <InlineData(GetType(ExcelImport1099Svm), "1099S", 9, "IrsFormData1099S", "AmtGrossProceeds", "f1_date=03/01/2026;f2a=1,234,567,890.12;f2b=1,234,567,890.12;f3_Line1=1 Oak St", "1234567890.12", "rfin rname1 MiddleName LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2a f2b f2c f3_Line1 f3_Line2 f3_Line3 f4 f6_bit f7_bit f8a f8b f8c f8d_date")>
    Public Sub SavesTheWholeValueThatValidationTook(importType As Type, sheet As String, instructionRows As Integer, formTable As String, field As String, values As String, saved As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        ImportWorkbook(importType, host, payer, sheet, instructionRows, Sample(columns.Split(" "c), values))

        Assert.Empty(_boxes.Texts)
        ' Compares the stored value as text in both valid rows: " 12345678", typed after a space,
        ' is saved as "12345678".
        Assert.Equal({saved, saved}, _data.Query("select " & field & " from " & formTable).Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString()).ToArray())
    End Sub

    ''' <summary>A sheet without the middle-name column stops validation at its first row: every row left is listed as an error, not imported unchecked, and listed once however often the errors are read.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099CapVm), "1099CAP", 2, "MIDNAME", "BOX1=03/01/2026;BOX2=1000.00;BOX3=10;BOX4=A", "TIN FIRSTNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_1 BOX5_2")>
    <InlineData(GetType(ExcelImport1099LtcVm), "1099LTC", 2, "MIDNAME", "BOX1=100.00;INSURED_TIN=123-45-6784;INSURED_NAME=Pat Lee;INSURED_ADDRESS=1 Oak St;INSURED_CITY=Austin;INSURED_PROVINCE=TX;INSURED_POSTAL=78701;INSURED_COUNTRYCODE=US", "TIN FIRSTNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3_PERDIEM BOX3_REIMBURSED BOX4 BOX5_CHRONICALLY BOX5_TERMINALLY DATE_CERTIFIED INSURED_NAME INSURED_TIN INSURED_ADDRESS INSURED_CITY INSURED_PROVINCE INSURED_POSTAL INSURED_COUNTRYCODE")>
    <InlineData(GetType(ExcelImport1099MiscVm), "1099MISC", 9, "MiddleName", "f1=100.00", "rfin rname1 LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno r2notice rfatca f1 f2 f3 f4 f5 f6 f7_bit f8 f9 f10 f11 f12 f13a f13b_1 f13b_2 f14 f15 f16a f16b f17a f17aNum f17a_bit f17b f17bNum f17b_bit f18a f18b")>
    <InlineData(GetType(ExcelImport1099OidVm), "1099OID", 2, "MIDNAME", "BOX1=100.00;BOX7_1=City bond", "TIN FIRSTNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO TIN_2 FATCA BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7_1 BOX7_2 BOX8 BOX9 BOX10 BOX11 BOX12_1 BOX12_2 BOX13_1 BOX13_2 BOX14_1 BOX14_2")>
    <InlineData(GetType(ExcelImport1099PatrVm), "1099PATR", 2, "MiddleName", "BOX1=100.00", "rfin rname1 LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone ACCOUNT_NO TIN_2 BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7 BOX8 BOX9 BOX10 BOX11 BOX12 BOX12_Notes BOX13")>
    <InlineData(GetType(ExcelImport1099Rvm), "1099R", 9, "MiddleName", "f1=100.00;f2a=100.00;f7a=7", "rfin rname1 LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno rfatca rpaymentdate f1 f2a f2b1_bit f2b2_bit f3 f4 f5 f6 f7a f7b_bit f7c_bit f7d f8a f8b f9a f9b f10 f11 f14a f14b f15a f15aNum f15a_bit f15b f15bNum f15b_bit f16a f16b f17a f17b f18a f18b f19a f19b")>
    <InlineData(GetType(ExcelImport1099Svm), "1099S", 9, "MiddleName", "f1_date=03/01/2026;f2a=100000.00;f2b=100000.00;f3_Line1=1 Oak St", "rfin rname1 LastName Suffix CompanyName raddress1 raddress2 rcity rstate rzip CountryCode Province PostalCode rphone raccountno f1_date f2a f2b f2c f3_Line1 f3_Line2 f3_Line3 f4 f6_bit f7_bit f8a f8b f8c f8d_date")>
    <InlineData(GetType(ExcelImport1099Qvm), Nothing, 0, "MIDNAME", "BOX1=100.00;BOX2=10.00;BOX3=90.00", "TIN FIRSTNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_PRIVATE BOX5_STATE BOX5_COVERDELL BOX6 DISTRIBUTION_CODE FMV")>
    <InlineData(GetType(ExcelImport1099SaVM), Nothing, 0, "MIDNAME", "BOX1=100.00;BOX3=1", "TIN FIRSTNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 Archer_MSA MA_MSA H#S#A#")>
    Public Sub AnImportWhoseValidationStopsListsTheRowsLeftAsErrors(importType As Type, sheet As String, instructionRows As Integer, missing As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Dim import As Object = Activator.CreateInstance(importType, payer)
        importType.GetProperty("CurrMdiHostVm")?.SetValue(import, host)
        Dim table As DataTable = Nothing, errors As DataTable = Nothing
        ' Cases with no sheet are older imports; their rows are set by reflection, as in
        ' ImportRows.
        If sheet Is Nothing Then
            Dim flags = BindingFlags.NonPublic Or BindingFlags.Instance
            GetType(_BaseExcelImport).GetField("DtImportedExcel", flags).SetValue(import, Sample(columns.Split(" "c), values))
            GetType(_BaseExcelImport).GetMethod("CreateImportDataTableFields", flags).Invoke(import, Nothing)
            GetType(_BaseExcelImport).GetMethod("CreateImportDataErrors", flags).Invoke(import, Nothing)
        Else
            Directory.CreateDirectory(BaseVm.TempFolderPath)
            Assert.Equal("", import.GetExcelData(Workbook("Import template " & BaseVm.SoftwareTaxYear, sheet, instructionRows, Sample(columns.Split(" "c), values)), 3, table))
        End If

        ' ValidateExcelData returns text that names the missing column.
        Assert.Contains(missing, CStr(import.ValidateExcelData(table)))
        ' The errors are read twice, and must not be listed twice.
        For Each check In {1, 2}
            import.GetImportErrorData(errors)
        Next
        ' All three rows are listed, each once.
        Assert.Equal(3, errors.Rows.Count)
    End Sub

    ''' <summary>A row whose recipient was not saved (its TIN typed after a space is cut on save and refused) files no form, instead of one under the payer's first recipient.</summary>
    <Theory>
    <InlineData(GetType(ExcelImport1099CapVm), "1099CAP", "IrsFormData1099Cap", "BOX1=03/01/2026;BOX2=1000.00;BOX3=10;BOX4=A", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3 BOX4 BOX5_1 BOX5_2")>
    <InlineData(GetType(ExcelImport1099LtcVm), "1099LTC", "IrsFormData1099Ltc", "BOX1=100.00;INSURED_TIN=123-45-6784;INSURED_NAME=Pat Lee;INSURED_ADDRESS=1 Oak St;INSURED_CITY=Austin;INSURED_PROVINCE=TX;INSURED_POSTAL=78701;INSURED_COUNTRYCODE=US", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO BOX1 BOX2 BOX3_PERDIEM BOX3_REIMBURSED BOX4 BOX5_CHRONICALLY BOX5_TERMINALLY DATE_CERTIFIED INSURED_NAME INSURED_TIN INSURED_ADDRESS INSURED_CITY INSURED_PROVINCE INSURED_POSTAL INSURED_COUNTRYCODE")>
    <InlineData(GetType(ExcelImport1099OidVm), "1099OID", "IrsFormData1099Oid", "BOX1=100.00;BOX7_1=City bond", "TIN FIRSTNAME MIDNAME LASTNAME SUFFIX NAME2 ADDRESS1 ADDRESS2 CITY STATE ZIP COUNTRYCODE PROVINCE POSTALCODE PHONE ACCOUNT_NO TIN_2 FATCA BOX1 BOX2 BOX3 BOX4 BOX5 BOX6 BOX7_1 BOX7_2 BOX8 BOX9 BOX10 BOX11 BOX12_1 BOX12_2 BOX13_1 BOX13_2 BOX14_1 BOX14_2")>
    Public Sub ARowWhoseRecipientWasNotSavedFilesNoFormUnderAnother(importType As Type, sheet As String, formTable As String, values As String, columns As String)
        Dim host As New MdiHostVm()
        Dim payer = PayerWithRecipient(host)
        Directory.CreateDirectory(BaseVm.TempFolderPath)
        Dim rows = Sample(columns.Split(" "c), values)
        ' Puts a leading space before the first row's TIN.
        rows.Rows(0)("TIN") = " 123-45-6781"
        ImportWorkbook(importType, host, payer, sheet, 2, rows)

        ' Only the second row files a form: the first row's recipient was not saved, and the third
        ' row fails validation.
        Assert.Equal({"Ben"}, Imported(formTable, payer.Id))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes the dialog collector first, then the data file.
        _boxes.Dispose()
        _data.Dispose()
    End Sub
End Class
