' Lists a filer's 1099-OID recipients in two list boxes (not yet printed and already printed),
' switches their IsPrinted flag, gathers decrypted form rows from a view into the shared
' ReportRows table, adds totals rows, and prints them through a Crystal Reports document. Every
' query and update goes through _currMdiHostVm. Per-recipient rows come from Prepare1099Oid into
' ReportRows and from Combined1099Oid into CombinedRows. PrintTotal, called with transaction "99",
' then adds one summary row and empties CombinedRows. PrintLast4Ssn and PrintOnSecondForm can
' change the rows before a print method binds ReportRows, prints it and clears it.
Imports System.Linq
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine

Public Class PrintTax1099Oid
    Inherits _BaseVM
    ''' <summary>
    ''' Only the constructor that takes an MdiHostVM sets this; the other constructors leave it
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty dictionary on every call, so no validation errors are ever reported.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim returnString As New Dictionary(Of String, String)

        Return returnString
    End Function
    ''' <summary>
    ''' Filers is cleared before the emptiness check, so with no filers the list stays empty and the
    ''' message is returned. Otherwise it holds one FilerVm per filer Id and the result is an empty
    ''' string.
    ''' </summary>
    Public Function GetFilers() As String
        Dim flrs = (From f In _Context.Filers Select f.Id)
        Filers.Clear()
        If Not flrs.Any Then Return "There are no filers/payers"
        For Each id In flrs
            Filers.Add(New FilerVm(_currMdiHostVm, id))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Quotes a value as an SQL literal and doubles any embedded quote, so O'Neil becomes
    ''' 'O''Neil'.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return "'" & Replace(value, "'", "''") & "'"
    End Function

    ''' <summary>
    ''' Runs two queries of the same shape that differ only in IsPrinted (0 for the top list, 1 for
    ''' the bottom). isCorrected restricts both to corrected forms, and isEfiled matches IsEfile
    ''' unless it is 2. Errors go to a message box, and Nothing is returned either way.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As System.Windows.Forms.ListBox, ByRef lstbottom As System.Windows.Forms.ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim strSql As String
            Dim sform As String = String.Empty
            Dim stemp As String = String.Empty
            ' One hundred spaces separate the name from ClientId in the display text, so ClientId
            ' trails well behind the name.
            Dim space As New String(CType(" ", Char), 100)
            ' Any sort text not listed here leaves stemp empty, and the query then has no ORDER
            ' BY.
            If sorting = "Select Sort Option" Then stemp = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then stemp = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then stemp = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then stemp = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then stemp = "ORDER BY bus.EntityName2"
            sform = "IrsFormData1099Oid"
            If sform = String.Empty Then Exit Function

            ' not printed
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + space + "' || " + sform + ".ClientId as TaxIdAndEntityName " +
                         " From BusinessEntity bus, Recipient recip, " + sform + " where recip.RecipientEntityId = bus.Id And " +
                         sform + ".RecipientId = recip.Id " +
                         " And " + sform + ".IsPrinted = 0 and recip.FilerId = " & id
            If isCorrected Then strSql = strSql + " And " + sform + ".IsCorrected = 1 "

            ' An isEfiled of 2 adds no IsEfile filter, so both e-filed and paper forms appear. The
            ' ORDER BY is appended after every filter because it has to end the statement.
            If isEfiled <> 2 Then
                strSql = strSql + " And " + sform + ".IsEfile = " & isEfiled & " " & stemp
            Else
                strSql += " " & stemp
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)
            For x = 0 To DtNotPrintRecipients.Rows.Count - 1 Step 1
                ' Takes the first 24 characters of the display text as the encrypted TaxId,
                ' decrypts them and replaces them in place. This relies on the stored TaxId being
                ' exactly that long and coming first in the concatenation.
                Dim encryptedTaxId = DtNotPrintRecipients.Rows(x)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtNotPrintRecipients.Rows(x)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(x)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId)
            Next
            Dim ds2 As New DataSet()
            ' ds2 ends up holding both lists: table 0 is not printed and table 1 is printed, which
            ' is why the bottom list binds Tables(1).
            ds2.Tables.Add(DtNotPrintRecipients)
            Dim bs As New System.Windows.Forms.BindingSource()
            bs.DataSource = ds2.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clears the automatic first-row selection so that nothing starts selected.
            lstTop.SelectedIndex = -1

            ' The placeholder text means there is no search. Otherwise searchtop picks the list
            ' that gets the filter, and the other list stays unfiltered. Quotes are doubled so the
            ' filter expression stays valid.
            If searchtext = "Search for Recipient" Then
                bs.RemoveFilter()
            Else
                If searchtop Then
                    bs.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bs.RemoveFilter()
                End If
            End If
            ' The SQL ORDER BY sorts on the stored, encrypted TaxId. Sorting the display text,
            ' which now begins with the decrypted TIN, puts the list in readable TIN order.
            If sorting = "TIN" Then bs.Sort = "TaxIdAndEntityName ASC"
            ' This is printed need to trim off data
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" + space + "' || " + sform + ".ClientId as TaxIdAndEntityName " +
                         " From BusinessEntity bus, Recipient recip, " + sform + " where recip.RecipientEntityId = bus.Id And  " +
                         sform + ".RecipientId = recip.Id " +
                         " And " + sform + ".IsPrinted = 1 and recip.FilerId = " & id
            If isCorrected Then strSql = strSql + " And " + sform + ".IsCorrected = 1 "

            If isEfiled <> 2 Then
                strSql = strSql + " And " + sform + ".IsEfile = " & isEfiled & " " & stemp
            Else
                strSql += " " & stemp
            End If

            ' Same decryption as for the top list, applied to the printed recipients.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)
            For x = 0 To DtPrintedRecipients.Rows.Count - 1 Step 1
                Dim encryptedTaxId = DtPrintedRecipients.Rows(x)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(x)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(x)("TaxIdAndEntityName").ToString.Replace(encryptedTaxId, decryptedTaxId)
            Next
            ds2.Tables.Add(DtPrintedRecipients)
            Dim bs1 As New System.Windows.Forms.BindingSource()
            bs1.DataSource = ds2.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs1
            lstbottom.SelectedIndex = -1
            If searchtext = "Search for Recipient" Then
                bs1.RemoveFilter()
            Else
                ' This is the mirror of the top list: the bottom list is filtered only when
                ' searchtop is False.
                If searchtop = False Then
                    bs1.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bs1.RemoveFilter()
                End If
            End If
            If sorting = "TIN" Then bs1.Sort = "TaxIdAndEntityName ASC"


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Marks as printed the 1099-OID rows for one recipient and client, moving them from the top
    ''' list to the bottom list the next time the lists are populated.
    ''' </summary>
    Public Function SetPrinted99Oid(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String
            strSql = "UPDATE IrsFormData1099Oid SET IsPrinted = 1 "
            ' Every row matching both RecipientId and ClientId is updated. On an error its
            ' message is returned, and Nothing is returned on success.
            strSql = strSql + "WHERE RecipientId = " & SqlText(id) & " And ClientId = " & SqlText(trans)

            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Reverses SetPrinted99Oid with the same matching. It returns the error message on failure and
    ''' Nothing on success.
    ''' </summary>
    Public Function SetNotPrinted99Oid(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String
            strSql = "UPDATE IrsFormData1099Oid SET IsPrinted = 0 "
            strSql = strSql + "WHERE RecipientId = " & SqlText(id) & " And ClientId = " & SqlText(trans)
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Shared, so every instance appends to and prints the same table. The print methods clear it
    ''' after use.
    ''' </summary>
    Public Shared ReportRows As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' CombinedRows collects rows across Combined1099Oid calls until PrintTotal sums them and
    ''' clears it.
    ''' </summary>
    Protected CombinedRows As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable

    ''' <summary>
    ''' Fetches the view rows for one payer, payee and client, decrypts R_SSN and FEDERALID in
    ''' place, and appends them to ReportRows. When ReportRows still has no columns, Merge also
    ''' copies the view's schema into it.
    ''' </summary>
    Public Sub Prepare1099Oid(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim strSql As String
            strSql = "select * from vwTEMP_IrsForm1099OidPerRecipientPerFiler "
            strSql = strSql + "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & " AND ID_CLIENT = " & SqlText(transId)
            DtListbox = _currMdiHostVm.GetDetails(strSql)
            For i = 0 To DtListbox.Rows.Count - 1 Step 1
                DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
                DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
            Next
            ReportRows.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN on every row of ReportRows. "123-45-6789" (11 characters) becomes "***-**-6789",
    ''' and a 10-character value such as "12-3456789" is kept as is. Values starting with "000" or
    ''' "00" respectively, or of any other length, become empty. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim Ssn As String
            Dim strLast4Ssn As String = String.Empty
            For i = 0 To ReportRows.Rows.Count - 1 Step 1
                strLast4Ssn = String.Empty
                Ssn = ReportRows.Rows(i)("R_SSN").ToString
                If Len(Ssn) = 11 AndAlso Not Ssn.Substring(0, 3) = "000" Then
                    strLast4Ssn = "***-**-" & StringUtil.GetRight(Ssn, 4)
                ElseIf Len(Ssn) = 10 AndAlso Not Ssn.Substring(0, 2) = "00" Then
                    strLast4Ssn = Ssn
                End If
                ReportRows.Rows(i)("R_SSN") = strLast4Ssn
            Next
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Transaction "99" is skipped because it is the trigger for PrintTotal. The rows are not
    ''' decrypted here, since only their amounts and P_NAME are read later.
    ''' </summary>
    Public Sub Combined1099Oid(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            ' Ignore printing trans = 99
            If transId <> "99" Then
                Dim strSql As String
                strSql = "select * from vwTEMP_IrsForm1099oidPerRecipientPerFiler "
                strSql = strSql + "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & " AND ID_CLIENT = " & SqlText(transId)
                DtWorking = _currMdiHostVm.GetDetails(strSql)
                CombinedRows.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Runs only when CombinedRows has rows and transid is "99". It appends one summary row to
    ''' ReportRows: the payer name from the first row, the label in FilerCity, the row count in
    ''' Phone, and a sum for each amount column.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If CombinedRows.Rows.Count = 0 Then Exit Sub
        If transid <> "99" Then Exit Sub

        ' The sums run on a copy, and both tables are cleared in Finally, so the next payer's
        ' total starts from nothing.
        Dim DtTemp = CombinedRows.Copy
        Try
            Dim strEntity As String = DtTemp.Rows(0).Item("P_NAME").ToString
            Dim strNum As String = DtTemp.Rows.Count.ToString
            ' SUM gives DBNull when every value is null, and its text is then empty. The checks
            ' below leave such columns unset. For example, OriginalIssue values of 100, 250 and 50
            ' give "400".
            Dim strOriginalIssue As String = DtTemp.Compute("SUM(OriginalIssue)", "").ToString
            Dim strPeriodicInterest As String = DtTemp.Compute("SUM(PeriodicInterest)", "").ToString
            Dim strPenalty As String = DtTemp.Compute("SUM(Penalty)", "").ToString

            Dim strFederalTax As String = DtTemp.Compute("SUM(FederalTax)", "").ToString
            Dim strMaketDiscount As String = DtTemp.Compute("SUM(MaketDiscount)", "").ToString
            Dim strAcquisition As String = DtTemp.Compute("SUM(Acquisition)", "").ToString
            Dim strUsTreasury As String = DtTemp.Compute("SUM(UsTreasury)", "").ToString
            Dim strExpenses As String = DtTemp.Compute("SUM(Expenses)", "").ToString
            Dim strBondPremium As String = DtTemp.Compute("SUM(BondPremium)", "").ToString
            Dim strExemptOID As String = DtTemp.Compute("SUM(ExemptOID)", "").ToString
            'state taxes
            Dim strStateTaxWithheld1 As String = DtTemp.Compute("SUM(StateTaxWithheld1)", "").ToString
            Dim strStateTaxWithheld2 As String = DtTemp.Compute("SUM(StateTaxWithheld2)", "").ToString
            Dim dr As DataRow = ReportRows.NewRow
            dr("P_NAME") = strEntity
            dr("P_NAME2") = String.Empty
            dr("FilerCity") = "Total number of recipients "
            dr("Phone") = strNum

            If strOriginalIssue <> "" Then dr("OriginalIssue") = strOriginalIssue
            If strPeriodicInterest <> "" Then dr("PeriodicInterest") = strPeriodicInterest
            If strPenalty <> "" Then dr("Penalty") = strPenalty

            If strFederalTax <> "" Then dr("FederalTax") = strFederalTax
            If strMaketDiscount <> "" Then dr("MaketDiscount") = strMaketDiscount
            If strAcquisition <> "" Then dr("Acquisition") = strAcquisition
            If strUsTreasury <> "" Then dr("UsTreasury") = strUsTreasury
            If strExpenses <> "" Then dr("Expenses") = strExpenses
            If strBondPremium <> "" Then dr("BondPremium") = strBondPremium
            If strExemptOID <> "" Then dr("ExemptOID") = strExemptOID
            If strStateTaxWithheld1 <> "" Then dr("StateTaxWithheld1") = strStateTaxWithheld1
            If strStateTaxWithheld2 <> "" Then dr("StateTaxWithheld2") = strStateTaxWithheld2


            ' IsVoid is set to True on this summary row.
            dr("IsVoid") = True
            ReportRows.Rows.Add(dr)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            CombinedRows.Clear()
            DtTemp.Clear()
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a blank row with IsVoid set to True at index 0 of ReportRows, pushing every existing
    ''' row down by one. Exceptions are swallowed.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim i = 0
            Dim dr As DataRow = ReportRows.NewRow
            dr("IsVoid") = True
            ReportRows.Rows.InsertAt(dr, i)
        Catch ex As Exception
        End Try

    End Sub
    Private _dataset1 As DataSet
    ''' <summary>
    ''' The group header and footer heights come from topmargin and bottommargin, and the left
    ''' margin from leftright. These strings are converted implicitly, so text that is not numeric
    ''' raises an error, which the Catch handles. The report is closed and disposed on both paths,
    ''' so cr cannot be reused afterwards.
    ''' </summary>
    Public Sub Print1099OidPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)

        Dim pageMargins As CrystalDecisions.Shared.PageMargins
        Try
            pageMargins = cr.PrintOptions.PageMargins
            Dim Section1 As CrystalDecisions.CrystalReports.Engine.Section
            Dim Section2 As CrystalDecisions.CrystalReports.Engine.Section
            Section1 = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Section2 = cr.ReportDefinition.Sections("GroupFooterSection1")
            Section1.Height = topmargin
            Section2.Height = bottommargin
            pageMargins.leftMargin = leftright
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(pageMargins)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet at a time, so ReportRows goes into a new
            ' DataSet that is emptied again after printing.
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
            Dim copies As Integer = 1

            ' One copy, uncollated, all pages.
            cr.PrintToPrinter(copies, False, 0, 0)
            DtListbox.Clear()
            ReportRows.Clear()

            ' Detaching ReportRows lets the next print add it to another DataSet; otherwise that
            ' Add would throw.
            _dataset1.Tables.Remove(ReportRows)

            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            ReportRows.Clear()
            ' The Remove runs only if the DataSet was created and still holds a table, because the
            ' failure may have happened before the Add.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(ReportRows)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Works like the preprinted print but leaves the report's own section heights and margins
    ''' unchanged, only setting the printer. It clears and detaches ReportRows, then closes and
    ''' disposes cr.
    ''' </summary>
    Public Sub Print1099OidLaserGenerated(ByRef cr As ReportDocument)
        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
            Dim copies As Integer = 1

            cr.PrintToPrinter(copies, False, 0, 0)

            DtListbox.Clear()
            ReportRows.Clear()

            _dataset1.Tables.Remove(ReportRows)

            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            ReportRows.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(ReportRows)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    Public StrWhere As String = "0"


End Class
