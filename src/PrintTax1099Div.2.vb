' Gathers 1099-DIV rows and turns them into printed forms or PDF files.
' PopulateRecipientsForPrinting fills two list boxes with a filer's unprinted and printed
' recipients, and SetPrinted99Div and SetNotPrinted99Div move one recipient between those two
' states. Prepare1099Div adds each chosen recipient's rows, with tax ids decrypted, to the shared
' table Dt. Combined1099Div collects rows in Dt2 so that PrintTotal can append one summary row to
' Dt, and PrintLast4Ssn and PrintOnSecondForm adjust Dt before output. Print1099Div copies Dt,
' empties it, maps each row through GetTaxData into form objects, and then either prints them or
' writes a PDF to the temp folder and opens it. Dt and BPrintError are Shared, so rows gathered
' through one instance are seen and cleared by every other instance.
Imports System.IO
Imports System.Threading
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

''' <summary>
''' Print state builds up in Dt across several calls. Callers fill it with Prepare1099Div,
''' PrintTotal and PrintOnSecondForm, and Print1099Div then consumes and empties it.
''' </summary>
Public Class PrintTax1099Div : Inherits BaseVM
    ''' <summary>
    ''' Every query and update method below goes through this host, so those methods need an
    ''' instance built with the MdiHostVm constructor.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    ''' <summary>
    ''' Print1099Div rebuilds this on each call to hold a copy of Dt. GetTaxData reads its first
    ''' table, so it must be set before GetTaxData runs.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by all instances. It holds the rows to print, one per form. Print1099Div empties it
    ''' on both success and failure.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Holds only the latest query result of Combined1099Div until that result is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows across Combined1099Div calls so PrintTotal can sum them. PrintTotal clears it
    ''' only after it passes its two early exits.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Each Prepare1099Div call replaces this with the query result, and Print1099Div clears it
    ''' again.
    ''' </summary>
    Protected DtListBox As New DataTable
    ''' <summary>
    ''' This table and the next one hold the rows bound to the top list (not printed) and the bottom
    ''' list (printed). Each PopulateRecipientsForPrinting call replaces both.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared flag set when a print fails. The next Print1099Div call sees it, resets it, clears
    ''' the gathered rows and returns without printing, so only that one call is skipped.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' This is the only constructor that sets _currMdiHostVm.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Sets CurrFilerVm only and leaves _currMdiHostVm unset.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' No rule is checked here, so callers always get an empty dictionary.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Runs two queries for the filer id. The first finds rows with IsPrinted = 0 and binds them to
    ''' lstTop; the second finds rows with IsPrinted = 1 and binds them to lstBottom. Both queries
    ''' filter on the corrected flag and, unless isEfiled is 2, on IsEfile. The decrypted tax id is
    ''' put into each display string in place, and errors go to a message box. The returned string
    ''' is always empty.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstBottom As ListBox,
                                                      ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String,
                                                      ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim strSql As String
        Dim strResult As String = String.Empty
        Try
            Dim strExtraSpace As String
            Dim orderstring As String = String.Empty
            strExtraSpace = PrintTaxForms.ExtraSpaces
            ' Maps the sort choice to an ORDER BY clause. Any other value leaves orderstring
            ' empty, so no ORDER BY is added.
            If sorting = "Select Sort Option" Then
                orderstring = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                orderstring = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                orderstring = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                orderstring = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                orderstring = " ORDER BY bus.EntityName2"
            End If
            ' This table name is reused in every clause of both queries below.
            Dim strtable As String = "IrsFormData1099Div"
            If strtable = String.Empty Then Return strResult
            ' Builds one display string per recipient with || concatenation, in this order: tax
            ' id, ' - ', last, first and middle names, entity name, the padding from
            ' PrintTaxForms.ExtraSpaces, and ClientId. IfNull turns a missing name part into empty
            ' text, so one null part does not make the whole string null.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " +
                            " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & strExtraSpace & "' || " & strtable & ".ClientId as TaxIdAndEntityName " +
                     " From BusinessEntity bus, Recipient recip, " & strtable & " where recip.RecipientEntityId = bus.Id And " + strtable + ".RecipientId = recip.Id  And " + strtable + ".IsPrinted = 0 and recip.FilerId = " & id
            ' Corrected and original forms are listed separately; only rows whose IsCorrected
            ' matches the flag appear.
            If isCorrected Then
                strSql &= " And " + strtable + ".IsCorrected = 1 "
            Else
                strSql &= " And " + strtable + ".IsCorrected = 0 "
            End If
            ' An isEfiled value of 2 drops the IsEfile filter, so e-filed and non-e-filed rows
            ' both appear; any other value must equal the stored IsEfile. The ORDER BY goes last
            ' in both branches because it has to follow every WHERE condition.
            If isEfiled <> 2 Then
                strSql &= " And " + strtable + ".IsEfile = " & isEfiled & " " & orderstring
            Else
                strSql &= orderstring
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)
            ' Each display string begins with the encrypted tax id. Its first 24 characters are
            ' decrypted and substituted back. Double spaces then collapse in non-overlapping
            ' pairs, so the two spaces before the entity name become one and three spaces become
            ' two.
            For j As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1

                Dim encryptTaxIdtoSearch As String = DtNotPrintRecipients.Rows(j).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptTaxId = DataEncryption.Decrypt(encryptTaxIdtoSearch)
                DtNotPrintRecipients.Rows(j).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(j).Item("TaxIdAndEntityName").ToString().Replace(encryptTaxIdtoSearch, decryptTaxId).Replace("  ", " ")
            Next

            ' The table is placed in a DataSet so the printed-recipient table can later be added
            ' to the same set as Tables(1). The BindingSource lets the filter and sort be changed
            ' without running the query again.
            Dim notPrintedRecipientsDataSet As New DataSet
            notPrintedRecipientsDataSet.Tables.Add(DtNotPrintRecipients)
            Dim notPrintedRecipientsBs = New BindingSource
            notPrintedRecipientsBs.DataSource = notPrintedRecipientsDataSet.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = notPrintedRecipientsBs
            ' Clears the selection that binding makes by default, so no recipient starts out
            ' selected.
            lstTop.SelectedIndex = -1
            ' The search text filters the top list only when searchtop is True, and the
            ' placeholder prompt counts as no search. Single quotes are doubled so they stay
            ' literal inside the Like pattern; for example, O'Neil becomes O''Neil.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                notPrintedRecipientsBs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                notPrintedRecipientsBs.RemoveFilter()
            End If
            ' For TIN or the default choice, the list is also sorted on the display text, which
            ' now begins with the decrypted tax id. The SQL ORDER BY on bus.TaxId sorted the
            ' stored encrypted values.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then notPrintedRecipientsBs.Sort = "TaxIdAndEntityName ASC"

            ' Same query as above, but for recipients already printed (IsPrinted = 1); its rows
            ' feed the bottom list.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' || " +
                     " IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & strExtraSpace & "' || " & strtable & ".ClientId as TaxIdAndEntityName " +
                     " From BusinessEntity bus, Recipient recip, " & strtable & " where recip.RecipientEntityId = bus.Id And " +
                     " " + strtable + ".RecipientId = recip.Id  And " + strtable + ".IsPrinted = 1 and recip.FilerId = " & id
            If isCorrected Then
                strSql &= " And " + strtable + ".IsCorrected = 1 "
            Else
                strSql &= " And " + strtable + ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                strSql &= " And " + strtable + ".IsEfile = " & isEfiled & " " & orderstring
            Else
                strSql &= orderstring
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)
            For j As Integer = 0 To DtPrintedRecipients.Rows.Count - 1

                Dim encryptTaxIdtoSearch As String = DtPrintedRecipients.Rows(j).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptTaxId = DataEncryption.Decrypt(encryptTaxIdtoSearch)
                DtPrintedRecipients.Rows(j).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(j).Item("TaxIdAndEntityName").ToString().Replace(encryptTaxIdtoSearch, decryptTaxId).Replace("  ", " ")
            Next
            ' Added as the second table of the same DataSet, so Tables(1) below refers to this
            ' table.
            notPrintedRecipientsDataSet.Tables.Add(DtPrintedRecipients)
            Dim printedRecipientsBs = New BindingSource
            printedRecipientsBs.DataSource = notPrintedRecipientsDataSet.Tables(1)
            lstBottom.ValueMember = "Id"
            lstBottom.DisplayMember = "TaxIdAndEntityName"
            lstBottom.DataSource = printedRecipientsBs
            lstBottom.SelectedIndex = -1
            ' The bottom list is filtered only when searchtop is False, so a search applies to one
            ' list at a time.
            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                printedRecipientsBs.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                printedRecipientsBs.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then printedRecipientsBs.Sort = "TaxIdAndEntityName ASC"
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Marks one recipient's 1099-DIV row for transaction id trans as printed. id must parse as a
    ''' Long, so non-numeric input fails before any SQL is sent. The error message is returned on
    ''' failure, and an empty string means success.
    ''' </summary>
    Public Function SetPrinted99Div(ByRef id As String, ByRef trans As String) As String
        Dim strSql As String
        Try
            strSql = "UPDATE IrsFormData1099Div SET IsPrinted = 1 "
            ' The parsed number is formatted again with the invariant culture, so the SQL literal
            ' contains plain digits. trans is quoted, with any single quotes doubled.
            strSql = strSql + "WHERE RecipientId = " + Long.Parse(id, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " And ClientId = '" + Replace(trans, "'", "''") + "'"
            _currMdiHostVm.UpdateDetails(strSql)

        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Sets the row back to IsPrinted = 0, so the recipient returns to the top list on the next
    ''' PopulateRecipientsForPrinting call. It uses the same return convention as SetPrinted99Div.
    ''' </summary>
    Public Function SetNotPrinted99Div(ByRef id As String, ByRef trans As String) As String
        Dim strSql As String
        Try
            strSql = "UPDATE IrsFormData1099Div SET IsPrinted = 0 "
            strSql = strSql + "WHERE RecipientId = " + Long.Parse(id, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " And ClientId = '" + Replace(trans, "'", "''") + "'"
            _currMdiHostVm.UpdateDetails(strSql)

        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Looks up the view rows for one payer, payee and transaction. It decrypts the recipient and
    ''' payer tax ids, normalizes Canadian provinces and merges the rows into Dt. Callers run it
    ''' once per chosen recipient before Print1099Div, and each call adds to Dt.
    ''' </summary>
    Public Sub Prepare1099Div(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim strSql As String
        Try
            Dim strZip As String
            Dim strState As String
            strSql = "select * from viewForm1099divPerRecipientPerFiler "
            ' The payer and payee ids are parsed as Long, so non-numeric input throws and is
            ' shown, leaving Dt unchanged.
            strSql = strSql + "Where CompFedId = " + Long.Parse(payerId, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " AND PERSID = " + Long.Parse(payeeId, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"


            DtListBox = _currMdiHostVm.GetDetails(strSql)
            For i As Integer = 0 To DtListBox.Rows.Count - 1
                DtListBox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListBox.Rows(i)("R_SSN").ToString())
                DtListBox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListBox.Rows(i)("FEDERALID").ToString())
                ' The first two characters of RecZip serve as a country code. Only 'CA' changes
                ' anything: the state is passed through BaseIrsFormVm.ValidCanadaProvince, while
                ' other codes and blank zips leave RecState as it is.
                strZip = DtListBox.Rows(i)("RecZip").ToString()
                If Not String.IsNullOrEmpty(strZip.Trim) Then
                    strZip = StringUtil.GetLeft(strZip, 2)
                    If strZip = "CA" Then
                        strState = DtListBox.Rows(i)("RecState").ToString()
                        DtListBox.Rows(i)("RecState") = BaseIrsFormVm.ValidCanadaProvince(strState)
                    End If
                End If
            Next
            ' Merge is used instead of assignment so rows from earlier calls stay in Dt. The first
            ' merge into an empty Dt also brings the columns that PrintTotal and PrintOnSecondForm
            ' need for NewRow.
            Dt.Merge(DtListBox)
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Masks R_SSN in every Dt row and keeps only the last four characters. An 11-character
    ''' '123-45-6789' becomes '***-**-6789', and a 10-character '12-3456789' becomes '**-***6789'.
    ''' Any other length, or a value starting with '000' (11 characters) or '00' (10 characters),
    ''' becomes empty. Errors are dropped without a message.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim strRecpSSN As String
            Dim strSSN As String = String.Empty
            For j As Integer = 0 To Dt.Rows.Count - 1
                strSSN = String.Empty
                strRecpSSN = Dt.Rows(j)("R_SSN").ToString()
                If Len(strRecpSSN) = 11 AndAlso strRecpSSN.Substring(0, 3) <> "000" Then
                    strSSN = "***-**-" + StringUtil.GetRight(strRecpSSN, 4)
                ElseIf Len(strRecpSSN) = 10 AndAlso strRecpSSN.Substring(0, 2) <> "00" Then
                    strSSN = "**-***" + StringUtil.GetRight(strRecpSSN, 4)
                End If
                Dt.Rows(j)("R_SSN") = strSSN
            Next
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Gathers one payer/payee/transaction's view rows into Dt2 for the totals row. A transId of
    ''' "99" adds nothing here, and that same value is the one PrintTotal requires. Tax ids are not
    ''' decrypted, because PrintTotal reads only the payer name and amount columns.
    ''' </summary>
    Public Sub Combined1099Div(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim strSql As String
        Try

            If transId <> "99" Then
                strSql = "select * from viewForm1099divPerRecipientPerFiler "
                strSql = strSql + "Where CompFedId = " + Long.Parse(payerId, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " AND PERSID = " + Long.Parse(payeeId, Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtWorking = _currMdiHostVm.GetDetails(strSql)
                Dt2.Merge(DtWorking)

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Appends one summary row to Dt from all rows gathered in Dt2. The row takes the payer name
    ''' from the first row, the recipient count in the address line, and the SUM of each amount
    ''' column. It runs only when Dt2 has rows and transid is "99"; otherwise Dt2 is kept for later
    ''' calls.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        Dim Dt2Clone As DataTable
        Dim strPayerName As String
        Dim strCount As String

        If Dt2.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub

        ' Sums are taken on a copy, and Dt2 is cleared in Finally, so the next payer starts empty
        ' even if summing fails.
        Dt2Clone = Dt2.Copy
        Try
            strPayerName = Dt2Clone.Rows(0)("P_NAME").ToString + " " + Dt2Clone.Rows(0)("P_NAME2").ToString
            strCount = Dt2Clone.Rows.Count.ToString
            ' Compute skips null values and returns DBNull when none are left, and DBNull's text
            ' is empty; the checks below use that to leave such columns unset. For example, rows
            ' holding 10, 20 and null give '30'.
            Dim amtTotalDividends As String = Dt2Clone.Compute("SUM(AmtTotalDividends)", "").ToString()
            Dim amtQualifiedDividends As String = Dt2Clone.Compute("SUM(AmtQualifiedDividends)", "").ToString()
            Dim amtTotalCapital As String = Dt2Clone.Compute("SUM(AmtTotalCapital)", "").ToString()
            Dim amtSec1250Gain As String = Dt2Clone.Compute("SUM(AmtSec1250Gain)", "").ToString()
            Dim amtSec1202Gain As String = Dt2Clone.Compute("SUM(AmtSec1202Gain)", "").ToString()
            Dim amtCollectibles As String = Dt2Clone.Compute("SUM(AmtCollectibles)", "").ToString()
            Dim amtNonDividend As String = Dt2Clone.Compute("SUM(AmtNonDividend)", "").ToString()
            Dim amtFederalTax As String = Dt2Clone.Compute("SUM(AmtFederalTax)", "").ToString()
            Dim amtExpenses As String = Dt2Clone.Compute("SUM(AmtExpenses)", "").ToString()
            Dim amtForeignTax As String = Dt2Clone.Compute("SUM(AmtForeignTax)", "").ToString()
            Dim amtCashLiquidation As String = Dt2Clone.Compute("SUM(AmtCashLiquidation)", "").ToString()
            Dim amtNonCashLiquidation As String = Dt2Clone.Compute("SUM(AmtNonCashLiquidation)", "").ToString()
            Dim amtExemptInterest As String = Dt2Clone.Compute("SUM(AmtExemptInterest)", "").ToString()
            Dim amtBondInterest As String = Dt2Clone.Compute("SUM(AmtBondInterest)", "").ToString()
            Dim stateFedTaxWithheld1 As String = Dt2Clone.Compute("SUM(StateTaxWithheld1)", "").ToString()
            Dim stateFedTaxWithheld2 As String = Dt2Clone.Compute("SUM(StateTaxWithheld2)", "").ToString()
            Dim amtSection199A As String = Dt2Clone.Compute("SUM(AmtSection199A)", "").ToString()
            Dim amtSection897Ord As String = Dt2Clone.Compute("SUM(AmtSec897Ordinary)", "").ToString()
            Dim amtSection897Capital As String = Dt2Clone.Compute("SUM(AmtSec897Capital)", "").ToString()

            Dim newrowToAdd As DataRow = Dt.NewRow()
            ' Both payer name lines go into P_NAME, and P_NAME2 is blanked, so the full name
            ' prints once.
            newrowToAdd("P_NAME") = strPayerName.Trim
            newrowToAdd("P_NAME2") = String.Empty
            ' The recipient count goes into the first address line so it appears on the form. Five
            ' gathered rows give PrintTaxForms.NumberOfRecipients followed by ' 5'.
            newrowToAdd("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients + " " + strCount

            If amtTotalDividends <> "" Then newrowToAdd("AmtTotalDividends") = amtTotalDividends
            If amtQualifiedDividends <> "" Then newrowToAdd("AmtQualifiedDividends") = amtQualifiedDividends
            If amtTotalCapital <> "" Then newrowToAdd("AmtTotalCapital") = amtTotalCapital
            If amtSec1250Gain <> "" Then newrowToAdd("AmtSec1250Gain") = amtSec1250Gain
            If amtSec1202Gain <> "" Then newrowToAdd("AmtSec1202Gain") = amtSec1202Gain
            If amtCollectibles <> "" Then newrowToAdd("AmtCollectibles") = amtCollectibles
            If amtNonDividend <> "" Then newrowToAdd("AmtNonDividend") = amtNonDividend
            If amtFederalTax <> "" Then newrowToAdd("AmtFederalTax") = amtFederalTax
            If amtExpenses <> "" Then newrowToAdd("AmtExpenses") = amtExpenses
            If amtForeignTax <> "" Then newrowToAdd("AmtForeignTax") = amtForeignTax
            If amtCashLiquidation <> "" Then newrowToAdd("AmtCashLiquidation") = amtCashLiquidation
            If amtNonCashLiquidation <> "" Then newrowToAdd("AmtNonCashLiquidation") = amtNonCashLiquidation
            If amtExemptInterest <> "" Then newrowToAdd("AmtExemptInterest") = amtExemptInterest
            If amtBondInterest <> "" Then newrowToAdd("AmtBondInterest") = amtBondInterest
            If stateFedTaxWithheld1 <> "" Then newrowToAdd("StateTaxWithheld1") = stateFedTaxWithheld1
            If stateFedTaxWithheld2 <> "" Then newrowToAdd("StateTaxWithheld2") = stateFedTaxWithheld2
            If amtSection199A <> "" Then newrowToAdd("AmtSection199A") = amtSection199A
            If amtSection897Ord <> "" Then newrowToAdd("AmtSec897Ordinary") = amtSection897Ord
            If amtSection897Capital <> "" Then newrowToAdd("AmtSec897Capital") = amtSection897Capital
            ' The totals row is marked void. All four flags are set because GetTaxData converts
            ' them with CBool, and the empty text of an unset column does not convert.
            newrowToAdd("IsVoid") = True
            newrowToAdd("IsCorrected") = False
            newrowToAdd("FATCA") = False
            newrowToAdd("TIN_2") = False
            Dt.Rows.Add(newrowToAdd)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            Dt2Clone.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts an empty row at position 0 of Dt, so the first form output carries no data, then
    ''' sets PrintIndex to 1 for Print1099Div. TwoUpKeepPrint makes that empty form non-void, and
    ''' TwoUpVoidPrint makes it void. Errors are dropped without a message.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef addPrint As String)
        Try
            Dim addPrintPayer As Integer = 0
            Dim newrowToAdd As DataRow = Dt.NewRow()
            If addPrint = PrintTaxForms.TwoUpKeepPrint Then
                newrowToAdd("IsVoid") = False
            ElseIf addPrint = PrintTaxForms.TwoUpVoidPrint Then
                newrowToAdd("IsVoid") = True
            End If
            ' These flags must hold booleans because GetTaxData reads them with CBool.
            newrowToAdd("FATCA") = False
            newrowToAdd("TIN_2") = False
            newrowToAdd("IsCorrected") = False
            Dt.Rows.InsertAt(newrowToAdd, addPrintPayer)
            PrintTaxForms.PrintIndex = 1
        Catch ex As Exception
            Exit Sub
        End Try
    End Sub

#Region "1099-DIV Copy A, B, 1, 2"

    ''' <summary>
    ''' Prints or views one copy (A, B, 1 or 2) for every row gathered in Dt. Dt is copied and then
    ''' emptied at the start, so a second call without new gathering has no rows to map. An output
    ''' of "View" writes a PDF, and any other value prints directly.
    ''' </summary>
    Public Sub Print1099Div(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String)
        Dim FylNam As String
        Dim newFylNam As String

        ' All three form objects are created up front; copies 1 and 2 both use the third one.
        Dim objPrintCopyA As New FireFormPDF.Forms2026.Print_5130_1099DIV_2026_OUTPUT()
        Dim objPrintCopyB As New FireFormPDF.Forms2026.Print_5131_1099DIV_2026_OUTPUT()
        Dim objPrintCopyC1 As New FireFormPDF.Forms2026.Print_5132_1099DIV_2026_Copy2_1_Output()

        If BPrintError Then
            BPrintError = False
            DtListBox.Clear()
            Dt.Clear()
            Exit Sub
        End If
        Try
            Dim YearForm As Integer = 4
            ' A fresh DataSet holding a copy of Dt lets Dt be cleared at once while GetTaxData
            ' still reads the rows.
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            Dim DT1 = Dt.Copy
            _dataset1.Tables.Add(DT1)
            ' Margins arrive as text. CInt rounds to the nearest even value on a tie, so '2.5'
            ' gives 2 and '3.5' gives 4, and it throws on non-numeric text, which the outer Catch
            ' handles.
            Dim leftadjust As Integer = CInt(leftright)
            Dim topAdjust As Integer = CInt(topmargin)

            DtListBox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            Dim numberOfForms As Integer = _dataset1.Tables(0).Rows.Count
            Dim taxDataArray As List(Of Object) = GetTaxData(numberOfForms, copy)

            ' The left/right adjustment becomes the x offset and the top margin the y offset; the
            ' size offset stays zero.
            Dim parameters As FireFormPDF.PrintParameters = New FireFormPDF.PrintParameters With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(leftadjust, topAdjust),
                .PrePrintedSizeOffset = New Point(0, 0)
                }
            With parameters
                ' With PrintIndex 0, both year fields (the names from GetPrintIndex0 and
                ' GetPrintIndex1) are filled. After PrintOnSecondForm sets it to 1, only the
                ' GetPrintIndex1 field is filled, and nothing here sets it back.
                If PrintTaxForms.PrintIndex = 0 Then
                    .DefaultData.Add(New FireFormPDF.FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex0(), .Value = PrintTaxForms.GetYearFormat(YearForm)})
                    .DefaultData.Add(New FireFormPDF.FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex1(), .Value = PrintTaxForms.GetYearFormat(YearForm)})
                Else
                    .DefaultData.Add(New FireFormPDF.FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndex1(), .Value = PrintTaxForms.GetYearFormat(YearForm)})
                End If
            End With
            ' A copy value other than A, B, 1 or 2 produces nothing in either branch.
            If output = "View" Then
                If copy = "A" Then
                    Try
                        FylNam = "DIV_Copy_A.PDF"
                        ' The PDF is written to TempFolderPath under the name
                        ' PrintTaxForms.FileExistIncrementer returns for the base name, and
                        ' WebApiCall.OpenSite is given that name.
                        newFylNam = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, FylNam))
                        Using PrintdMemoryStream As Stream = objPrintCopyA.PrintToPDF(taxDataArray, parameters)
                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, newFylNam))
                                ' Pausing for 500 milliseconds to ensure the file is ready for copying.
                                Thread.Sleep(500)
                                ' Copy the bytes of the stream to the file
                                PrintdMemoryStream.Seek(0, SeekOrigin.Begin)
                                ' CopyTo starts from the stream's current position, which is why
                                ' the stream is rewound first.
                                PrintdMemoryStream.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using
                        ' Open the file
                        WebApiCall.OpenSite(newFylNam)
                    Catch ex As Exception
                        ' A view failure is reported here per copy and does not set BPrintError or
                        ' reach the outer Catch.
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    Try
                        FylNam = "DIV_Copy_B.PDF"
                        newFylNam = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, FylNam))
                        Using printdMemoryStream As Stream = objPrintCopyB.PrintToPDF(taxDataArray, parameters)
                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, newFylNam))
                                ' Pausing for 500 milliseconds to ensure the file is ready for copying.
                                Thread.Sleep(500)
                                ' Copy the bytes of the stream to the file
                                printdMemoryStream.Seek(0, SeekOrigin.Begin)
                                printdMemoryStream.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using
                        ' Open the file
                        WebApiCall.OpenSite(newFylNam)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                ' Copies 1 and 2 go through the same form object and differ only in the file name.
                If copy = "1" Then
                    Try
                        FylNam = "DIV_Copy_1.PDF"
                        newFylNam = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, FylNam))
                        Using printdMemoryStream As Stream = objPrintCopyC1.PrintToPDF(taxDataArray, parameters)
                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, newFylNam))
                                ' Pausing for 500 milliseconds to ensure the file is ready for copying.
                                Thread.Sleep(500)
                                ' Copy the bytes of the stream to the file
                                printdMemoryStream.Seek(0, SeekOrigin.Begin)
                                printdMemoryStream.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using
                        ' Open the file
                        WebApiCall.OpenSite(newFylNam)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "2" Then
                    Try
                        FylNam = "DIV_Copy_2.PDF"
                        newFylNam = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, FylNam))
                        Using printdMemoryStream As Stream = objPrintCopyC1.PrintToPDF(taxDataArray, parameters)
                            Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, newFylNam))
                                ' Pausing for 500 milliseconds to ensure the file is ready for copying.
                                Thread.Sleep(500)
                                ' Copy the bytes of the stream to the file
                                printdMemoryStream.Seek(0, SeekOrigin.Begin)
                                printdMemoryStream.CopyTo(fileStream)
                                fileStream.Close()
                            End Using
                        End Using
                        ' Open the file
                        WebApiCall.OpenSite(newFylNam)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
            Else
                If copy = "A" Then
                    objPrintCopyA.Print(taxDataArray, parameters)
                End If
                If copy = "B" Then
                    objPrintCopyB.Print(taxDataArray, parameters)
                End If
                ' Both copy 1 and copy 2 print through the same form object.
                If copy = "1" OrElse copy = "2" Then
                    objPrintCopyC1.Print(taxDataArray, parameters)
                End If
            End If
            MyMsg.FlushMemory()
        Catch ex As Exception
            ' Any failure in setup or direct printing reaches here. It sets BPrintError, so the
            ' next Print1099Div call is skipped, and it empties the gathered rows.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListBox.Clear()
            Dt.Clear()
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' "Laser Generated", or a QA print reported by PrintTaxForms.IsQAPrint, gives laser-generated
    ''' output; every other option gives preprinted output.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As FireFormPDF.PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.LaserGenerated
        End If
        Dim isQA As Boolean = PrintTaxForms.IsQAPrint()
        If isQA = True Then
            Return FireFormPDF.PrintParameters.PrintTypeEnum.LaserGenerated
        End If
        Return FireFormPDF.PrintParameters.PrintTypeEnum.Preprinted
    End Function

    ''' <summary>
    ''' Always Original; corrected status is carried per form through CORRECTED_ instead.
    ''' </summary>
    Private Shared Function GetFormKind() As FireFormPDF.PrintParameters.FormKindEnum
        Return FireFormPDF.PrintParameters.FormKindEnum.Original
    End Function

    ''' <summary>
    ''' Builds one 1099-DIV form object for each row from 0 to numberOfForms - 1 of _dataset1's
    ''' first table, so numberOfForms must not exceed that table's row count. copy affects only the
    ''' payer name fields. Amount columns are converted with PrintTaxForms.GetNumber and set only
    ''' when non-empty.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional copy As String = "") As List(Of Object)
        Dim taxDataArray As New List(Of Object)

        Dim strPayerFedId As String
        Dim strPayerName As String
        Dim strPayerNameCont As String
        Dim strPayerAddr As String
        Dim strPayerAddrCont As String
        Dim strPayerCity As String
        Dim strPayerState As String
        Dim strPayerZipCode As String
        Dim payerCountry As String = String.Empty

        For i As Integer = 0 To numberOfForms - 1
            Dim objectEntity As New FireFormData.Forms2026._1099_DIV
            strPayerFedId = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
            strPayerName = _dataset1.Tables(0).Rows(i)("P_NAME").ToString()
            strPayerNameCont = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
            strPayerAddr = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
            strPayerAddrCont = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
            strPayerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
            strPayerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
            strPayerZipCode = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
            ' A payer zip longer than four characters begins with a four-character country prefix.
            ' The ', ' is removed from the prefix, and the rest is the postal code. For example,
            ' 'US, 12345' gives country 'US' and postal code '12345'.
            If Not String.IsNullOrEmpty(strPayerZipCode.Trim) Then
                If Len(strPayerZipCode) > 4 Then
                    payerCountry = StringUtil.GetLeft(strPayerZipCode, 4)
                    payerCountry = Replace(payerCountry, ", ", "")
                    strPayerZipCode = strPayerZipCode.Remove(0, 4)
                End If
            Else
                payerCountry = String.Empty
            End If
            Dim strPayerPhone As String = _dataset1.Tables(0).Rows(i)("Phone").ToString()

            Dim strRecipTin As String = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
            Dim strRecpFName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
            Dim strRecpMName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
            Dim strRecpLName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
            Dim strRecpSuffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()
            ' Name parts are joined with single spaces and trimmed later, so a missing middle name
            ' leaves an inner double space but no outer spaces.
            Dim strRecpName As String = strRecpFName & " " & strRecpMName & " " & strRecpLName & " " & strRecpSuffix
            Dim strRecpName2 As String = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString()
            Dim strRecip1Addr = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
            Dim strRecip2Addr = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
            Dim strRecpCity As String = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
            Dim strRecpState As String = _dataset1.Tables(0).Rows(i)("RecState").ToString()
            Dim strRecpZipCode As String = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
            Dim recpCountry As String
            ' A non-empty recipient zip is split at the same four-character prefix, and that
            ' prefix is passed through BaseIrsFormVm.ValidCountryCode.
            If Not String.IsNullOrEmpty(strRecpZipCode) Then
                recpCountry = StringUtil.GetLeft(strRecpZipCode, 4)
                recpCountry = Replace(recpCountry, ", ", "")
                recpCountry = BaseIrsFormVm.ValidCountryCode(recpCountry)
                strRecpZipCode = strRecpZipCode.Remove(0, 4)
            Else
                recpCountry = String.Empty
            End If

            ' These columns must hold text CBool accepts, such as True or False; PrintTotal and
            ' PrintOnSecondForm set them on the rows they add for that reason.
            Dim isVoid As Boolean = CBool(_dataset1.Tables(0).Rows(i)("IsVoid").ToString())
            Dim isCorrected As Boolean = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString())
            Dim isFatca As Boolean = CBool(_dataset1.Tables(0).Rows(i)("FATCA").ToString())
            Dim is2ndTinNot As Boolean = CBool(_dataset1.Tables(0).Rows(i)("TIN_2").ToString())
            Dim accountNumber As String = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()
            Dim amountTotalDividends As String = _dataset1.Tables(0).Rows(i)("AmtTotalDividends").ToString()
            Dim amountQualifiedDividends As String = _dataset1.Tables(0).Rows(i)("AmtQualifiedDividends").ToString()
            Dim amountTotalCapital As String = _dataset1.Tables(0).Rows(i)("AmtTotalCapital").ToString()
            Dim amountSec1250Gain As String = _dataset1.Tables(0).Rows(i)("AmtSec1250Gain").ToString()
            Dim amountSec1202Gain As String = _dataset1.Tables(0).Rows(i)("AmtSec1202Gain").ToString()
            Dim amountCollectibles As String = _dataset1.Tables(0).Rows(i)("AmtCollectibles").ToString()

            Dim amountSec897Ordinary As String = _dataset1.Tables(0).Rows(i)("AmtSec897Ordinary").ToString()
            Dim amountSec897Capital As String = _dataset1.Tables(0).Rows(i)("AmtSec897Capital").ToString()

            Dim amountNonDividend As String = _dataset1.Tables(0).Rows(i)("AmtNonDividend").ToString()
            Dim amountFederalTax As String = _dataset1.Tables(0).Rows(i)("AmtFederalTax").ToString()
            Dim amountSection199A As String = _dataset1.Tables(0).Rows(i)("AmtSection199A").ToString()
            Dim amountExpenses As String = _dataset1.Tables(0).Rows(i)("AmtExpenses").ToString()
            Dim amountForeignTax As String = _dataset1.Tables(0).Rows(i)("AmtForeignTax").ToString()
            Dim countryPossession As String = _dataset1.Tables(0).Rows(i)("CountryPossession").ToString()
            Dim amountCashLiquidation As String = _dataset1.Tables(0).Rows(i)("AmtCashLiquidation").ToString()
            Dim amountNonCashLiquidation As String = _dataset1.Tables(0).Rows(i)("AmtNonCashLiquidation").ToString()
            Dim amountExemptInterest As String = _dataset1.Tables(0).Rows(i)("AmtExemptInterest").ToString()
            Dim amountBondInterest As String = _dataset1.Tables(0).Rows(i)("AmtBondInterest").ToString()
            Dim state1 As String = _dataset1.Tables(0).Rows(i)("State1").ToString()
            Dim stateIdNo1 As String = _dataset1.Tables(0).Rows(i)("StateIDNo1").ToString()
            Dim stateTaxWithheld1 As String = _dataset1.Tables(0).Rows(i)("StateTaxWithheld1").ToString()
            Dim state2 As String = _dataset1.Tables(0).Rows(i)("State2").ToString()
            Dim stateIdNo2 As String = _dataset1.Tables(0).Rows(i)("StateIDNo2").ToString()
            Dim stateTaxWithheld2 As String = _dataset1.Tables(0).Rows(i)("StateTaxWithheld2").ToString()

            objectEntity.VOID_ = isVoid
            objectEntity.PAYERS_TIN_ = strPayerFedId
            ' Copy B puts the first payer name line in PAYERS_firstname_ and the second in
            ' PAYERS_name_1_. Other copies fill only PAYERS_name_1_: with the second name line
            ' when the payer TIN is 10 characters long, and with the first otherwise.
            If copy = "B" Then
                objectEntity.PAYERS_firstname_ = strPayerName.Trim
                objectEntity.PAYERS_name_1_ = strPayerNameCont.Trim
            Else
                If strPayerFedId.Length = 10 Then
                    objectEntity.PAYERS_name_1_ = strPayerNameCont.Trim
                Else
                    objectEntity.PAYERS_name_1_ = strPayerName.Trim
                End If
            End If
            ' A single address line goes into the second street field; with two lines, both fields
            ' are filled in order. The recipient address below follows the same rule.
            If String.IsNullOrEmpty(strPayerAddrCont.Trim) Then
                objectEntity.PAYERS_street_address_2_ = strPayerAddr.Trim
            Else
                objectEntity.PAYERS_street_address_1_ = strPayerAddr.Trim
                objectEntity.PAYERS_street_address_2_ = strPayerAddrCont.Trim
            End If
            objectEntity.PAYERS_city_ = strPayerCity.Trim
            objectEntity.PAYERS_state_ = strPayerState.Trim
            If Not String.IsNullOrEmpty(payerCountry) Then
                objectEntity.PAYERS_country_ = payerCountry.Trim
            End If
            objectEntity.PAYERS_postal_code_ = strPayerZipCode.Trim
            objectEntity.PAYERS_telephone_no_ = strPayerPhone
            objectEntity.RECIPIENTS_TIN_ = strRecipTin
            ' Without a second name, the personal name goes into the business name field. With
            ' one, the personal name goes to RECIPIENTS_name_1_ and the second name to the
            ' business field.
            If String.IsNullOrEmpty(strRecpName2.Trim) Then
                objectEntity.RECIPIENTS_businessname_ = strRecpName.Trim
            Else
                objectEntity.RECIPIENTS_name_1_ = strRecpName.Trim
                objectEntity.RECIPIENTS_businessname_ = strRecpName2.Trim
            End If
            If String.IsNullOrEmpty(strRecip2Addr.Trim) Then
                objectEntity.RECIPIENTS_street_address_2_ = strRecip1Addr.Trim
            Else
                objectEntity.RECIPIENTS_street_address_1_ = strRecip1Addr.Trim
                objectEntity.RECIPIENTS_street_address_2_ = strRecip2Addr.Trim
            End If
            objectEntity.RECIPIENTS_city_ = strRecpCity.Trim
            objectEntity.RECIPIENTS_state_ = strRecpState.Trim
            ' A non-US code is turned into a country name by BaseIrsFormVm.GetCountryName; 'US'
            ' stays as the code.
            If recpCountry <> "US" Then
                recpCountry = BaseIrsFormVm.GetCountryName(recpCountry)
                objectEntity.RECIPIENTS_country_ = recpCountry.Trim
            Else
                objectEntity.RECIPIENTS_country_ = recpCountry.Trim
            End If
            objectEntity.RECIPIENTS_postal_code_ = strRecpZipCode.Trim
            objectEntity.CORRECTED_ = isCorrected
            objectEntity.FATCA_filiing_requirement_ = isFatca
            objectEntity._2nd_TIN_not_ = is2ndTinNot
            If Not String.IsNullOrEmpty(accountNumber) Then
                objectEntity.Account_number_ = accountNumber.Trim
            End If
            ' Each amount is set only when its column has text, so an empty value leaves that form
            ' field untouched.
            If Not String.IsNullOrEmpty(amountTotalDividends) Then
                objectEntity.Total_ordinary_dividends_ = PrintTaxForms.GetNumber(amountTotalDividends)
            End If
            If Not String.IsNullOrEmpty(amountQualifiedDividends) Then
                objectEntity.Qualified_dividends_ = PrintTaxForms.GetNumber(amountQualifiedDividends)
            End If
            If Not String.IsNullOrEmpty(amountTotalCapital) Then
                objectEntity.capital_gain_distr_ = PrintTaxForms.GetNumber(amountTotalCapital)
            End If
            If Not String.IsNullOrEmpty(amountSec1250Gain) Then
                objectEntity.Urecap_Sec_1250_ = PrintTaxForms.GetNumber(amountSec1250Gain)
            End If
            If Not String.IsNullOrEmpty(amountSec1202Gain) Then
                objectEntity.Section_1202_gain_ = PrintTaxForms.GetNumber(amountSec1202Gain)
            End If
            If Not String.IsNullOrEmpty(amountCollectibles) Then
                objectEntity.Collectibles_gain_ = PrintTaxForms.GetNumber(amountCollectibles)
            End If
            If Not String.IsNullOrEmpty(amountSec897Ordinary) Then
                objectEntity.Section_897_ordinary_dividends_ = PrintTaxForms.GetNumber(amountSec897Ordinary)
            End If
            If Not String.IsNullOrEmpty(amountSec897Capital) Then
                objectEntity.Section_897_capital_gain_ = PrintTaxForms.GetNumber(amountSec897Capital)
            End If
            If Not String.IsNullOrEmpty(amountNonDividend) Then
                objectEntity.Nondividend_distributions_ = PrintTaxForms.GetNumber(amountNonDividend)
            End If
            If Not String.IsNullOrEmpty(amountFederalTax) Then
                objectEntity.Federal_tax_withheld_ = PrintTaxForms.GetNumber(amountFederalTax)
            End If
            If Not String.IsNullOrEmpty(amountSection199A) Then
                objectEntity.Section_199A_dividends_ = PrintTaxForms.GetNumber(amountSection199A)
            End If
            If Not String.IsNullOrEmpty(amountExpenses) Then
                objectEntity.Investment_expenses_ = PrintTaxForms.GetNumber(amountExpenses)
            End If
            If Not String.IsNullOrEmpty(amountForeignTax) Then
                objectEntity.Foreign_tax_paid_ = PrintTaxForms.GetNumber(amountForeignTax)
            End If
            ' The foreign country or possession is always set, even when empty, after mapping
            ' through BaseIrsFormVm.GetIRSCountryName.
            objectEntity.Foreign_country_USPossession_ = BaseIrsFormVm.GetIRSCountryName(countryPossession.Trim)
            If Not String.IsNullOrEmpty(amountCashLiquidation) Then
                objectEntity.Cash_liquidation_distributions_ = PrintTaxForms.GetNumber(amountCashLiquidation)
            End If
            If Not String.IsNullOrEmpty(amountNonCashLiquidation) Then
                objectEntity.Noncash_liquidation_distributions_ = PrintTaxForms.GetNumber(amountNonCashLiquidation)
            End If
            If Not String.IsNullOrEmpty(amountExemptInterest) Then
                objectEntity.Exempt_Interest_dividends_ = PrintTaxForms.GetNumber(amountExemptInterest)
            End If
            If Not String.IsNullOrEmpty(amountBondInterest) Then
                objectEntity.bond_Interest_dividends_ = PrintTaxForms.GetNumber(amountBondInterest)
            End If
            ' State rows A and B take their state, state id number and amount withheld from the
            ' State1, StateIDNo1 and StateTaxWithheld1 columns and from the matching columns
            ' ending in 2.
            objectEntity.StatePayers_state_a1_ = state1.Trim
            objectEntity.StatePayers_state_no_A_ = stateIdNo1.Trim
            If Not String.IsNullOrEmpty(stateTaxWithheld1) Then
                objectEntity.State_tax_withheld_A_ = PrintTaxForms.GetNumber(stateTaxWithheld1)
            End If
            objectEntity.StatePayers_state_b1_ = state2.Trim
            objectEntity.StatePayers_state_no_B_ = stateIdNo2.Trim
            If Not String.IsNullOrEmpty(stateTaxWithheld2) Then
                objectEntity.State_tax_withheld_B_ = PrintTaxForms.GetNumber(stateTaxWithheld2)
            End If
            taxDataArray.Add(objectEntity)
            MyMsg.FlushMemory()
        Next
        Return taxDataArray
    End Function
#End Region
#Region "1099-DIV INSTRUCTIONS"

    ''' <summary>
    ''' Writes and opens a backer PDF driven by a single void form object. Only copy B produces
    ''' output; other copies do nothing. "Laser Generated" is passed explicitly, so the print type
    ''' here never depends on the QA setting.
    ''' </summary>
    Public Sub Print1099DivInstructions(ByRef output As String, ByRef copy As String)

        Dim FylNam = "DivInstruction.PDF"
        Dim taxDataArray = GetInstructions(1)

        Dim printParams = New FireFormPDF.PrintParameters
        With printParams
            .PrintType = GetPrintType("Laser Generated")
            .FormKind = GetFormKind()
        End With
        ' The file name is chosen before the copy check, so it is computed even when no file is
        ' written.
        Dim newFylNam = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, FylNam))
        If copy = "B" Then
            Dim objPrintInstructionsCopyB As New FireFormPDF.Forms2026.Print_5131_1099DIV_2026_Backer()
            Using printdMemoryStream As Stream = objPrintInstructionsCopyB.PrintToPDF(taxDataArray, printParams)
                Using fileStream As FileStream = File.Create(Path.Combine(TempFolderPath, newFylNam))
                    ' Copy the bytes of the stream to the file
                    printdMemoryStream.Seek(0, SeekOrigin.Begin)
                    printdMemoryStream.CopyTo(fileStream)
                    fileStream.Close()
                End Using
            End Using
            ' Open the file
            WebApiCall.OpenSite(newFylNam)
        End If
    End Sub

    ''' <summary>
    ''' Returns numberOfForms blank form objects marked void, which is enough to drive the
    ''' instructions template. A count of zero or less gives an empty list.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim taxDataArray As New List(Of Object)

        For i As Integer = 0 To numberOfForms - 1
            Dim objectEntity As New FireFormData.Forms2026._1099_DIV
            objectEntity.VOID_ = True
            taxDataArray.Add(objectEntity)
        Next
        Return taxDataArray
    End Function
#End Region

End Class
