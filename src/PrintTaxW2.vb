' Builds and prints W-2 forms. A recipient picker loads two list boxes for one filer, one with
' unprinted and one with printed W-2 rows, and SetPrintedW2/SetNotPrintedW2 move rows between the
' lists. Printing fills the shared DtPrintable through PrepareW2 for each selected recipient, may
' add a totals row built from DtCombined (filled by CombinedW2) and may insert a leading void row.
' PrintLast4Ssn can then mask the SSNs. Either print method binds DtPrintable to a Crystal report,
' prints one copy and empties the table, so each batch must be prepared again.
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.TaxSoftware.Model
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Diagnostics.Process
Imports System.Windows.Forms
Imports LanraNix.Utilities

Public Class PrintTaxW2
    Inherits _BaseVM

    ''' <summary>
    ''' Shared by every instance of the class, so rows merged by one instance are printed by
    ''' whichever instance calls a print method. It gets its columns from the first Merge in
    ''' PrepareW2, which PrintTotal and PrintOnSecondForm need before they call NewRow.
    ''' </summary>
    Public Shared DtPrintable As New DataTable
    ''' <summary>
    ''' Set only by the MdiHostVM constructor. Every query, update and FilerVm built here goes
    ''' through it, so the other two constructors leave those methods with Nothing to call.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _Dataset1 As DataSet

    Protected DtWorking As New DataTable
    Protected DtCombined As New DataTable
    Protected dtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Has no rules to check, so every call returns an empty dictionary.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Dim errorList = New Dictionary(Of String, String)

        Return errorList
    End Function

    ''' <summary>
    ''' Returns a user message when the base class's _Context has no filers, otherwise an empty
    ''' string. Filers is cleared first, so calling again rebuilds the list instead of appending
    ''' duplicates.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In _Context.Filers Select f.Id

        Filers.Clear()


        If Not filerIds.Any Then
            Return "There are no filers/payers"
        End If


        For Each filerId As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next

        Return String.Empty
    End Function

    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, _
                ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isEfiled As Integer,
                                                  ByRef searchtop As Boolean) As String
        Dim sqlQuery As String
        Dim taxformTable As String

        Try
            Dim maxChars As String

            taxformTable = String.Empty
            ' Unknown sort texts leave the clause empty, so rows come back in database order.
            ' "Select Sort Option" and "TIN" both sort by TaxId.
            Dim orderClause As String = String.Empty
            ' The 100 spaces go between the name and ClientId in the display string. A non-null
            ' row is therefore always long enough for Substring(0, 24) below, and ClientId stays
            ' in the text that the search filter matches.
            maxChars = New String(" ", 100)
            ' Isolate the selected form table to use.
            If sorting = "Select Sort Option" Then orderClause = " ORDER BY bus.TaxId"
            If sorting = "TIN" Then orderClause = " ORDER BY bus.TaxId"
            If sorting = "First Name" Then orderClause = " ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then orderClause = " ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then orderClause = " ORDER BY bus.EntityName2"

            taxformTable = "IrsFormDataW2"


            If taxformTable = String.Empty Then GoTo thisExit

            'Not Printed Recipients
            sqlQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & maxChars & "' || " &
                taxformTable & ".ClientId as TaxIdAndEntityName  " & _
                            "From BusinessEntity bus, Recipient recip, " & taxformTable & " " & _
                            "where recip.RecipientEntityId = bus.Id " & _
                            "And " & taxformTable & ".RecipientId = recip.Id " & _
                            " And " & taxformTable & ".IsPrinted = 0 and recip.FilerId = " & id

            ' An isEfiled of 0 or 1 adds "IsEfile = 0" or "IsEfile = 1". Only 2 skips that filter,
            ' listing e-filed and non-e-filed rows together.
            If isEfiled <> 2 Then
                sqlQuery += " And " & taxformTable & ".IsEfile = " & isEfiled & " " & orderClause
            Else
                sqlQuery += orderClause
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlQuery)

            ' Takes the first 24 characters of each display string, which start with bus.TaxId,
            ' and passes them to DataEncryption.Decrypt. It then replaces every occurrence of
            ' those characters with the result, so the list shows the decrypted value in front of
            ' the name.
            For i As Integer = 0 To (DtNotPrintRecipients.Rows.Count - 1)
                Dim str As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedstring = DataEncryption.Decrypt(str)
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(str, decryptedstring)
            Next

            ' Both result tables go into one DataSet, unprinted first and printed second. The
            ' second binding source depends on that order through Tables(1).
            Dim ds As New DataSet
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As New BindingSource
            bs.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clears the automatic selection, so neither list starts with a recipient already
            ' picked.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" counts as no search. searchtop picks
            ' which list gets the filter, and the other list's filter is removed. Single quotes
            ' are doubled so a name such as O'Neil stays a valid RowFilter literal.
            If searchtext <> "Search for Recipient" AndAlso searchtop = True Then
                bs.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bs.RemoveFilter()
            End If

            ' The TIN sort is applied again on the decrypted display text, because the ORDER BY
            ' ran on the values stored in the database.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If

            'Already Printed Recipients
            sqlQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & maxChars & "' || " &
                taxformTable & ".ClientId as TaxIdAndEntityName  " & _
                "From BusinessEntity bus, Recipient recip, " & taxformTable & " where " & _
                "recip.RecipientEntityId = bus.Id " & _
                "And  " & taxformTable & ".RecipientId = recip.Id " & _
                " And " & taxformTable & ".IsPrinted = 1 and recip.FilerId = " & id

            If isEfiled <> 2 Then
                sqlQuery += " And " & taxformTable & ".IsEfile = " & isEfiled & " " & orderClause
            Else
                sqlQuery += orderClause
            End If

            ' Same query as above with IsPrinted = 1, so each recipient's W-2 row appears in
            ' exactly one of the two lists.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlQuery)

            For i As Integer = 0 To (DtPrintedRecipients.Rows.Count - 1)
                Dim str As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedstring = DataEncryption.Decrypt(str)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(str, decryptedstring)
            Next

            ds.Tables.Add(DtPrintedRecipients)

            Dim bsPrinted As New BindingSource
            bsPrinted.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsPrinted
            lstbottom.SelectedIndex = -1

            'Do the filtering logic 
            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bsPrinted.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
            Else
                bsPrinted.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bsPrinted.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the lists may be left partly
            ' bound.
            MsgBox(ex.Message)
        End Try

thisExit:

    End Function

    ''' <summary>
    ''' Marks one W-2 row printed by recipient and ClientId. If either argument is not numeric, it
    ''' leaves without touching the database.
    ''' </summary>
    Public Function SetPrintedW2(ByRef id As String, ByRef trans As String) As String

        Try
            If Not IsNumeric(id) OrElse Not IsNumeric(trans) Then Exit Try

            Dim strSQL As String
            strSQL = "UPDATE IrsFormDataW2 SET IsPrinted = 1 "
            strSQL += "WHERE RecipientId = " & id & " And ClientId = " & trans
            _currMdiHostVm.UpdateDetails(strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Reverses SetPrintedW2 and uses the same numeric check, sending the row back to the unprinted
    ''' list the next time the lists are loaded.
    ''' </summary>
    Public Function SetNotPrintedW2(ByRef id As String, ByRef trans As String) As String

        Try
            If Not IsNumeric(id) OrElse Not IsNumeric(trans) Then Exit Try

            Dim strSQL As String
            strSQL = "UPDATE IrsFormDataW2 SET IsPrinted = 0 "
            strSQL += "WHERE RecipientId = " & id & " And ClientId = " & trans
            _currMdiHostVm.UpdateDetails(strSQL)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Loads one recipient's W-2 view rows for payer, payee and transaction. It decrypts R_SSN and
    ''' FEDERALID in place and appends the rows to DtPrintable. Merge keeps rows from earlier calls,
    ''' so a batch grows until a print method clears it.
    ''' </summary>
    Public Sub PrepareW2(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim strSQL As String
        Try
            If Not IsNumeric(payerId) OrElse Not IsNumeric(payeeId) Then Exit Try

            strSQL = "select * from vwTEMP_IrsFormW2PerRecipientPerFiler "
            strSQL += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            dtListbox = _currMdiHostVm.GetDetails(strSQL)

            For i As Integer = 0 To (dtListbox.Rows.Count - 1)
                dtListbox.Rows(i).Item("R_SSN") =
                    DataEncryption.Decrypt(dtListbox.Rows(i).Item("R_SSN").ToString())

                dtListbox.Rows(i).Item("FEDERALID") =
                    DataEncryption.Decrypt(dtListbox.Rows(i).Item("FEDERALID").ToString())
            Next

            DtPrintable.Merge(dtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    Public Sub PrintLast4Ssn()
        ' Exceptions are swallowed, so a missing R_SSN column leaves the values as they were.
        Try
            Dim ssn As String
            Dim finalResult As String = String.Empty
            For i As Integer = 0 To (DtPrintable.Rows.Count - 1)
                ssn = DtPrintable.Rows(i).Item("R_SSN").ToString()
                finalResult = String.Empty

                ' For example, an 11-character value like 123-45-6789 becomes ***-**-6789. A
                ' 10-character value is kept unchanged. A value starting with 000 or 00, or of any
                ' other length, is blanked.
                If Len(ssn) = 11 Then
                    If ssn.Substring(0, 3) <> "000" Then
                        finalResult = "***-**-" + StringUtil.GetRight(ssn, 4)
                    End If
                ElseIf Len(ssn) = 10 Then
                    If ssn.Substring(0, 2) <> "00" Then
                        finalResult = ssn
                    End If
                End If
                DtPrintable.Rows(i).Item("R_SSN") = finalResult
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Collects raw view rows into DtCombined for PrintTotal. These rows are not decrypted and not
    ''' added to DtPrintable. When transId is "99", nothing is queried, and non-numeric payer or
    ''' payee ids are skipped.
    ''' </summary>
    Public Sub CombinedW2(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Dim strSQL As String

        Try
            If transId <> "99" Then
                If Not IsNumeric(payerId) OrElse Not IsNumeric(payeeId) Then Exit Try

                strSQL = "select * from vwTEMP_IrsFormW2PerRecipientPerFiler "
                strSQL += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(strSQL)
                DtCombined.Merge(DtWorking)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        ' Runs only when CombinedW2 has gathered rows and transid is "99". Otherwise DtCombined
        ' keeps its rows for a later call.
        If DtCombined.Rows.Count <> 0 Then
            If transid = "99" Then
                Dim Dt1 As DataTable
                Dt1 = DtCombined.Copy()
                Try

                    Dim businessname As String
                    Dim strpayees As String
                    Dim strWagesTotal As String
                    Dim strtxTotal As String
                    ' The totals row takes the payer name from the first combined row. The
                    ' recipient count is written into Phone, with the label text in FilerCity.
                    businessname = Dt1.Rows(0)("P_NAME").ToString
                    strpayees = Dt1.Rows.Count.ToString

                    ' Compute returns DBNull when a column holds only nulls, so ToString gives "".
                    ' The matching If below then leaves that column of the totals row unset.
                    strWagesTotal = Dt1.Compute("SUM(WAGES)", "").ToString
                    strtxTotal = Dt1.Compute("SUM(FEDTX_WH)", "").ToString

                    Dim strWages2005Total, strtx2005Total As String

                    strWages2005Total = Dt1.Compute("SUM(SS_WAGES)", "").ToString
                    strtx2005Total = Dt1.Compute("SUM(SSTX_WH)", "").ToString
                    Dim strMedTxWages, strMedTx As String

                    strMedTxWages = Dt1.Compute("SUM(MED_WAGES)", "").ToString
                    strMedTx = Dt1.Compute("SUM(MEDTX_WH)", "").ToString
                    Dim strSSTips, strAllocTips As String

                    strSSTips = Dt1.Compute("SUM(SS_TIPS)", "").ToString
                    strAllocTips = Dt1.Compute("SUM(ALLOC_TIPS)", "").ToString
                    Dim strDepBenf, strNonPlan As String

                    strDepBenf = Dt1.Compute("SUM(DEP_BENF)", "").ToString
                    strNonPlan = Dt1.Compute("SUM(NON_PLAN)", "").ToString

                    Dim AmtA, AmtB, AmtC, AmtD As String

                    AmtA = Dt1.Compute("SUM(AmtA)", "").ToString
                    AmtB = Dt1.Compute("SUM(AmtB)", "").ToString
                    AmtC = Dt1.Compute("SUM(AmtC)", "").ToString
                    AmtD = Dt1.Compute("SUM(AmtD)", "").ToString


                    Dim AmtStateWages1, AmtStateWages2, AmtStateIncome1, AmtStateIncome2, AmtLocalWages1, AmtLocalWages2, AmtLocalIncome1, AmtLocalIncome2 As String

                    AmtStateWages1 = Dt1.Compute("SUM(AmtStateWages1)", "").ToString
                    AmtStateWages2 = Dt1.Compute("SUM(AmtStateWages2)", "").ToString


                    AmtStateIncome1 = Dt1.Compute("SUM(AmtStateIncome1)", "").ToString
                    AmtStateIncome2 = Dt1.Compute("SUM(AmtStateIncome2)", "").ToString


                    AmtLocalWages1 = Dt1.Compute("SUM(AmtLocalWages1)", "").ToString
                    AmtLocalWages2 = Dt1.Compute("SUM(AmtLocalWages2)", "").ToString


                    AmtLocalIncome1 = Dt1.Compute("SUM(AmtLocalIncome1)", "").ToString
                    AmtLocalIncome2 = Dt1.Compute("SUM(AmtLocalIncome2)", "").ToString


                    Dim row As DataRow = DtPrintable.NewRow
                    row("P_NAME") = businessname
                    row("P_NAME2") = String.Empty
                    row("FilerCity") = "Total number of recipients "
                    row("Phone") = strpayees


                    ' For example, with WAGES of 1000 and 2500 in two combined rows, strWagesTotal
                    ' is "3500" and Phone is "2".
                    If strWagesTotal <> "" Then
                        row("WAGES") = strWagesTotal
                    End If
                    If strtxTotal <> "" Then
                        row("FEDTX_WH") = strtxTotal
                    End If
                    If strWages2005Total <> "" Then
                        row("SS_WAGES") = strWages2005Total
                    End If
                    If strtx2005Total <> "" Then
                        row("SSTX_WH") = strtx2005Total
                    End If

                    If strMedTxWages <> "" Then
                        row("MED_WAGES") = strMedTxWages
                    End If

                    If strMedTx <> "" Then
                        row("MEDTX_WH") = strMedTx
                    End If

                    If strSSTips <> "" Then
                        row("SS_TIPS") = strSSTips
                    End If

                    If strAllocTips <> "" Then
                        row("ALLOC_TIPS") = strAllocTips
                    End If

                    If strDepBenf <> "" Then
                        row("DEP_BENF") = strDepBenf
                    End If

                    If strNonPlan <> "" Then
                        row("NON_PLAN") = strNonPlan
                    End If

                    If AmtA <> "" Then
                        row("AmtA") = AmtA
                    End If

                    If AmtB <> "" Then
                        row("AmtB") = AmtB
                    End If
                    If AmtC <> "" Then
                        row("AmtC") = AmtC
                    End If
                    If AmtD <> "" Then
                        row("AmtD") = AmtD
                    End If


                    If AmtStateWages1 <> "" Then
                        row("AmtStateWages1") = AmtStateWages1
                    End If

                    If AmtStateWages2 <> "" Then
                        row("AmtStateWages2") = AmtStateWages2
                    End If

                    If AmtStateIncome1 <> "" Then
                        row("AmtStateIncome1") = AmtStateIncome1
                    End If

                    If AmtStateIncome2 <> "" Then
                        row("AmtStateIncome2") = AmtStateIncome2
                    End If

                    If AmtLocalWages1 <> "" Then
                        row("AmtLocalWages1") = AmtLocalWages1
                    End If

                    If AmtLocalWages2 <> "" Then
                        row("AmtLocalWages2") = AmtLocalWages2
                    End If

                    If AmtLocalIncome1 <> "" Then
                        row("AmtLocalIncome1") = AmtLocalIncome1
                    End If

                    If AmtLocalIncome2 <> "" Then
                        row("AmtLocalIncome2") = AmtLocalIncome2
                    End If
                    ' The totals row is flagged IsVoid like the blank row from PrintOnSecondForm,
                    ' and it is added after every recipient row already in DtPrintable.
                    row("IsVoid") = True

                    DtPrintable.Rows.Add(row)

                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    ' Runs even after an error, so each totals row only counts rows combined since
                    ' the previous total.
                    DtCombined.Clear()
                    Dt1.Clear()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts a row at index 0 whose only set value is IsVoid = True, pushing every prepared W-2
    ''' down one position on the report. Errors are ignored.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim Isvoid As Boolean
            Isvoid = True
            Dim index As Integer = 0
            Dim rowIndex As DataRow = DtPrintable.NewRow()
            rowIndex("IsVoid") = Isvoid
            DtPrintable.Rows.InsertAt(rowIndex, index)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The margin arguments are strings converted implicitly on assignment. Without formatTwo, the
    ''' top and left page margins are set. With formatTwo, the top and bottom values become the
    ''' heights of the two group sections instead, and only the left margin is set on the page.
    ''' </summary>
    Public Sub PrintW2Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)

        Try
            Dim defaultMargins As PageMargins
            defaultMargins = cr.PrintOptions.PageMargins

            If Not formatTwo Then
                defaultMargins.topMargin = topmargin
                defaultMargins.leftMargin = leftright
            Else
                Dim groupHeader1 As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
                Dim groupFooter1 As Section = cr.ReportDefinition.Sections("GroupFooterSection1")

                groupHeader1.Height = topmargin
                groupFooter1.Height = bottommargin
                defaultMargins.leftMargin = leftright
            End If

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(defaultMargins)

            ' A DataTable can belong to only one DataSet at a time, so DtPrintable is removed
            ' again after printing. Otherwise the next print's Tables.Add would fail.
            _Dataset1 = New DataSet
            _Dataset1.Tables.Clear()
            _Dataset1.Tables.Add(DtPrintable)

            cr.SetDataSource(_Dataset1.Tables(0))
            ' One copy, not collated, all pages.
            cr.PrintToPrinter(1, False, 0, 0)

            ' Emptying DtPrintable after the print job means the next batch has to be built again
            ' through PrepareW2.
            dtListbox.Clear()
            DtPrintable.Clear()
            _Dataset1.Tables.Remove(DtPrintable)
            ' The report is closed and disposed on both paths, so callers cannot reuse cr after
            ' this call.
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            dtListbox.Clear()
            DtPrintable.Clear()
            ' The table count guard skips the removal when the failure came before DtPrintable was
            ' added to the new DataSet.
            If _Dataset1 IsNot Nothing AndAlso _Dataset1.Tables.Count > 0 Then _Dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()

            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as PrintW2Preprinted without any margin or section changes. The report's own
    ''' layout positions the data, and cleanup runs on both paths.
    ''' </summary>
    Public Sub PrintW2LaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            _Dataset1 = New DataSet
            _Dataset1.Tables.Clear()
            _Dataset1.Tables.Add(DtPrintable)
            cr.SetDataSource(_Dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            dtListbox.Clear()
            DtPrintable.Clear()
            _Dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            dtListbox.Clear()
            DtPrintable.Clear()
            If _Dataset1 IsNot Nothing AndAlso _Dataset1.Tables.Count > 0 Then _Dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub


End Class
