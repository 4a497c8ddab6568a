' Builds SQL text for finding uncorrected 1095-C filers, recipients and form rows, and turns a
' table of such rows into form objects for e-filing. The query builders only return strings;
' running them and filling the shared Dt table happens outside this class. Prepare1095C then
' decrypts the R_SSN and FEDERALID columns of Dt in place, and Efile1095C snapshots Dt into a
' private DataSet, empties Dt, and has GetTaxData build one late-bound form object per row. The
' finished list goes to the shared EfileFormsVm.Result1095C. Because Dt and BPrintError are
' Shared, every instance and caller sees the same table and error flag, so Dt must be filled and
' decrypted before Efile1095C clears it.
Imports LanraNix.TaxSoftware.Constants
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports FireFormInterfaces

''' <summary>
''' View model for the 1095-C e-file step, built on BaseVm; the base contract's edit and load
''' operations are stubbed, and the real work is in the query builders and the Efile1095C/GetTaxData
''' pair.
''' </summary>
Public Class EfileTax1095C
    Inherits BaseVm

    ''' <summary>
    ''' One table shared by all instances: something outside this class fills it, Prepare1095C
    ''' rewrites two of its columns, and Efile1095C copies it and then clears it, so its contents
    ''' belong to whichever caller filled it last.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable()
    ''' <summary>
    ''' Shared flag that Efile1095C sets to True when its work throws; nothing in this class ever
    ''' sets it back to False, so it stays True for the rest of the process once raised.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    ''' <summary>
    ''' Assigned only by the MdiHostVm constructor; the other two constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    ''' <summary>
    ''' Assigned only by the FilerVm constructor; the other two constructors leave it Nothing.
    ''' </summary>
    Protected CurrFilerVm As FilerVm
    Public Vm As EfileFormsVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)()
    ''' <summary>
    ''' Private snapshot built fresh by each Efile1095C call; GetTaxData reads only its first table,
    ''' so GetTaxData must not run before Efile1095C has set it.
    ''' </summary>
    Private _dataset1 As DataSet
    Protected Dt2 As DataTable = New DataTable()
    ''' <summary>
    ''' Cleared by Efile1095C on both its success and failure paths, together with Dt.
    ''' </summary>
    Protected DtListbox As DataTable = New DataTable()
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Keeps the host view model; CurrFilerVm stays Nothing on this path.
    ''' </summary>
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Keeps the filer view model; _currMdiHostVm stays Nothing on this path.
    ''' </summary>
    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    ''' <summary>
    ''' Leaves both context fields Nothing; the e-file methods here do not read either of them, so
    ''' this constructor is enough to run the query builders and Efile1095C.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Every BaseVm override in this class returns Nothing and performs no work, so validation,
    ''' add, delete, update and data-loading requests made through the base contract produce no
    ''' result for this view model.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return Nothing
    End Function

    Public Overrides Function CancelEdit() As String
        Return Nothing
    End Function

    Public Overrides Function Add() As String
        Return Nothing
    End Function

    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    ''' <summary>
    ''' The parameterless and id-taking GetData overloads both return Nothing, like the other stubs.
    ''' </summary>
    Public Overrides Function GetData() As String
        Return Nothing
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for any id; payer data is not loaded through this view model.
    ''' </summary>
    Public Overrides Function GetPayerData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns SQL that lists each filer having at least one uncorrected 1095-C, as Id and
    ''' EntityName1; it does not run the query. isEfile 0 or 1 restricts to forms with that IsEFile
    ''' value, and any other number adds no filter, so both kinds are listed. ByRef is never written
    ''' back, so the caller's variable is unchanged.
    ''' </summary>
    Public Function GetFilerByFormType(ByRef isEfile As Integer) As String
        Try
            Dim strSql1 As String
            ' The join chain runs Filer to Recipient to IrsFormData1095C, then back to the filer's
            ' own BusinessEntity through FilerEntityId to get the display name.
            strSql1 =
                "SELECT f.Id, bus.EntityName1 from Filer f INNER JOIN Recipient r ON f.id = r.FilerId "
            strSql1 &=
                "INNER JOIN IrsFormData1095C frm ON r.Id = frm.RecipientId "
            strSql1 &=
                " INNER JOIN BusinessEntity bus ON bus.Id = f.FilerEntityId WHERE frm.IsCorrected = 0 "
            ' Example: isEfile = 2 matches neither branch, so the text ends with only the
            ' IsCorrected filter and the GROUP BY.
            If isEfile = 0 Then
                strSql1 &= " And frm.IsEFile = 0 "
            End If
            If isEfile = 1 Then
                strSql1 &= " And frm.IsEFile = 1 "
            End If
            ' Grouping collapses the one joined row per recipient form into one row per filer; a
            ' filer with three recipient forms yields three joined rows but one output row.
            strSql1 &= " GROUP BY f.Id, bus.EntityName1;"
            Return strSql1
        Catch ex As Exception
            ' On any exception the user sees the message in a box and the caller receives Nothing
            ' instead of SQL, so a caller must check for Nothing before running the text.
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL for the recipients of one filer that have uncorrected 1095-C forms, ordered by
    ''' the chosen label; the query is not run here. isEfiled follows the same 0, 1 or other rule as
    ''' GetFilerByFormType.
    ''' </summary>
    Public Function GetRecipientByFormType(ByRef filerId As Integer, ByRef isEfiled As Integer,
                                           ByRef sort As String) As String
        Try
            ' The appended joins and filter refer to aliases r and f, so the base text from
            ' BaseExcelExport.RecipientsByForm must expose the recipient as r and the filer as f
            ' for the combined SQL to be valid.
            Dim strSql1 As String = BaseExcelExport.RecipientsByForm()
            strSql1 &=
                " INNER JOIN IrsFormData1095C frm ON r.Id = frm.RecipientId "
            ' This join uses RecipientEntityId, so TaxId, names and EntityName2 in the ORDER BY
            ' come from the recipient's entity, not the filer's; filerId is an Integer, so CStr
            ' yields only digits and an optional minus sign.
            strSql1 &=
                " INNER JOIN BusinessEntity bus ON bus.Id = r.RecipientEntityId WHERE frm.IsCorrected = 0 and f.id = " &
                CStr(filerId)
            If isEfiled = 0 Then
                strSql1 &= " And frm.IsEFile = 0 "
            End If
            If isEfiled = 1 Then
                strSql1 &= " And frm.IsEFile = 1 "
            End If

            ' The label is compared against four exact strings; anything else, including Nothing
            ' or an empty string, falls to the TaxId ordering below, so "TIN" and an unknown label
            ' give the same order.
            If sort = "TIN" Then
                strSql1 &= " ORDER BY bus.TaxId"
            ElseIf sort = "First Name" Then
                strSql1 &= " ORDER BY bus.PersNameFirst"
            ElseIf sort = "Last Name" Then
                strSql1 &= " ORDER BY bus.PersNameLast"
            ElseIf sort = "Company Name" Then
                ' "Company Name" sorts on EntityName2, not EntityName1.
                strSql1 &= " ORDER BY bus.EntityName2"
            Else
                strSql1 &= " ORDER BY bus.TaxId"
            End If

            Return strSql1
        Catch ex As Exception
            ' Same failure contract as GetFilerByFormType: a titled warning box and a Nothing
            ' result.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Get Recipients")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL selecting every column of the per-recipient, per-filer 1095-C view for one
    ''' uncorrected form, matched on IdTax. formId is placed into the text exactly as given, so it
    ''' must already be the literal id text the column expects.
    ''' </summary>
    Public Function Prepare1095CByRecipients(ByRef formId As String) As String
        Try
            Dim strSql1 As String
            strSql1 =
                "select viewIrs.* FROM viewForm1095CPerRecipientPerFiler viewIrs " & vbCrLf &
                "                    WHERE viewIrs.IsCorrected = 0 And viewIrs.IdTax = " & (formId)
            Return strSql1
        Catch ex As Exception
            ' Unlike the filer and recipient builders, a failure here shows nothing to the user;
            ' the caller just receives Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns SQL for all uncorrected view rows of one filer, matched on CompFedId with filerId
    ''' inserted as given. isEfiled is a String compared with numbers, so VB converts it to a number
    ''' first: "0" or "1" adds the matching IsEFile filter and a trailing semicolon, any other
    ''' number adds neither.
    ''' </summary>
    Public Function Prepare1095CByFiler(ByRef filerId As String, ByRef isEfiled As String) As String
        Try
            Dim strSql1 As String
            strSql1 =
                "select viewIrs.* FROM viewForm1095CPerRecipientPerFiler viewIrs WHERE " & vbCrLf &
                "                    viewIrs.IsCorrected = 0 And viewIrs.CompFedId = " & filerId

            ' A non-numeric isEfiled such as "" or "abc" cannot be converted for this comparison;
            ' the exception is caught below and the method returns Nothing.
            If isEfiled = 0 Then
                strSql1 &= " And viewIrs.IsEFile = 0;"
            End If
            If isEfiled = 1 Then
                strSql1 &= " And viewIrs.IsEFile = 1;"
            End If
            Return strSql1
        Catch ex As Exception
            ' Returns Nothing silently on failure, as Prepare1095CByRecipients does.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DataTable.Clear removes the rows but keeps the columns, so Dt can be refilled with the same
    ''' schema; since Dt is Shared, this empties it for every instance.
    ''' </summary>
    Public Sub ClearDtTable()
        Dt.Clear()
    End Sub

    ''' <summary>
    ''' Decrypts the R_SSN and FEDERALID columns of every row of the shared Dt, writing the result
    ''' back into the same cell. It must run after Dt is filled and before Efile1095C, which clears
    ''' Dt, and only once per fill: a second call would pass already-decrypted text to
    ''' DataEncryption.Decrypt again. Dt must contain both columns or the indexer throws.
    ''' </summary>
    Public Sub Prepare1095C()
        For i As Integer = 0 To Dt.Rows.Count - 1
            ' ToString turns a DBNull cell into an empty string before it is handed to Decrypt.
            Dt.Rows(i)("R_SSN") = DataEncryption.Decrypt(Dt.Rows(i)("R_SSN").ToString())
            Dt.Rows(i)("FEDERALID") = DataEncryption.Decrypt(Dt.Rows(i)("FEDERALID").ToString())
        Next
    End Sub

    ''' <summary>
    ''' Runs the first stage of e-filing: snapshots Dt, empties the shared tables, and builds the
    ''' 1095-C objects into EfileFormsVm.Result1095C. It returns the step text whenever no exception
    ''' escapes, even if both GetTaxData attempts returned Nothing. Any exception sets BPrintError,
    ''' clears the tables and returns an empty string, which is how a caller tells the two outcomes
    ''' apart.
    ''' </summary>
    Public Function Efile1095C() As String
        Try
            ' A new DataSet per call, so rows from an earlier run never reach GetTaxData.
            _dataset1 = New DataSet
            ' The DataSet was just created, so this Clear has no tables to remove.
            _dataset1.Tables().Clear()
            ' A copy is required because Dt is cleared two lines below; adding Dt itself would tie
            ' the shared table to this DataSet, and clearing it would also empty the rows
            ' GetTaxData is about to read.
            Dim dtCopy As DataTable = Dt.Copy()
            _dataset1.Tables.Add(dtCopy)

            ' Clearing here means the shared table is empty again before the forms are built, so
            ' another fill can start while the snapshot is processed.
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            ' Every row of the snapshot is converted, so numberOfForms always matches the row
            ' count. GetTaxData returns Nothing when any row fails, and this tries once more with
            ' the same rows; a failure caused by the data itself will repeat, leaving Result1095C
            ' as Nothing.
            EfileFormsVm.Result1095C = GetTaxData(_dataset1.Tables(0).Rows.Count)
            If EfileFormsVm.Result1095C Is Nothing Then
                EfileFormsVm.Result1095C = GetTaxData(_dataset1.Tables(0).Rows.Count)
            End If
            ' Returned on the normal path, including when Result1095C ended up Nothing.
            Return "Step 1 of 2 process"
        Catch ex As Exception
            ' Reached for failures outside GetTaxData's own handler, such as the copy, the clears,
            ' or an exception GetTaxData lets escape.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            ' An empty string, rather than Nothing, marks failure for the caller.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Converts the first numberOfForms rows of _dataset1's first table into 1095-C objects, one
    ''' per row, and returns them in row order. f1095C is typed Object, so every property assignment
    ''' is late-bound and checked only at run time. Any exception inside the loop, such as a missing
    ''' column, an unknown property or a failed conversion, is logged and makes the whole call
    ''' return Nothing, discarding the forms built so far. numberOfForms must not exceed the row
    ''' count.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer) As List(Of Object)
        Dim results As List(Of Object) = New List(Of Object)()
        Dim r_ssn As String
        Dim r_fname As String
        Dim r_lname As String
        Dim r_mname As String
        Dim isCorrected As Boolean
        Dim recAddress1 As String
        Dim recAddress2 As String
        Dim R_ADDR As String
        Dim recCity As String
        Dim recState As String
        Dim recZip As String
        ' Reset for each row inside the loop, so a row with no RecZip never inherits the previous
        ' row's country text.
        Dim countryZip As String = String.Empty
        Dim federalId As String
        Dim pName1 As String
        Dim pName2 As String
        Dim f_name As String
        Dim fAddress1 As String
        Dim fAddress2 As String
        Dim filerCity As String
        Dim filerState As String
        Dim filerZip As String
        ' Reset per row in the same way as countryZip, for the filer address.
        Dim filerCountryZip As String = String.Empty
        Dim filerPhone As String
        Dim currentAge As String
        Dim startMonth As String
        Dim coverageAllMonths As String
        Dim coverageJan As String
        Dim coverageFeb As String
        Dim coverageMar As String
        Dim coverageApril As String
        Dim coverageMay As String
        Dim coverageJune As String
        Dim coverageJuly As String
        Dim coverageAug As String
        Dim coverageSep As String
        Dim coverageOct As String
        Dim coverageNov As String
        Dim coverageDec As String
        Dim contributionAllMonths As String
        Dim contributionJan As String
        Dim contributionFeb As String
        Dim contributionMar As String
        Dim contributionApril As String
        Dim contributionMay As String
        Dim contributionJune As String
        Dim contributionJuly As String
        Dim contributionAug As String
        Dim contributionSep As String
        Dim contributionOct As String
        Dim contributionNov As String
        Dim contributionDec As String
        Dim section4980hAllMonths As String
        Dim section4980hJan As String
        Dim section4980hFeb As String
        Dim section4980hMar As String
        Dim section4980hApril As String
        Dim section4980hMay As String
        Dim section4980hJune As String
        Dim section4980hJuly As String
        Dim section4980Aug As String
        Dim section4980Sep As String
        Dim section4980Oct As String
        Dim section4980Nov As String
        Dim section4980Dec As String
        Dim zipCodeAllMonths As String
        Dim zipCodeJan As String
        Dim zipCodeFeb As String
        Dim zipCodeMar As String
        Dim zipCodeApril As String
        Dim zipCodeMay As String
        Dim zipCodeJune As String
        Dim zipCodeJuly As String
        Dim zipCodeAug As String
        Dim zipCodeSep As String
        Dim zipCodeOct As String
        Dim zipCodeNov As String
        Dim zipCodeDec As String
        Dim covered18Fname As String
        Dim covered18MInit As String
        Dim covered18Lname As String
        Dim covered18Tin As String
        Dim covered18Dob As String
        Dim covered19Fname As String
        Dim covered19MInit As String
        Dim covered19Lname As String
        Dim covered19Tin As String
        Dim covered19Dob As String
        Dim covered20Fname As String
        Dim covered20MInit As String
        Dim covered20Lname As String
        Dim covered20Tin As String
        Dim covered20Dob As String
        Dim covered21Fname As String
        Dim covered21MInit As String
        Dim covered21Lname As String
        Dim covered21Tin As String
        Dim covered21Dob As String
        Dim covered22Fname As String
        Dim covered22MInit As String
        Dim covered22Lname As String
        Dim covered22Tin As String
        Dim covered22Dob As String
        Dim covered23Fname As String
        Dim covered23MInit As String
        Dim covered23Lname As String
        Dim covered23Tin As String
        Dim covered23Dob As String
        Dim covered24Fname As String
        Dim covered24MInit As String
        Dim covered24Lname As String
        Dim covered24Tin As String
        Dim covered24Dob As String
        Dim covered25Fname As String
        Dim covered25MInit As String
        Dim covered25Lname As String
        Dim covered25Tin As String
        Dim covered25Dob As String
        Dim covered26Fname As String
        Dim covered26MInit As String
        Dim covered26Lname As String
        Dim covered26Tin As String
        Dim covered26Dob As String
        Dim covered27Fname As String
        Dim covered27MInit As String
        Dim covered27Lname As String
        Dim covered27Tin As String
        Dim covered27Dob As String
        Dim covered28Fname As String
        Dim covered28MInit As String
        Dim covered28Lname As String
        Dim covered28Tin As String
        Dim covered28Dob As String
        Dim covered29Fname As String
        Dim covered29MInit As String
        Dim covered29Lname As String
        Dim covered29Tin As String
        Dim covered29Dob As String
        Dim covered30Fname As String
        Dim covered30MInit As String
        Dim covered30Lname As String
        Dim covered30Tin As String
        Dim covered30Dob As String

        ' This conversion sits outside the Try, so a SoftwareTaxYear that is not a valid Int16
        ' throws to the caller instead of being logged; Efile1095C then treats it as a failure and
        ' sets BPrintError.
        Dim year As Short = Convert.ToInt16(SoftwareTaxYear)

        Try
            For i As Integer = 0 To numberOfForms - 1
                ' A fresh form object per row, chosen by tax year and interface name; every
                ' property written below must exist on the type returned for that year, or the
                ' late-bound set throws and the whole batch is lost.
                Dim f1095C As Object = FireFormTypes.GetNewFromInterfaceName(year, "I_1095_C")
                ' R_SSN and FEDERALID are used exactly as stored in the snapshot, so they are
                ' already decrypted only if Prepare1095C ran on Dt first.
                r_ssn = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
                r_fname = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
                r_lname = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
                r_mname = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
                ' The text is converted to Boolean by VB rules: "True", "False" or a number
                ' convert, while an empty string from a DBNull cell throws and ends the batch.
                isCorrected = _dataset1.Tables(0).Rows(i)("IsCorrected").ToString()
                recAddress1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
                recAddress2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
                ' Joined with one space; when RecAddress2 is empty the trailing space is removed
                ' by the Trim where the value is written.
                R_ADDR = recAddress1 & " " & recAddress2
                recCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
                recState = _dataset1.Tables(0).Rows(i)("RecState").ToString()
                recZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
                countryZip = String.Empty
                ' A non-empty zip is split in two: StringUtil.GetLeft supplies a four-character
                ' prefix for the country, with any ", " removed, and Remove(0, 4) keeps the rest
                ' as the ZIP. Example: "US, 12345" minus its first four characters leaves "12345".
                ' A non-empty value shorter than four characters makes Remove throw, which fails
                ' the whole batch.
                If Not String.IsNullOrEmpty(recZip) Then
                    countryZip = StringUtil.GetLeft(recZip, 4)
                    countryZip = Replace(countryZip, ", ", "")
                    recZip = recZip.Remove(0, 4)
                End If
                federalId = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
                ' Both name parts are trimmed before joining, so an empty P_NAME2 leaves only a
                ' trailing space that the later Trim removes.
                pName1 = _dataset1.Tables(0).Rows(i)("P_NAME").ToString().Trim()
                pName2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString().Trim()
                f_name = pName1 + " " + pName2
                fAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
                fAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
                filerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
                filerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
                filerZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
                filerCountryZip = String.Empty
                filerPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString()
                ' The filer zip is split with the same four-character rule as the recipient zip,
                ' with the same failure on values shorter than four characters.
                If Not String.IsNullOrEmpty(filerZip) Then
                    filerCountryZip = StringUtil.GetLeft(filerZip, 4)
                    filerCountryZip = Replace(filerCountryZip, ", ", "")
                    filerZip = filerZip.Remove(0, 4)
                End If
                currentAge = _dataset1.Tables(0).Rows(i)("CurrentAge").ToString()
                ' The month is kept as two-digit text: "0" becomes "00", "3" becomes "03", "11"
                ' stays "11", and an empty cell pads to "00" as well.
                startMonth = If(_dataset1.Tables(0).Rows(i)("StartMonth").ToString() = "0", "00",
                                _dataset1.Tables(0).Rows(i)("StartMonth").ToString().PadLeft(2, "0"c))
                coverageAllMonths = _dataset1.Tables(0).Rows(i)("CoverageAllMonths").ToString()
                coverageJan = _dataset1.Tables(0).Rows(i)("CoverageJan").ToString()
                coverageFeb = _dataset1.Tables(0).Rows(i)("CoverageFeb").ToString()
                coverageMar = _dataset1.Tables(0).Rows(i)("CoverageMar").ToString()
                coverageApril = _dataset1.Tables(0).Rows(i)("CoverageApril").ToString()
                coverageMay = _dataset1.Tables(0).Rows(i)("CoverageMay").ToString()
                coverageJune = _dataset1.Tables(0).Rows(i)("CoverageJune").ToString()
                coverageJuly = _dataset1.Tables(0).Rows(i)("CoverageJuly").ToString()
                coverageAug = _dataset1.Tables(0).Rows(i)("CoverageAug").ToString()
                coverageSep = _dataset1.Tables(0).Rows(i)("CoverageSep").ToString()
                coverageOct = _dataset1.Tables(0).Rows(i)("CoverageOct").ToString()
                coverageNov = _dataset1.Tables(0).Rows(i)("CoverageNov").ToString()
                coverageDec = _dataset1.Tables(0).Rows(i)("CoverageDec").ToString()
                contributionAllMonths = _dataset1.Tables(0).Rows(i)("ContributionAllMonths").ToString()
                contributionJan = _dataset1.Tables(0).Rows(i)("ContributionJan").ToString()
                contributionFeb = _dataset1.Tables(0).Rows(i)("ContributionFeb").ToString()
                contributionMar = _dataset1.Tables(0).Rows(i)("ContributionMar").ToString()
                contributionApril = _dataset1.Tables(0).Rows(i)("ContributionApril").ToString()
                contributionMay = _dataset1.Tables(0).Rows(i)("ContributionMay").ToString()
                contributionJune = _dataset1.Tables(0).Rows(i)("ContributionJune").ToString()
                contributionJuly = _dataset1.Tables(0).Rows(i)("ContributionJuly").ToString()
                contributionAug = _dataset1.Tables(0).Rows(i)("ContributionAug").ToString()
                contributionSep = _dataset1.Tables(0).Rows(i)("ContributionSep").ToString()
                contributionOct = _dataset1.Tables(0).Rows(i)("ContributionOct").ToString()
                contributionNov = _dataset1.Tables(0).Rows(i)("ContributionNov").ToString()
                contributionDec = _dataset1.Tables(0).Rows(i)("ContributionDec").ToString()
                section4980hAllMonths = _dataset1.Tables(0).Rows(i)("Section4980hAllMonths").ToString()
                section4980hJan = _dataset1.Tables(0).Rows(i)("Section4980hJan").ToString()
                section4980hFeb = _dataset1.Tables(0).Rows(i)("Section4980hFeb").ToString()
                section4980hMar = _dataset1.Tables(0).Rows(i)("Section4980hMar").ToString()
                section4980hApril = _dataset1.Tables(0).Rows(i)("Section4980hApril").ToString()
                section4980hMay = _dataset1.Tables(0).Rows(i)("Section4980hMay").ToString()
                section4980hJune = _dataset1.Tables(0).Rows(i)("Section4980hJune").ToString()
                section4980hJuly = _dataset1.Tables(0).Rows(i)("Section4980hJuly").ToString()
                section4980Aug = _dataset1.Tables(0).Rows(i)("Section4980hAug").ToString()
                section4980Sep = _dataset1.Tables(0).Rows(i)("Section4980hSep").ToString()
                section4980Oct = _dataset1.Tables(0).Rows(i)("Section4980hOct").ToString()
                section4980Nov = _dataset1.Tables(0).Rows(i)("Section4980hNov").ToString()
                section4980Dec = _dataset1.Tables(0).Rows(i)("Section4980hDec").ToString()
                zipCodeAllMonths = _dataset1.Tables(0).Rows(i)("ZipCodeAllMonths").ToString()
                zipCodeJan = _dataset1.Tables(0).Rows(i)("ZipCodeJan").ToString()
                zipCodeFeb = _dataset1.Tables(0).Rows(i)("ZipCodeFeb").ToString()
                zipCodeMar = _dataset1.Tables(0).Rows(i)("ZipCodeMar").ToString()
                zipCodeApril = _dataset1.Tables(0).Rows(i)("ZipCodeApr").ToString()
                zipCodeMay = _dataset1.Tables(0).Rows(i)("ZipCodeMay").ToString()
                zipCodeJune = _dataset1.Tables(0).Rows(i)("ZipCodeJune").ToString()
                zipCodeJuly = _dataset1.Tables(0).Rows(i)("ZipCodeJuly").ToString()
                zipCodeAug = _dataset1.Tables(0).Rows(i)("ZipCodeAug").ToString()
                zipCodeSep = _dataset1.Tables(0).Rows(i)("ZipCodeSep").ToString()
                zipCodeOct = _dataset1.Tables(0).Rows(i)("ZipCodeOct").ToString()
                zipCodeNov = _dataset1.Tables(0).Rows(i)("ZipCodeNov").ToString()
                zipCodeDec = _dataset1.Tables(0).Rows(i)("ZipCodeDec").ToString()


                ' Written unconditionally, unlike most fields below, so every form carries an
                ' explicit corrected flag.
                f1095C.Corrected_ = isCorrected
                ' Most fields follow one rule: a value is written only when non-empty, otherwise
                ' the property keeps whatever default the form type has. Some tests trim first and
                ' some do not, so a value of only spaces is skipped by the trimmed tests but
                ' written by the untrimmed ones, such as this SSN.
                If Not String.IsNullOrEmpty(r_ssn) Then
                    f1095C.Employee_SSN_ = r_ssn
                End If
                If Not String.IsNullOrEmpty(r_fname.Trim()) Then
                    f1095C.Employee_First_name_ = r_fname.Trim()
                End If
                If Not String.IsNullOrEmpty(r_lname.Trim()) Then
                    f1095C.Employee_Last_name_ = r_lname.Trim()
                End If
                If Not String.IsNullOrEmpty(r_mname.Trim()) Then
                    f1095C.Employee_Middle_name_ = r_mname.Trim()
                End If
                ' The test looks only at RecAddress1, so a recipient with text only in RecAddress2
                ' gets no street written.
                If Not String.IsNullOrEmpty(recAddress1.Trim()) Then
                    f1095C.Employee_Street_Addresses = R_ADDR.Trim()
                End If
                If Not String.IsNullOrEmpty(recCity) Then
                    f1095C.Employee_City_town_ = recCity.Trim()
                End If
                ' The country comes from the prefix split off the zip above, not from a column of
                ' its own.
                If Not String.IsNullOrEmpty(countryZip) Then
                    f1095C.Employee_Country_ = countryZip.Trim()
                End If
                If Not String.IsNullOrEmpty(recState) Then
                    f1095C.Employee_State_Province_ = recState.Trim()
                End If
                If Not String.IsNullOrEmpty(recZip) Then
                    f1095C.Employee_ZIP_Foreign_Code_ = recZip.Trim()
                End If
                ' Written as stored, without trimming.
                If Not String.IsNullOrEmpty(federalId) Then
                    f1095C.Employer_EIN_ = federalId
                End If
                ' The test uses only P_NAME, so a filer whose name is only in P_NAME2 gets no ALE
                ' name; when written, the joined and trimmed name is used.
                If Not String.IsNullOrEmpty(pName1.Trim()) Then
                    f1095C.ALE_Name = f_name.Trim()
                End If
                If Not String.IsNullOrEmpty(fAddress1.Trim()) Then
                    f1095C.ALE_Street_Addresses = fAddress1.Trim()
                End If
                ' Written even when empty, so this property always receives a string, possibly "".
                f1095C.Employers_address_2 = fAddress2.Trim()
                If Not String.IsNullOrEmpty(filerCity) Then
                    f1095C.ALE_City_Town_ = filerCity.Trim()
                End If
                If Not String.IsNullOrEmpty(filerCountryZip) Then
                    f1095C.ALE_Country_ = filerCountryZip.Trim()
                End If
                If Not String.IsNullOrEmpty(filerState) Then
                    f1095C.ALE_State_province_ = filerState.Trim()
                End If
                If Not String.IsNullOrEmpty(filerZip) Then
                    f1095C.ALE_ZIP_Foreign_ = filerZip.Trim()
                End If
                ' Phone text is written as stored, without trimming.
                If Not String.IsNullOrEmpty(filerPhone) Then
                    f1095C.Employer_Tel_number_ = filerPhone
                End If
                ' Age and plan start month are written without an emptiness check, so an empty age
                ' cell writes "" and the start month is always two characters.
                f1095C.Employee__Age_Jan_First_ = currentAge
                f1095C.Plan_start_month_fmt_ = startMonth
                ' Coverage codes: the all-months and January tests do not trim, the other months
                ' do; in every case the untrimmed value is what gets written.
                If Not String.IsNullOrEmpty(coverageAllMonths) Then
                    f1095C._12months_Offer_Coverage_ = coverageAllMonths
                End If
                If Not String.IsNullOrEmpty(coverageJan) Then
                    f1095C.Jan_Coverage_ = coverageJan
                End If
                If Not String.IsNullOrEmpty(coverageFeb.Trim()) Then
                    f1095C.Feb_Coverage_ = coverageFeb
                End If
                If Not String.IsNullOrEmpty(coverageMar.Trim()) Then
                    f1095C.Mar_Coverage_ = coverageMar
                End If
                If Not String.IsNullOrEmpty(coverageApril.Trim()) Then
                    f1095C.Apr_Coverage_ = coverageApril
                End If
                If Not String.IsNullOrEmpty(coverageMay.Trim()) Then
                    f1095C.May_Coverage_ = coverageMay
                End If
                If Not String.IsNullOrEmpty(coverageJune.Trim()) Then
                    f1095C.Jun_Coverage_ = coverageJune
                End If
                If Not String.IsNullOrEmpty(coverageJuly.Trim()) Then
                    f1095C.Jul_Coverage_ = coverageJuly
                End If
                If Not String.IsNullOrEmpty(coverageAug.Trim()) Then
                    f1095C.Aug_Coverage_ = coverageAug
                End If
                If Not String.IsNullOrEmpty(coverageSep.Trim()) Then
                    f1095C.Sept_Coverage_ = coverageSep
                End If
                If Not String.IsNullOrEmpty(coverageOct.Trim()) Then
                    f1095C.Oct_Coverage_ = coverageOct
                End If
                If Not String.IsNullOrEmpty(coverageNov.Trim()) Then
                    f1095C.Nov_Coverage_ = coverageNov
                End If
                If Not String.IsNullOrEmpty(coverageDec.Trim()) Then
                    f1095C.Dec_Coverage_ = coverageDec
                End If
                ' Contribution amounts pass through PrintTaxForms.GetNumber before being written;
                ' only empty cells are skipped, and a cell of spaces still reaches GetNumber.
                If Not String.IsNullOrEmpty(contributionAllMonths) Then
                    f1095C.Employee_Contr_12Months_ = PrintTaxForms _
                        .GetNumber(contributionAllMonths)
                End If
                If Not String.IsNullOrEmpty(contributionJan) Then
                    f1095C.Employee_Contr_Jan_ = PrintTaxForms.GetNumber(contributionJan)
                End If
                If Not String.IsNullOrEmpty(contributionFeb) Then
                    f1095C.Employee_Contr_Feb_ = PrintTaxForms.GetNumber(contributionFeb)
                End If
                If Not String.IsNullOrEmpty(contributionMar) Then
                    f1095C.Employee_Contr_Mar_ = PrintTaxForms.GetNumber(contributionMar)
                End If
                If Not String.IsNullOrEmpty(contributionApril) Then
                    f1095C.Employee_Contr_Apr_ = PrintTaxForms _
                        .GetNumber(contributionApril)
                End If
                If Not String.IsNullOrEmpty(contributionMay) Then
                    f1095C.Employee_Contr_May_ = PrintTaxForms.GetNumber(contributionMay)
                End If
                If Not String.IsNullOrEmpty(contributionJune) Then
                    f1095C.Employee_Contr_Jun_ = PrintTaxForms.GetNumber(contributionJune)
                End If
                If Not String.IsNullOrEmpty(contributionJuly) Then
                    f1095C.Employee_Contr_Jul_ = PrintTaxForms.GetNumber(contributionJuly)
                End If
                If Not String.IsNullOrEmpty(contributionAug) Then
                    f1095C.Employee_Contr_Aug_ = PrintTaxForms.GetNumber(contributionAug)
                End If
                If Not String.IsNullOrEmpty(contributionSep) Then
                    f1095C.Employee_Contr_Sept_ = PrintTaxForms.GetNumber(contributionSep)
                End If
                If Not String.IsNullOrEmpty(contributionOct) Then
                    f1095C.Employee_Contr_Oct_ = PrintTaxForms.GetNumber(contributionOct)
                End If
                If Not String.IsNullOrEmpty(contributionNov) Then
                    f1095C.Employee_Contr_Nov_ = PrintTaxForms.GetNumber(contributionNov)
                End If
                If Not String.IsNullOrEmpty(contributionDec) Then
                    f1095C.Employee_Contr_Dec_ = PrintTaxForms.GetNumber(contributionDec)
                End If
                ' The all-months section 4980H value goes to the Safe_Habor_Other_Relieve_
                ' property; the monthly values go to the Section_4980H_ month properties.
                If Not String.IsNullOrEmpty(section4980hAllMonths) Then
                    f1095C.Safe_Habor_Other_Relieve_ = section4980hAllMonths
                End If
                ' January is tested without trimming, while February through December are trimmed
                ' first, as with the coverage codes.
                If Not String.IsNullOrEmpty(section4980hJan) Then
                    f1095C.Section_4980H_Jan_ = section4980hJan
                End If
                If Not String.IsNullOrEmpty(section4980hFeb.Trim()) Then
                    f1095C.Section_4980H_Feb_ = section4980hFeb
                End If
                If Not String.IsNullOrEmpty(section4980hMar.Trim()) Then
                    f1095C.Section_4980H_Mar_ = section4980hMar
                End If
                If Not String.IsNullOrEmpty(section4980hApril.Trim()) Then
                    f1095C.Section_4980H_Apr_ = section4980hApril
                End If
                If Not String.IsNullOrEmpty(section4980hMay.Trim()) Then
                    f1095C.Section_4980H_May_ = section4980hMay
                End If
                If Not String.IsNullOrEmpty(section4980hJune.Trim()) Then
                    f1095C.Section_4980H_Jun_ = section4980hJune
                End If
                If Not String.IsNullOrEmpty(section4980hJuly.Trim()) Then
                    f1095C.Section_4980H_Jul_ = section4980hJuly
                End If
                If Not String.IsNullOrEmpty(section4980Aug.Trim()) Then
                    f1095C.Section_4980H_Aug_ = section4980Aug
                End If
                If Not String.IsNullOrEmpty(section4980Sep.Trim()) Then
                    f1095C.Section_4980H_Sept_ = section4980Sep
                End If
                If Not String.IsNullOrEmpty(section4980Oct.Trim()) Then
                    f1095C.Section_4980H_Oct_ = section4980Oct
                End If
                If Not String.IsNullOrEmpty(section4980Nov.Trim()) Then
                    f1095C.Section_4980H_Nov_ = section4980Nov
                End If
                If Not String.IsNullOrEmpty(section4980Dec.Trim()) Then
                    f1095C.Section_4980H_Dec_ = section4980Dec
                End If
                ' Zip codes by month: the all-months value is tested untrimmed and written to
                ' ZIP_code_, the monthly ones are tested trimmed.
                If Not String.IsNullOrEmpty(zipCodeAllMonths) Then
                    f1095C.ZIP_code_ = zipCodeAllMonths
                End If
                If Not String.IsNullOrEmpty(zipCodeJan.Trim()) Then
                    f1095C.Zip_code_january_ = zipCodeJan
                End If
                If Not String.IsNullOrEmpty(zipCodeFeb.Trim()) Then
                    f1095C.Zip_code_february_ = zipCodeFeb
                End If
                If Not String.IsNullOrEmpty(zipCodeMar.Trim()) Then
                    f1095C.Zip_code_march_ = zipCodeMar
                End If
                If Not String.IsNullOrEmpty(zipCodeApril.Trim()) Then
                    f1095C.Zip_code_april_ = zipCodeApril
                End If
                If Not String.IsNullOrEmpty(zipCodeMay.Trim()) Then
                    f1095C.Zip_code_may_ = zipCodeMay
                End If
                If Not String.IsNullOrEmpty(zipCodeJune.Trim()) Then
                    f1095C.Zip_code_june_ = zipCodeJune
                End If
                If Not String.IsNullOrEmpty(zipCodeJuly.Trim()) Then
                    f1095C.Zip_code_july_ = zipCodeJuly
                End If
                If Not String.IsNullOrEmpty(zipCodeAug.Trim()) Then
                    f1095C.Zip_code_aug_ = zipCodeAug
                End If
                If Not String.IsNullOrEmpty(zipCodeSep.Trim()) Then
                    f1095C.Zip_code_sept_ = zipCodeSep
                End If
                If Not String.IsNullOrEmpty(zipCodeOct.Trim()) Then
                    f1095C.Zip_code_oct_ = zipCodeOct
                End If
                If Not String.IsNullOrEmpty(zipCodeNov.Trim()) Then
                    f1095C.Zip_code_nov_ = zipCodeNov
                End If
                If Not String.IsNullOrEmpty(zipCodeDec.Trim()) Then
                    f1095C.Zip_code_dec_ = zipCodeDec
                End If

                ' 18
                Dim coverageStatus As Boolean = _dataset1.Tables(0).Rows(i)("IsCOVERAGE").ToString()
                ' IsCOVERAGE text is converted to Boolean with the same rules as IsCorrected, so
                ' an empty cell ends the batch; the flag is written for every form.
                f1095C.Covered_individuals_ = coverageStatus

                ' Covered individuals come from column groups L18 through L30 and go to slots 1
                ' through 13 on the form, slot number = column group minus 17, so L18 fills slot 1
                ' and L30 fills slot 13. Each group needs five name, TIN and birth-date columns
                ' plus thirteen Is-month columns in the row.
                covered18Fname = _dataset1.Tables(0).Rows(i)("L18_FirstName").ToString()
                covered18MInit = _dataset1.Tables(0).Rows(i)("L18_MI").ToString()
                covered18Lname = _dataset1.Tables(0).Rows(i)("L18_LastName").ToString()
                covered18Tin = _dataset1.Tables(0).Rows(i)("L18_TIN").ToString()
                covered18Dob = _dataset1.Tables(0).Rows(i)("L18_Dob").ToString()
                ' Name, initial, TIN and date of birth are each written only when non-blank after
                ' trimming, but the untrimmed text is what is written.
                If Not String.IsNullOrEmpty(covered18Fname.Trim()) Then
                    f1095C.Covered_FirstName1_ = covered18Fname
                End If
                If Not String.IsNullOrEmpty(covered18MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial1_ = covered18MInit
                End If
                If Not String.IsNullOrEmpty(covered18Lname.Trim()) Then
                    f1095C.Covered_LastName1_ = covered18Lname
                End If
                If Not String.IsNullOrEmpty(covered18Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN1_ = covered18Tin
                End If
                If Not String.IsNullOrEmpty(covered18Dob.Trim()) Then
                    f1095C.Covered_DOB1_ = covered18Dob
                End If

                ' The thirteen month flags for a slot are written as text with no emptiness check,
                ' so a slot with no person still receives "" or whatever the cells hold.
                f1095C.Covered_all_12_months1_ = _dataset1.Tables(0).Rows(i)("Is18AllMonths").ToString()
                f1095C.Jan1_ = _dataset1.Tables(0).Rows(i)("Is18Jan").ToString()
                f1095C.Feb1_ = _dataset1.Tables(0).Rows(i)("Is18Feb").ToString()
                f1095C.Mar1_ = _dataset1.Tables(0).Rows(i)("Is18Mar").ToString()
                f1095C.Apr1_ = _dataset1.Tables(0).Rows(i)("Is18April").ToString()
                f1095C.May1_ = _dataset1.Tables(0).Rows(i)("Is18May").ToString()
                f1095C.Jun1_ = _dataset1.Tables(0).Rows(i)("Is18June").ToString()
                f1095C.Jul1_ = _dataset1.Tables(0).Rows(i)("Is18July").ToString()
                f1095C.Aug1_ = _dataset1.Tables(0).Rows(i)("Is18Aug").ToString()
                f1095C.Sep1_ = _dataset1.Tables(0).Rows(i)("Is18Sep").ToString()
                f1095C.Oct1_ = _dataset1.Tables(0).Rows(i)("Is18Oct").ToString()
                f1095C.Nov1_ = _dataset1.Tables(0).Rows(i)("Is18Nov").ToString()
                f1095C.Dec1_ = _dataset1.Tables(0).Rows(i)("Is18Dec").ToString()
                ' 19
                covered19Fname = _dataset1.Tables(0).Rows(i)("L19_FirstName").ToString()
                ' Slot 2 is filled from the L19 columns and the Is19 flags, under the same rules
                ' as slot 1.
                covered19MInit = _dataset1.Tables(0).Rows(i)("L19_MI").ToString()
                covered19Lname = _dataset1.Tables(0).Rows(i)("L19_LastName").ToString()
                covered19Tin = _dataset1.Tables(0).Rows(i)("L19_TIN").ToString()
                covered19Dob = _dataset1.Tables(0).Rows(i)("L19_Dob").ToString()

                If Not String.IsNullOrEmpty(covered19Fname.Trim()) Then
                    f1095C.Covered_FirstName2_ = covered19Fname
                End If
                If Not String.IsNullOrEmpty(covered19MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial2_ = covered19MInit
                End If
                If Not String.IsNullOrEmpty(covered19Lname.Trim()) Then
                    f1095C.Covered_LastName2_ = covered19Lname
                End If
                If Not String.IsNullOrEmpty(covered19Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN2_ = covered19Tin
                End If
                If Not String.IsNullOrEmpty(covered19Dob.Trim()) Then
                    f1095C.Covered_DOB2_ = covered19Dob
                End If

                ' Flags for slot 2; note the month columns use full names for April, June and
                ' July, such as Is19April, unlike the zip code columns.
                f1095C.Covered_all_12_months2_ = _dataset1.Tables(0).Rows(i)("Is19AllMonths").ToString()
                f1095C.Jan2_ = _dataset1.Tables(0).Rows(i)("Is19Jan").ToString()
                f1095C.Feb2_ = _dataset1.Tables(0).Rows(i)("Is19Feb").ToString()
                f1095C.Mar2_ = _dataset1.Tables(0).Rows(i)("Is19Mar").ToString()
                f1095C.Apr2_ = _dataset1.Tables(0).Rows(i)("Is19April").ToString()
                f1095C.May2_ = _dataset1.Tables(0).Rows(i)("Is19May").ToString()
                f1095C.Jun2_ = _dataset1.Tables(0).Rows(i)("Is19June").ToString()
                f1095C.Jul2_ = _dataset1.Tables(0).Rows(i)("Is19July").ToString()
                f1095C.Aug2_ = _dataset1.Tables(0).Rows(i)("Is19Aug").ToString()
                f1095C.Sep2_ = _dataset1.Tables(0).Rows(i)("Is19Sep").ToString()
                f1095C.Oct2_ = _dataset1.Tables(0).Rows(i)("Is19Oct").ToString()
                f1095C.Nov2_ = _dataset1.Tables(0).Rows(i)("Is19Nov").ToString()
                f1095C.Dec2_ = _dataset1.Tables(0).Rows(i)("Is19Dec").ToString()
                ' 20
                covered20Fname = _dataset1.Tables(0).Rows(i)("L20_FirstName").ToString()
                ' Slot 3 takes the L20 columns (20 minus 17).
                covered20MInit = _dataset1.Tables(0).Rows(i)("L20_MI").ToString()
                covered20Lname = _dataset1.Tables(0).Rows(i)("L20_LastName").ToString()
                covered20Tin = _dataset1.Tables(0).Rows(i)("L20_TIN").ToString()
                covered20Dob = _dataset1.Tables(0).Rows(i)("L20_Dob").ToString()

                If Not String.IsNullOrEmpty(covered20Fname.Trim()) Then
                    f1095C.Covered_FirstName3_ = covered20Fname
                End If
                If Not String.IsNullOrEmpty(covered20MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial3_ = covered20MInit
                End If
                If Not String.IsNullOrEmpty(covered20Lname.Trim()) Then
                    f1095C.Covered_LastName3_ = covered20Lname
                End If
                If Not String.IsNullOrEmpty(covered20Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN3_ = covered20Tin
                End If
                If Not String.IsNullOrEmpty(covered20Dob.Trim()) Then
                    f1095C.Covered_DOB3_ = covered20Dob
                End If

                ' Every flag column for each slot from L18 to L30 must exist in the row; one
                ' missing name throws and loses the entire batch.
                f1095C.Covered_all_12_months3_ = _dataset1.Tables(0).Rows(i)("Is20AllMonths").ToString()
                f1095C.Jan3_ = _dataset1.Tables(0).Rows(i)("Is20Jan").ToString()
                f1095C.Feb3_ = _dataset1.Tables(0).Rows(i)("Is20Feb").ToString()
                f1095C.Mar3_ = _dataset1.Tables(0).Rows(i)("Is20Mar").ToString()
                f1095C.Apr3_ = _dataset1.Tables(0).Rows(i)("Is20April").ToString()
                f1095C.May3_ = _dataset1.Tables(0).Rows(i)("Is20May").ToString()
                f1095C.Jun3_ = _dataset1.Tables(0).Rows(i)("Is20June").ToString()
                f1095C.Jul3_ = _dataset1.Tables(0).Rows(i)("Is20July").ToString()
                f1095C.Aug3_ = _dataset1.Tables(0).Rows(i)("Is20Aug").ToString()
                f1095C.Sep3_ = _dataset1.Tables(0).Rows(i)("Is20Sep").ToString()
                f1095C.Oct3_ = _dataset1.Tables(0).Rows(i)("Is20Oct").ToString()
                f1095C.Nov3_ = _dataset1.Tables(0).Rows(i)("Is20Nov").ToString()
                f1095C.Dec3_ = _dataset1.Tables(0).Rows(i)("Is20Dec").ToString()
                ' 21
                covered21Fname = _dataset1.Tables(0).Rows(i)("L21_FirstName").ToString()
                ' Slot 4 takes the L21 columns.
                covered21MInit = _dataset1.Tables(0).Rows(i)("L21_MI").ToString()
                covered21Lname = _dataset1.Tables(0).Rows(i)("L21_LastName").ToString()
                covered21Tin = _dataset1.Tables(0).Rows(i)("L21_TIN").ToString()
                covered21Dob = _dataset1.Tables(0).Rows(i)("L21_Dob").ToString()

                If Not String.IsNullOrEmpty(covered21Fname.Trim()) Then
                    f1095C.Covered_FirstName4_ = covered21Fname
                End If
                If Not String.IsNullOrEmpty(covered21MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial4_ = covered21MInit
                End If
                If Not String.IsNullOrEmpty(covered21Lname.Trim()) Then
                    f1095C.Covered_LastName4_ = covered21Lname
                End If
                If Not String.IsNullOrEmpty(covered21Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN4_ = covered21Tin
                End If
                If Not String.IsNullOrEmpty(covered21Dob.Trim()) Then
                    f1095C.Covered_DOB4_ = covered21Dob
                End If
                ' Flags for slot 4 are copied as raw text; any conversion happens inside the form
                ' type's properties.
                f1095C.Covered_all_12_months4_ = _dataset1.Tables(0).Rows(i)("Is21AllMonths").ToString()
                f1095C.Jan4_ = _dataset1.Tables(0).Rows(i)("Is21Jan").ToString()
                f1095C.Feb4_ = _dataset1.Tables(0).Rows(i)("Is21Feb").ToString()
                f1095C.Mar4_ = _dataset1.Tables(0).Rows(i)("Is21Mar").ToString()
                f1095C.Apr4_ = _dataset1.Tables(0).Rows(i)("Is21April").ToString()
                f1095C.May4_ = _dataset1.Tables(0).Rows(i)("Is21May").ToString()
                f1095C.Jun4_ = _dataset1.Tables(0).Rows(i)("Is21June").ToString()
                f1095C.Jul4_ = _dataset1.Tables(0).Rows(i)("Is21July").ToString()
                f1095C.Aug4_ = _dataset1.Tables(0).Rows(i)("Is21Aug").ToString()
                f1095C.Sep4_ = _dataset1.Tables(0).Rows(i)("Is21Sep").ToString()
                f1095C.Oct4_ = _dataset1.Tables(0).Rows(i)("Is21Oct").ToString()
                f1095C.Nov4_ = _dataset1.Tables(0).Rows(i)("Is21Nov").ToString()
                f1095C.Dec4_ = _dataset1.Tables(0).Rows(i)("Is21Dec").ToString()
                ' 22
                covered22Fname = _dataset1.Tables(0).Rows(i)("L22_FirstName").ToString()
                ' Slot 5 takes the L22 columns.
                covered22MInit = _dataset1.Tables(0).Rows(i)("L22_MI").ToString()
                covered22Lname = _dataset1.Tables(0).Rows(i)("L22_LastName").ToString()
                covered22Tin = _dataset1.Tables(0).Rows(i)("L22_TIN").ToString()
                covered22Dob = _dataset1.Tables(0).Rows(i)("L22_Dob").ToString()

                If Not String.IsNullOrEmpty(covered22Fname.Trim()) Then
                    f1095C.Covered_FirstName5_ = covered22Fname
                End If
                If Not String.IsNullOrEmpty(covered22MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial5_ = covered22MInit
                End If
                If Not String.IsNullOrEmpty(covered22Lname.Trim()) Then
                    f1095C.Covered_LastName5_ = covered22Lname
                End If
                If Not String.IsNullOrEmpty(covered22Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN5_ = covered22Tin
                End If
                If Not String.IsNullOrEmpty(covered22Dob.Trim()) Then
                    f1095C.Covered_DOB5_ = covered22Dob
                End If
                ' Flags for slot 5, written even when its name fields were all blank.
                f1095C.Covered_all_12_months5_ = _dataset1.Tables(0).Rows(i)("Is22AllMonths").ToString()
                f1095C.Jan5_ = _dataset1.Tables(0).Rows(i)("Is22Jan").ToString()
                f1095C.Feb5_ = _dataset1.Tables(0).Rows(i)("Is22Feb").ToString()
                f1095C.Mar5_ = _dataset1.Tables(0).Rows(i)("Is22Mar").ToString()
                f1095C.Apr5_ = _dataset1.Tables(0).Rows(i)("Is22April").ToString()
                f1095C.May5_ = _dataset1.Tables(0).Rows(i)("Is22May").ToString()
                f1095C.Jun5_ = _dataset1.Tables(0).Rows(i)("Is22June").ToString()
                f1095C.Jul5_ = _dataset1.Tables(0).Rows(i)("Is22July").ToString()
                f1095C.Aug5_ = _dataset1.Tables(0).Rows(i)("Is22Aug").ToString()
                f1095C.Sep5_ = _dataset1.Tables(0).Rows(i)("Is22Sep").ToString()
                f1095C.Oct5_ = _dataset1.Tables(0).Rows(i)("Is22Oct").ToString()
                f1095C.Nov5_ = _dataset1.Tables(0).Rows(i)("Is22Nov").ToString()
                f1095C.Dec5_ = _dataset1.Tables(0).Rows(i)("Is22Dec").ToString()
                ' 23
                covered23Fname = _dataset1.Tables(0).Rows(i)("L23_FirstName").ToString()
                ' Slot 6 takes the L23 columns.
                covered23MInit = _dataset1.Tables(0).Rows(i)("L23_MI").ToString()
                covered23Lname = _dataset1.Tables(0).Rows(i)("L23_LastName").ToString()
                covered23Tin = _dataset1.Tables(0).Rows(i)("L23_TIN").ToString()
                covered23Dob = _dataset1.Tables(0).Rows(i)("L23_Dob").ToString()

                If Not String.IsNullOrEmpty(covered23Fname.Trim()) Then
                    f1095C.Covered_FirstName6_ = covered23Fname
                End If
                If Not String.IsNullOrEmpty(covered23MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial6_ = covered23MInit
                End If
                If Not String.IsNullOrEmpty(covered23Lname.Trim()) Then
                    f1095C.Covered_LastName6_ = covered23Lname
                End If
                If Not String.IsNullOrEmpty(covered23Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN6_ = covered23Tin
                End If
                If Not String.IsNullOrEmpty(covered23Dob.Trim()) Then
                    f1095C.Covered_DOB6_ = covered23Dob
                End If
                ' Flags for slot 6 from the Is23 columns.
                f1095C.Covered_all_12_months6_ = _dataset1.Tables(0).Rows(i)("Is23AllMonths").ToString()
                f1095C.Jan6_ = _dataset1.Tables(0).Rows(i)("Is23Jan").ToString()
                f1095C.Feb6_ = _dataset1.Tables(0).Rows(i)("Is23Feb").ToString()
                f1095C.Mar6_ = _dataset1.Tables(0).Rows(i)("Is23Mar").ToString()
                f1095C.Apr6_ = _dataset1.Tables(0).Rows(i)("Is23April").ToString()
                f1095C.May6_ = _dataset1.Tables(0).Rows(i)("Is23May").ToString()
                f1095C.Jun6_ = _dataset1.Tables(0).Rows(i)("Is23June").ToString()
                f1095C.Jul6_ = _dataset1.Tables(0).Rows(i)("Is23July").ToString()
                f1095C.Aug6_ = _dataset1.Tables(0).Rows(i)("Is23Aug").ToString()
                f1095C.Sep6_ = _dataset1.Tables(0).Rows(i)("Is23Sep").ToString()
                f1095C.Oct6_ = _dataset1.Tables(0).Rows(i)("Is23Oct").ToString()
                f1095C.Nov6_ = _dataset1.Tables(0).Rows(i)("Is23Nov").ToString()
                f1095C.Dec6_ = _dataset1.Tables(0).Rows(i)("Is23Dec").ToString()
                ' 24
                covered24Fname = _dataset1.Tables(0).Rows(i)("L24_FirstName").ToString()
                ' Slot 7 takes the L24 columns.
                covered24MInit = _dataset1.Tables(0).Rows(i)("L24_MI").ToString()
                covered24Lname = _dataset1.Tables(0).Rows(i)("L24_LastName").ToString()
                covered24Tin = _dataset1.Tables(0).Rows(i)("L24_TIN").ToString()
                covered24Dob = _dataset1.Tables(0).Rows(i)("L24_Dob").ToString()

                If Not String.IsNullOrEmpty(covered24Fname.Trim()) Then
                    f1095C.Covered_FirstName7_ = covered24Fname
                End If
                If Not String.IsNullOrEmpty(covered24MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial7_ = covered24MInit
                End If
                If Not String.IsNullOrEmpty(covered24Lname.Trim()) Then
                    f1095C.Covered_LastName7_ = covered24Lname
                End If
                If Not String.IsNullOrEmpty(covered24Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN7_ = covered24Tin
                End If
                If Not String.IsNullOrEmpty(covered24Dob.Trim()) Then
                    f1095C.Covered_DOB7_ = covered24Dob
                End If
                ' Flags for slot 7 from the Is24 columns.
                f1095C.Covered_all_12_months7_ = _dataset1.Tables(0).Rows(i)("Is24AllMonths").ToString()
                f1095C.Jan7_ = _dataset1.Tables(0).Rows(i)("Is24Jan").ToString()
                f1095C.Feb7_ = _dataset1.Tables(0).Rows(i)("Is24Feb").ToString()
                f1095C.Mar7_ = _dataset1.Tables(0).Rows(i)("Is24Mar").ToString()
                f1095C.Apr7_ = _dataset1.Tables(0).Rows(i)("Is24April").ToString()
                f1095C.May7_ = _dataset1.Tables(0).Rows(i)("Is24May").ToString()
                f1095C.Jun7_ = _dataset1.Tables(0).Rows(i)("Is24June").ToString()
                f1095C.Jul7_ = _dataset1.Tables(0).Rows(i)("Is24July").ToString()
                f1095C.Aug7_ = _dataset1.Tables(0).Rows(i)("Is24Aug").ToString()
                f1095C.Sep7_ = _dataset1.Tables(0).Rows(i)("Is24Sep").ToString()
                f1095C.Oct7_ = _dataset1.Tables(0).Rows(i)("Is24Oct").ToString()
                f1095C.Nov7_ = _dataset1.Tables(0).Rows(i)("Is24Nov").ToString()
                f1095C.Dec7_ = _dataset1.Tables(0).Rows(i)("Is24Dec").ToString()
                ' 25
                covered25Fname = _dataset1.Tables(0).Rows(i)("L25_FirstName").ToString()
                ' Slot 8 takes the L25 columns.
                covered25MInit = _dataset1.Tables(0).Rows(i)("L25_MI").ToString()
                covered25Lname = _dataset1.Tables(0).Rows(i)("L25_LastName").ToString()
                covered25Tin = _dataset1.Tables(0).Rows(i)("L25_TIN").ToString()
                covered25Dob = _dataset1.Tables(0).Rows(i)("L25_Dob").ToString()

                If Not String.IsNullOrEmpty(covered25Fname.Trim()) Then
                    f1095C.Covered_FirstName8_ = covered25Fname
                End If
                If Not String.IsNullOrEmpty(covered25MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial8_ = covered25MInit
                End If
                If Not String.IsNullOrEmpty(covered25Lname.Trim()) Then
                    f1095C.Covered_LastName8_ = covered25Lname
                End If
                If Not String.IsNullOrEmpty(covered25Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN8_ = covered25Tin
                End If
                If Not String.IsNullOrEmpty(covered25Dob.Trim()) Then
                    f1095C.Covered_DOB8_ = covered25Dob
                End If
                ' Flags for slot 8 from the Is25 columns.
                f1095C.Covered_all_12_months8_ = _dataset1.Tables(0).Rows(i)("Is25AllMonths").ToString()
                f1095C.Jan8_ = _dataset1.Tables(0).Rows(i)("Is25Jan").ToString()
                f1095C.Feb8_ = _dataset1.Tables(0).Rows(i)("Is25Feb").ToString()
                f1095C.Mar8_ = _dataset1.Tables(0).Rows(i)("Is25Mar").ToString()
                f1095C.Apr8_ = _dataset1.Tables(0).Rows(i)("Is25April").ToString()
                f1095C.May8_ = _dataset1.Tables(0).Rows(i)("Is25May").ToString()
                f1095C.Jun8_ = _dataset1.Tables(0).Rows(i)("Is25June").ToString()
                f1095C.Jul8_ = _dataset1.Tables(0).Rows(i)("Is25July").ToString()
                f1095C.Aug8_ = _dataset1.Tables(0).Rows(i)("Is25Aug").ToString()
                f1095C.Sep8_ = _dataset1.Tables(0).Rows(i)("Is25Sep").ToString()
                f1095C.Oct8_ = _dataset1.Tables(0).Rows(i)("Is25Oct").ToString()
                f1095C.Nov8_ = _dataset1.Tables(0).Rows(i)("Is25Nov").ToString()
                f1095C.Dec8_ = _dataset1.Tables(0).Rows(i)("Is25Dec").ToString()
                ' 26
                covered26Fname = _dataset1.Tables(0).Rows(i)("L26_FirstName").ToString()
                ' Slot 9 takes the L26 columns.
                covered26MInit = _dataset1.Tables(0).Rows(i)("L26_MI").ToString()
                covered26Lname = _dataset1.Tables(0).Rows(i)("L26_LastName").ToString()
                covered26Tin = _dataset1.Tables(0).Rows(i)("L26_TIN").ToString()
                covered26Dob = _dataset1.Tables(0).Rows(i)("L26_Dob").ToString()

                If Not String.IsNullOrEmpty(covered26Fname.Trim()) Then
                    f1095C.Covered_FirstName9_ = covered26Fname
                End If
                If Not String.IsNullOrEmpty(covered26MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial9_ = covered26MInit
                End If
                If Not String.IsNullOrEmpty(covered26Lname.Trim()) Then
                    f1095C.Covered_LastName9_ = covered26Lname
                End If
                If Not String.IsNullOrEmpty(covered26Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN9_ = covered26Tin
                End If
                If Not String.IsNullOrEmpty(covered26Dob.Trim()) Then
                    f1095C.Covered_DOB9_ = covered26Dob
                End If

                ' Flags for slot 9 from the Is26 columns.
                f1095C.Covered_all_12_months9_ = _dataset1.Tables(0).Rows(i)("Is26AllMonths").ToString()
                f1095C.Jan9_ = _dataset1.Tables(0).Rows(i)("Is26Jan").ToString()
                f1095C.Feb9_ = _dataset1.Tables(0).Rows(i)("Is26Feb").ToString()
                f1095C.Mar9_ = _dataset1.Tables(0).Rows(i)("Is26Mar").ToString()
                f1095C.Apr9_ = _dataset1.Tables(0).Rows(i)("Is26April").ToString()
                f1095C.May9_ = _dataset1.Tables(0).Rows(i)("Is26May").ToString()
                f1095C.Jun9_ = _dataset1.Tables(0).Rows(i)("Is26June").ToString()
                f1095C.Jul9_ = _dataset1.Tables(0).Rows(i)("Is26July").ToString()
                f1095C.Aug9_ = _dataset1.Tables(0).Rows(i)("Is26Aug").ToString()
                f1095C.Sep9_ = _dataset1.Tables(0).Rows(i)("Is26Sep").ToString()
                f1095C.Oct9_ = _dataset1.Tables(0).Rows(i)("Is26Oct").ToString()
                f1095C.Nov9_ = _dataset1.Tables(0).Rows(i)("Is26Nov").ToString()
                f1095C.Dec9_ = _dataset1.Tables(0).Rows(i)("Is26Dec").ToString()
                ' 27
                covered27Fname = _dataset1.Tables(0).Rows(i)("L27_FirstName").ToString()
                ' Slot 10 takes the L27 columns; from here the property suffix has two digits,
                ' such as Covered_FirstName10_.
                covered27MInit = _dataset1.Tables(0).Rows(i)("L27_MI").ToString()
                covered27Lname = _dataset1.Tables(0).Rows(i)("L27_LastName").ToString()
                covered27Tin = _dataset1.Tables(0).Rows(i)("L27_TIN").ToString()
                covered27Dob = _dataset1.Tables(0).Rows(i)("L27_Dob").ToString()

                If Not String.IsNullOrEmpty(covered27Fname.Trim()) Then
                    f1095C.Covered_FirstName10_ = covered27Fname
                End If
                If Not String.IsNullOrEmpty(covered27MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial10_ = covered27MInit
                End If
                If Not String.IsNullOrEmpty(covered27Lname.Trim()) Then
                    f1095C.Covered_LastName10_ = covered27Lname
                End If
                If Not String.IsNullOrEmpty(covered27Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN10_ = covered27Tin
                End If
                If Not String.IsNullOrEmpty(covered27Dob.Trim()) Then
                    f1095C.Covered_DOB10_ = covered27Dob
                End If
                ' Flags for slot 10 from the Is27 columns.
                f1095C.Covered_all_12_months10_ = _dataset1.Tables(0).Rows(i)("Is27AllMonths").ToString()
                f1095C.Jan10_ = _dataset1.Tables(0).Rows(i)("Is27Jan").ToString()
                f1095C.Feb10_ = _dataset1.Tables(0).Rows(i)("Is27Feb").ToString()
                f1095C.Mar10_ = _dataset1.Tables(0).Rows(i)("Is27Mar").ToString()
                f1095C.Apr10_ = _dataset1.Tables(0).Rows(i)("Is27April").ToString()
                f1095C.May10_ = _dataset1.Tables(0).Rows(i)("Is27May").ToString()
                f1095C.Jun10_ = _dataset1.Tables(0).Rows(i)("Is27June").ToString()
                f1095C.Jul10_ = _dataset1.Tables(0).Rows(i)("Is27July").ToString()
                f1095C.Aug10_ = _dataset1.Tables(0).Rows(i)("Is27Aug").ToString()
                f1095C.Sep10_ = _dataset1.Tables(0).Rows(i)("Is27Sep").ToString()
                f1095C.Oct10_ = _dataset1.Tables(0).Rows(i)("Is27Oct").ToString()
                f1095C.Nov10_ = _dataset1.Tables(0).Rows(i)("Is27Nov").ToString()
                f1095C.Dec10_ = _dataset1.Tables(0).Rows(i)("Is27Dec").ToString()
                ' 28
                covered28Fname = _dataset1.Tables(0).Rows(i)("L28_FirstName").ToString()
                ' Slot 11 takes the L28 columns.
                covered28MInit = _dataset1.Tables(0).Rows(i)("L28_MI").ToString()
                covered28Lname = _dataset1.Tables(0).Rows(i)("L28_LastName").ToString()
                covered28Tin = _dataset1.Tables(0).Rows(i)("L28_TIN").ToString()
                covered28Dob = _dataset1.Tables(0).Rows(i)("L28_Dob").ToString()

                If Not String.IsNullOrEmpty(covered28Fname.Trim()) Then
                    f1095C.Covered_FirstName11_ = covered28Fname
                End If
                If Not String.IsNullOrEmpty(covered28MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial11_ = covered28MInit
                End If
                If Not String.IsNullOrEmpty(covered28Lname.Trim()) Then
                    f1095C.Covered_LastName11_ = covered28Lname
                End If
                If Not String.IsNullOrEmpty(covered28Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN11_ = covered28Tin
                End If
                If Not String.IsNullOrEmpty(covered28Dob.Trim()) Then
                    f1095C.Covered_DOB11_ = covered28Dob
                End If
                ' Flags for slot 11 from the Is28 columns.
                f1095C.Covered_all_12_months11_ = _dataset1.Tables(0).Rows(i)("Is28AllMonths").ToString()
                f1095C.Jan11_ = _dataset1.Tables(0).Rows(i)("Is28Jan").ToString()
                f1095C.Feb11_ = _dataset1.Tables(0).Rows(i)("Is28Feb").ToString()
                f1095C.Mar11_ = _dataset1.Tables(0).Rows(i)("Is28Mar").ToString()
                f1095C.Apr11_ = _dataset1.Tables(0).Rows(i)("Is28April").ToString()
                f1095C.May11_ = _dataset1.Tables(0).Rows(i)("Is28May").ToString()
                f1095C.Jun11_ = _dataset1.Tables(0).Rows(i)("Is28June").ToString()
                f1095C.Jul11_ = _dataset1.Tables(0).Rows(i)("Is28July").ToString()
                f1095C.Aug11_ = _dataset1.Tables(0).Rows(i)("Is28Aug").ToString()
                f1095C.Sep11_ = _dataset1.Tables(0).Rows(i)("Is28Sep").ToString()
                f1095C.Oct11_ = _dataset1.Tables(0).Rows(i)("Is28Oct").ToString()
                f1095C.Nov11_ = _dataset1.Tables(0).Rows(i)("Is28Nov").ToString()
                f1095C.Dec11_ = _dataset1.Tables(0).Rows(i)("Is28Dec").ToString()
                ' 29
                covered29Fname = _dataset1.Tables(0).Rows(i)("L29_FirstName").ToString()
                ' Slot 12 takes the L29 columns.
                covered29MInit = _dataset1.Tables(0).Rows(i)("L29_MI").ToString()
                covered29Lname = _dataset1.Tables(0).Rows(i)("L29_LastName").ToString()
                covered29Tin = _dataset1.Tables(0).Rows(i)("L29_TIN").ToString()
                covered29Dob = _dataset1.Tables(0).Rows(i)("L29_Dob").ToString()

                If Not String.IsNullOrEmpty(covered29Fname.Trim()) Then
                    f1095C.Covered_FirstName12_ = covered29Fname
                End If
                If Not String.IsNullOrEmpty(covered29MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial12_ = covered29MInit
                End If
                If Not String.IsNullOrEmpty(covered29Lname.Trim()) Then
                    f1095C.Covered_LastName12_ = covered29Lname
                End If
                If Not String.IsNullOrEmpty(covered29Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN12_ = covered29Tin
                End If
                If Not String.IsNullOrEmpty(covered29Dob.Trim()) Then
                    f1095C.Covered_DOB12_ = covered29Dob
                End If
                ' Flags for slot 12 from the Is29 columns.
                f1095C.Covered_all_12_months12_ = _dataset1.Tables(0).Rows(i)("Is29AllMonths").ToString()
                f1095C.Jan12_ = _dataset1.Tables(0).Rows(i)("Is29Jan").ToString()
                f1095C.Feb12_ = _dataset1.Tables(0).Rows(i)("Is29Feb").ToString()
                f1095C.Mar12_ = _dataset1.Tables(0).Rows(i)("Is29Mar").ToString()
                f1095C.Apr12_ = _dataset1.Tables(0).Rows(i)("Is29April").ToString()
                f1095C.May12_ = _dataset1.Tables(0).Rows(i)("Is29May").ToString()
                f1095C.Jun12_ = _dataset1.Tables(0).Rows(i)("Is29June").ToString()
                f1095C.Jul12_ = _dataset1.Tables(0).Rows(i)("Is29July").ToString()
                f1095C.Aug12_ = _dataset1.Tables(0).Rows(i)("Is29Aug").ToString()
                f1095C.Sep12_ = _dataset1.Tables(0).Rows(i)("Is29Sep").ToString()
                f1095C.Oct12_ = _dataset1.Tables(0).Rows(i)("Is29Oct").ToString()
                f1095C.Nov12_ = _dataset1.Tables(0).Rows(i)("Is29Nov").ToString()
                f1095C.Dec12_ = _dataset1.Tables(0).Rows(i)("Is29Dec").ToString()
                ' 30
                covered30Fname = _dataset1.Tables(0).Rows(i)("L30_FirstName").ToString()
                ' Slot 13, the last, takes the L30 columns; a row with no L31 group means at most
                ' thirteen covered individuals per form.
                covered30MInit = _dataset1.Tables(0).Rows(i)("L30_MI").ToString()
                covered30Lname = _dataset1.Tables(0).Rows(i)("L30_LastName").ToString()
                covered30Tin = _dataset1.Tables(0).Rows(i)("L30_TIN").ToString()
                covered30Dob = _dataset1.Tables(0).Rows(i)("L30_Dob").ToString()

                If Not String.IsNullOrEmpty(covered30Fname.Trim()) Then
                    f1095C.Covered_FirstName13_ = covered30Fname
                End If
                If Not String.IsNullOrEmpty(covered30MInit.Trim()) Then
                    f1095C.Covered_MiddleInitial13_ = covered30MInit
                End If
                If Not String.IsNullOrEmpty(covered30Lname.Trim()) Then
                    f1095C.Covered_LastName13_ = covered30Lname
                End If
                If Not String.IsNullOrEmpty(covered30Tin.Trim()) Then
                    f1095C.Covered_SSN_TIN13_ = covered30Tin
                End If
                If Not String.IsNullOrEmpty(covered30Dob.Trim()) Then
                    f1095C.Covered_DOB13_ = covered30Dob
                End If
                ' Flags for slot 13 from the Is30 columns complete the form object.
                f1095C.Covered_all_12_months13_ = _dataset1.Tables(0).Rows(i)("Is30AllMonths").ToString()
                f1095C.Jan13_ = _dataset1.Tables(0).Rows(i)("Is30Jan").ToString()
                f1095C.Feb13_ = _dataset1.Tables(0).Rows(i)("Is30Feb").ToString()
                f1095C.Mar13_ = _dataset1.Tables(0).Rows(i)("Is30Mar").ToString()
                f1095C.Apr13_ = _dataset1.Tables(0).Rows(i)("Is30April").ToString()
                f1095C.May13_ = _dataset1.Tables(0).Rows(i)("Is30May").ToString()
                f1095C.Jun13_ = _dataset1.Tables(0).Rows(i)("Is30June").ToString()
                f1095C.Jul13_ = _dataset1.Tables(0).Rows(i)("Is30July").ToString()
                f1095C.Aug13_ = _dataset1.Tables(0).Rows(i)("Is30Aug").ToString()
                f1095C.Sep13_ = _dataset1.Tables(0).Rows(i)("Is30Sep").ToString()
                f1095C.Oct13_ = _dataset1.Tables(0).Rows(i)("Is30Oct").ToString()
                f1095C.Nov13_ = _dataset1.Tables(0).Rows(i)("Is30Nov").ToString()
                f1095C.Dec13_ = _dataset1.Tables(0).Rows(i)("Is30Dec").ToString()
                ' end form

                results.Add(f1095C)
                ' Called once per completed form, so a large batch triggers it once per row.
                MyMsg.FlushMemory()
            Next

            ' On success the list holds exactly numberOfForms objects, in the same order as the
            ' snapshot rows.
            Return results
        Catch ex As Exception
            ' The failure is logged under the "1095-C" label with the message, stack trace and
            ' inner message, or "" when there is no inner exception; returning Nothing drops every
            ' form already built, and Efile1095C responds by retrying once.
            BaseExcelExport.WriteLog("1095-C", ex.Message, ex.StackTrace, If(ex.InnerException Is Nothing, "",
                ex.InnerException.Message))
            Return Nothing
        End Try
    End Function

End Class
