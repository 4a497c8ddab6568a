' Gathers 1099-SA recipient data for one filer, lets the user move recipients between not-printed
' and printed lists, and sends collected rows to a Crystal Reports document for printing.
' PopulateRecipientsForPrinting fills two list boxes from SQL over IrsFormData1099SA, and
' SetPrinted1099SA and SetNotPrinted1099SA flip a row's IsPrinted flag. For printing,
' Prepare1099SA is called per recipient to append decrypted rows to the shared Dt, and
' Combined1099SA collects the same view rows into Dt2 for totals. PrintTotal then appends a void
' row when the "98" marker was seen and a totals row when called with "99". Print1099saPreprinted
' or Print1099SaLaserGenerated binds Dt to the report, prints it, then clears Dt and disposes the
' report.
Imports System.Data.Entity
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Model
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.Utilities
Public Class PrintTax1099SA
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor; the other constructors leave it Nothing, yet the
    ''' query and update methods and GetFilers all go through it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared, so rows appended by any instance land in the same table; it accumulates report rows
    ''' until a print method clears it.
    ''' </summary>
    Public Shared Dt As New DataTable
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Accumulates raw view rows across Combined1099SA calls so PrintTotal can sum them; PrintTotal
    ''' clears it afterwards.
    ''' </summary>
    Protected Dt2 As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set when a transId of "98" is seen; PrintTotal reads it to decide whether to append a void
    ''' row.
    ''' </summary>
    Private _bVoid As Boolean = False

#Region " CTORS "

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        Me._currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        Me.CurrFilerVm = currentFilerVm
    End Sub
    Public Sub New()
        'default ctor
    End Sub

#End Region

    Public Overrides Function IsValid() As Dictionary(Of string, String)
        ' no fields to validate
        Return New Dictionary(Of string, String)()
    End Function

    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per Filer id in the context, returning a message when there
    ''' are none and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String

        Dim filerIds As IQueryable(Of Int32) = From f As Filer In _Context.Filers
                                               Select f.Id

        ' Cleared before the emptiness check, so with no filers the list ends up empty rather than
        ' stale.
        Me.Filers.Clear()
        If Not filerIds.Any() Then
            Return "There are no filers/payers"
        End If
        For Each filerId In filerIds
            Dim filerVm As New FilerVm(_currMdiHostVm, filerId)
            Me.Filers.Add(filerVm)
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Runs two nearly identical queries, one for IsPrinted 'False' into lstTop and one for 'True'
    ''' into lstbottom, both limited to the filer id and optionally to corrected and e-file rows.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        Try
            Dim strSel As String
            Dim strName As String
            Dim strSpace As String
            Dim strFilerTable As String = String.Empty
            Dim strSortOrder As String = String.Empty

            ' A run of 100 spaces is placed between the name part and the ClientId in the display
            ' text, keeping the ClientId apart from the name portion.
            strSpace = New String(" "c, 100)

            '=============================================================================
            ' Build the SORT string based on the selected sort option
            '=============================================================================
            If sorting = "Select Sort Option" Then
                strSortOrder = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strSortOrder = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then strSortOrder = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then strSortOrder = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then strSortOrder = "ORDER BY bus.EntityName2"

            strFilerTable = "IrsFormData1099SA"
            If strFilerTable = String.Empty Then Exit Function

            ' find the non printed recipients
            strName = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + strSpace + "' + " + strFilerTable + ".ClientId as TaxIdAndEntityName  " & _
                   "From BusinessEntity bus, Recipient recip, " + strFilerTable + " " & _
                   "where recip.RecipientEntityId = bus.Id " & _
                   "And " + strFilerTable + ".RecipientId = recip.Id  " & _
                   "And " + strFilerTable + ".IsPrinted = 'False' " & _
                   "and recip.FilerId = " & id.ToString()

            If isCorrected = True Then
                strName &= " And " & strFilerTable & ".IsCorrected = 'True' "
            End If
            ' An isEfiled of 2 means no IsEfile filter; any other value is compared directly, e.g.
            ' 0 appends "And IrsFormData1099SA.IsEfile = 0 ORDER BY bus.TaxId". The sort clause is
            ' appended last in both branches so it follows every WHERE condition.
            If isEfiled <> 2 Then
                strName &= " And " & strFilerTable & ".IsEfile = " & isEfiled.ToString() & " " & strSortOrder
            Else
                strName &= strSortOrder
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strName)

            ' The first 24 characters of each display string are taken as the stored TaxId,
            ' decrypted, and replaced in place, so the list shows the decrypted value in front of
            ' the names.
            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim strTaxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim aa = DataEncryption.Decrypt(strTaxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(strTaxId, aa)
            Next

            '############################################################
            ' Fill the listbox with  non printed recipients
            '############################################################

            Dim ds As DataSet = New DataSet()
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As BindingSource = New BindingSource
            bs.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clearing the selection after binding keeps the list from starting with its first
            ' recipient selected.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search; otherwise searchtop
            ' chooses which list gets the LIKE filter, with single quotes doubled so the filter
            ' expression parses.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                bs.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bs.RemoveFilter()
            End If
            ' The SQL ordered by the stored TaxId column, so for "TIN" the list is re-sorted on
            ' the display text, which now begins with the decrypted value.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If

            '=============================================================================
            ' Build the bottom listbox recipients that are printed
            '=============================================================================
            strName = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + strSpace + "' + " + strFilerTable + ".ClientId as TaxIdAndEntityName  " & _
                    "From BusinessEntity bus, Recipient recip, " + strFilerTable + " " & _
                    "where recip.RecipientEntityId = bus.Id " & _
                    "And  " + strFilerTable + ".RecipientId = recip.Id  " & _
                    "And " + strFilerTable + ".IsPrinted = 'True' " & _
                    "and recip.FilerId = " & id.ToString()
            If isCorrected = True Then
                strName &= " And " & strFilerTable + ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                strName &= " And " & strFilerTable + ".IsEfile = " & isEfiled.ToString() + " " & strSortOrder
            Else
                strName &= strSortOrder
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strName)
            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strTaxId As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim aa = DataEncryption.Decrypt(strTaxId)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(strTaxId, aa)
            Next

            ' The printed table joins the same DataSet as table index 1, which is why bs1 binds to
            ' Tables(1).
            ds.Tables.Add(DtPrintedRecipients)
            Dim bs1 As BindingSource = New BindingSource
            bs1.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs1
            lstbottom.SelectedIndex = -1

            ' Filters the bottom list only when searchtop is False, the mirror of the top list's
            ' condition.
            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bs1.Filter = "TaxIdAndEntityName Like '%" & searchtext.Replace("'", "''") & "%'"
            Else
                bs1.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bs1.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch er As Exception
            MsgBox(er.Message)
        End Try


    End Function

    ''' <summary>
    ''' Both ids must parse as Long, or nothing is updated. Parse errors are swallowed, and
    ''' both functions return the message of an update error.
    ''' </summary>
    Public Function SetPrinted1099SA(ByRef id As String, ByRef trans As String) As String

        Try
            Dim recipientNumber As Long
            Dim clientNumber As Long
            If Not Long.TryParse(id, recipientNumber) OrElse Not Long.TryParse(trans, clientNumber) Then Exit Function
            Dim strSql As String = "UPDATE IrsFormData1099sa SET IsPrinted = 'True' "
            strSql += "WHERE RecipientId = " & recipientNumber.ToString() & " And ClientId = " & clientNumber.ToString()

            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Same as SetPrinted1099SA but sets IsPrinted back to 'False' for the matching recipient and
    ''' client.
    ''' </summary>
    Public Function SetNotPrinted1099SA(ByRef id As String, ByRef trans As String) As String

        Try
            Dim recipientNumber As Long
            Dim clientNumber As Long
            If Not Long.TryParse(id, recipientNumber) OrElse Not Long.TryParse(trans, clientNumber) Then Exit Function
            Dim strSql As String = "UPDATE IrsFormData1099sa SET IsPrinted = 'False' "
            strSql += "WHERE RecipientId = " & recipientNumber.ToString() & " And ClientId = " & clientNumber.ToString()

            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Transaction ids "98" and "99" are markers rather than real rows; any other id with numeric
    ''' payer and payee ids fetches that recipient's rows, decrypts R_SSN and FEDERALID, and merges
    ''' them into the shared Dt.
    ''' </summary>
    Public Sub Prepare1099SA(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)


        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim payerNumber As Long
                Dim payeeNumber As Long
                If Long.TryParse(payerId, payerNumber) AndAlso Long.TryParse(payeeId, payeeNumber) Then
                    Dim strSql As String = "select * from vwTEMP_IrsForm1099saPerRecipientPerFiler "
                    strSql += "Where CompFedId = " & payerNumber.ToString() & " AND PERSID = " & payeeNumber.ToString() & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"
                    DtListbox = _currMdiHostVm.GetDetails(strSql)
                    For i = 0 To DtListbox.Rows.Count - 1
                        DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString)
                        DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)
                    Next
                    ' The first Merge also gives Dt the view's columns, which
                    ' CreateVoidRecord1099SA and PrintTotal need before they can set values on new
                    ' rows.
                    Dt.Merge(DtListbox)
                End If
            End If

            ' Reset on every call, so only a "98" call leaves the void flag set; "99" and real ids
            ' clear it.
            _bVoid = False
            If transId = "98" Then
                _bVoid = True
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Masks R_SSN in every Dt row: an 11-character value not starting "000" becomes "***-**-" plus
    ''' its last four, e.g. "123-45-6789" gives "***-**-6789"; a 10-character value not starting
    ''' "00" is kept; anything else is blanked.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim strSsn As String
            Dim strRecSsn As String = String.Empty

            ' Any exception ends the loop silently, leaving later rows unmasked.
            For i = 0 To Dt.Rows.Count - 1
                strRecSsn = String.Empty
                strSsn = Dt.Rows(i)("R_SSN").ToString
                If Len(strSsn) = 11 AndAlso strSsn.Substring(0, 3) <> "000" Then
                    strRecSsn = "***-**-" & StringUtil.GetRight(strSsn, 4)
                Else
                    If Len(strSsn) = 10 AndAlso strSsn.Substring(0, 2) <> "00" Then
                        strRecSsn = strSsn
                    End If
                End If
                Dt.Rows(i)("R_SSN") = strRecSsn
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the same view rows as Prepare1099SA but without decryption and merges them into Dt2
    ''' for totals.
    ''' </summary>
    Public Sub Combined1099SA(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim payerNumber As Long
                Dim payeeNumber As Long
                If Long.TryParse(payerId, payerNumber) AndAlso Long.TryParse(payeeId, payeeNumber) Then
                    Dim strSql As String = "select * from vwTEMP_IrsForm1099saPerRecipientPerFiler "
                    strSql += "Where CompFedId = " & payerNumber.ToString() & " AND PERSID = " & payeeNumber.ToString() & " AND ID_CLIENT = '" & transId.Replace("'", "''") & "'"

                    DtWorking = _currMdiHostVm.GetDetails(strSql)
                    Dt2.Merge(DtWorking)
                End If

                ' Unlike Prepare1099SA, a "99" call leaves _bVoid as it was, and only real ids
                ' reset it.
                _bVoid = False
            Else
                If transId = "98" Then
                    _bVoid = True
                End If
            End If

        Catch er As Exception
            MsgBox(er.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends a placeholder row to Dt with "ZZZ" names, ID_CLIENT "98" and IsVoid set; the payer
    ''' id argument is not read.
    ''' </summary>
    Private Sub CreateVoidRecord1099SA(ByRef payerid As String)

        Try
            ' Dt must already carry the view columns from an earlier merge, or setting these
            ' fields throws and only a message box is shown.
            Dim drGrandTotal As DataRow = Dt.NewRow()

            drGrandTotal("ACCT_NO") = "ZZZZZZZ"
            drGrandTotal("R_SSN") = "XTF"
            drGrandTotal("R_FNAME") = "ZZZ"
            drGrandTotal("R_LNAME") = "ZZZ"
            drGrandTotal("R_NAME2") = "ZZZ"

            drGrandTotal("ID_CLIENT") = "98"
            drGrandTotal("IsVoid") = True

            Dt.Rows.Add(drGrandTotal)
        Catch er As Exception
            MsgBox(er.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Runs after the per-recipient calls: it first adds the void row if flagged, then adds a
    ''' grand-total row only when transid is "99" and Dt2 has rows.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If _bVoid Then
            CreateVoidRecord1099SA(payerId)
        End If
        If Dt2.Rows.Count = 0 OrElse transid <> "99" Then
            Exit Sub
        End If


        ' Summing is done on a copy, and both the copy and Dt2 are cleared in Finally, so the next
        ' batch starts with an empty Dt2 even after an error.
        Dim Dt2Copy As DataTable = Dt2.Copy()
        Try
            Dim intCount As String

            Dim strPayer As String = Dt2Copy.Rows(0)("P_NAME").ToString
            ' The row count becomes a string, e.g. three collected rows give "3", stored in the
            ' Phone column.
            intCount = Dt2Copy.Rows.Count.ToString

            '===========================================================================
            ' Gross Distribution, Earnings and Fair Market value are summed and printed
            '===========================================================================
            Dim sum As String = Dt2Copy.Compute("SUM(GrossDistribution)", "").ToString
            Dim sum1 As String = Dt2Copy.Compute("SUM(Earnings)", "").ToString
            Dim sum2 As String = Dt2Copy.Compute("SUM(FairMaket)", "").ToString
            Dim drGrandTotal As DataRow = Dt.NewRow()
            drGrandTotal("P_NAME") = strPayer
            drGrandTotal("P_NAME2") = String.Empty
            ' The total row reuses FilerCity for the label and Phone for the count, and marks
            ' itself with R_SSN "XTF", PERSID "99999" and ID_CLIENT "99".
            drGrandTotal("FilerCity") = "Total number of recipients "
            drGrandTotal("Phone") = intCount

            If sum <> "" Then
                drGrandTotal("GrossDistribution") = sum
            End If
            If sum1 <> "" Then
                drGrandTotal("Earnings") = sum1
            End If
            If sum2 <> "" Then
                drGrandTotal("FairMaket") = sum2
            End If
            drGrandTotal("IsVoid") = True
            drGrandTotal("R_SSN") = "XTF"
            drGrandTotal("PERSID") = "99999"
            drGrandTotal("ID_CLIENT") = "99"

            Dt.Rows.Add(drGrandTotal)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            Dt2Copy.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Margin strings are converted with CInt, so non-numeric input throws into the Catch; top and
    ''' bottom margins set the group header and footer heights, and leftright sets only the left
    ''' margin.
    ''' </summary>
    Public Sub Print1099saPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)

        Try

            Dim pmNew As PageMargins
            pmNew = cr.PrintOptions.PageMargins
            Dim objHeaderGroup As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim objFooterGroup As Section = cr.ReportDefinition.Sections("GroupFooterSection1")
            objHeaderGroup.Height = CInt(topmargin)
            objFooterGroup.Height = CInt(bottommargin)
            pmNew.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(pmNew)
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' Dt is placed in a fresh DataSet to bind it; a DataTable can belong to one DataSet at
            ' a time, so it is removed afterwards, letting the next print add it again.
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one copy of every page.
            cr.PrintToPrinter(1, False, 0, 0)
            ' Clearing Dt here ends the batch, so the next print starts from rows added by new
            ' Prepare1099SA calls.
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            ' The report is closed and disposed on both paths, so the caller cannot reuse the same
            ' ReportDocument after this call.
            cr.Dispose()

        Catch er As Exception
            ' Cleanup mirrors the success path so a failed print does not leave rows in the shared
            ' Dt for the next batch.
            DtListbox.Clear()
            Dt.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(er.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Same binding, printing and cleanup as Print1099saPreprinted, but without margin or
    ''' section-height changes.
    ''' </summary>
    Public Sub Print1099SaLaserGenerated(ByRef cr As ReportDocument)

        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(Dt)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            Dt.Clear()
            _dataset1.Tables.Remove(Dt)
            cr.Close()
            cr.Dispose()

        Catch er As Exception
            DtListbox.Clear()
            Dt.Clear()
            If _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(Dt)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(er.Message)
        End Try

    End Sub

End Class
