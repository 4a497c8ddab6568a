' Drives printing of 1099-A forms: it lists a filer's recipients in a not-yet-printed list box and
' a printed one, moves forms between them through the IsPrinted flag, gathers the selected rows
' into a print table and sends that table to a Crystal Reports document. All queries and updates
' go through the MDI host view model, which only the constructor taking it sets. Prepare1099A
' merges each selected recipient's rows into the shared PrintRecords table, and Combined1099A
' merges them into CombinedRecords. Client id "98" marks a void form and "99" asks PrintTotal for
' a totals row. PrintTotal appends those extra rows, and either print method binds PrintRecords to
' the report, prints it and clears it for the next run.
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports LanraNix.Utilities

Public Class PrintTax1099a
    Inherits _BaseVM

    ''' <summary>
    ''' The host that runs every SQL query and update here; only the first constructor sets it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected CombinedRecords As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    ''' <summary>
    ''' Shared by all instances, so rows gathered through one instance are printed and cleared
    ''' through any other. It starts with no columns and gets its schema from the first Merge.
    ''' </summary>
    Public Shared PrintRecords As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set when client id "98" is seen, and PrintTotal reads it to add a void row. Combined1099A
    ''' clears it for any normal id, but Prepare1099A never does.
    ''' </summary>
    Private _bVoid As Boolean = False
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        MyBase.New()
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New()
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' There are no validation rules, so the empty dictionary means no errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Function GetFilers() As String
        Dim qry = From f In _Context.Filers
                  Select f.Id

        ' The list is cleared before the emptiness check, so with no filers it stays empty and the
        ' message is returned. An empty string means success.
        Filers.Clear()
        If qry.Any = False Then
            Return "There are no filers/payers"
        End If
        For Each filerId In qry
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next
        Return String.Empty
    End Function

    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim sqlstr, datasetname As String
            Dim spaces As String = String.Empty
            Dim orderby As String = String.Empty
            spaces = StrDup(100, " ")

            ' Both the placeholder and "TIN" sort by TaxId. Any other value leaves orderby empty,
            ' so the SQL has no ORDER BY.
            If sorting = "Select Sort Option" Then
                orderby = "ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                orderby = "ORDER BY bus.TaxId"
            ElseIf sorting = "First Name" Then
                orderby = "ORDER BY bus.PersNameFirst"
            ElseIf sorting = "Last Name" Then
                orderby = "ORDER BY bus.PersNameLast"
            ElseIf sorting = "Company Name" Then
                orderby = "ORDER BY bus.EntityName2"
            End If

            datasetname = "IrsFormData1099A"

            If datasetname = String.Empty Then
                Exit Function
            End If

            ' Each display string is the still-encrypted TaxId, a dash, the names, 100 spaces and
            ' the ClientId, which pushes the ClientId far right of the visible text. Only rows
            ' with IsPrinted 'False' for this filer go to the top list.
            sqlstr = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & datasetname & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & datasetname & " where recip.RecipientEntityId = bus.Id And " & datasetname & ".RecipientId = recip.Id  And " & datasetname & ".IsPrinted = 'False' and recip.FilerId = " & id
            If isCorrected = True Then
                sqlstr = sqlstr + " And " & datasetname & ".IsCorrected = 'True' "
            End If
            ' An isEfiled of 2 means any e-file state; other values filter on IsEfile. orderby is
            ' appended in either branch, after any IsCorrected filter.
            If isEfiled <> 2 Then
                sqlstr = sqlstr + " And " & datasetname & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlstr = sqlstr + orderby
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlstr)

            ' The first 24 characters are taken as the encrypted TaxId and replaced in place by
            ' its decrypted text. A shorter string makes Substring throw, which lands in the catch
            ' and shows the message.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim taxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim z As Object = DataEncryption.Decrypt(taxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(taxId, CStr(z))
            Next

            Dim ds1 As New DataSet
            ds1.Tables.Add(DtNotPrintRecipients)
            Dim bindingsource As New BindingSource
            bindingsource.DataSource = ds1.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingsource
            lstTop.SelectedIndex = -1

            ' Only one list is filtered per call: the top one when searchtop is True, the bottom
            ' one otherwise. Single quotes are doubled so the filter expression stays valid; for
            ' example, O'Neil becomes O''Neil.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                bindingsource.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bindingsource.RemoveFilter()
            End If
            ' ORDER BY bus.TaxId ordered the encrypted values. TIN order is therefore reapplied
            ' here on the decrypted display text, which starts with the TIN.
            If sorting = "TIN" Then
                bindingsource.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as the top list but for IsPrinted 'True', with the same IsCorrected,
            ' IsEfile and ordering rules.
            sqlstr = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & spaces & "' + " & datasetname & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & datasetname & " where recip.RecipientEntityId = bus.Id And  " & datasetname & ".RecipientId = recip.Id  And " & datasetname & ".IsPrinted = 'True' and recip.FilerId = " & id
            If isCorrected = True Then
                sqlstr = sqlstr + " And " & datasetname & ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                sqlstr = sqlstr + " And " & datasetname & ".IsEfile = " & isEfiled & " " & orderby
            Else
                sqlstr = sqlstr + orderby
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlstr)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim taxId As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim z As Object = DataEncryption.Decrypt(taxId)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(taxId, CStr(z))
            Next

            ' The printed table is the second one added to ds1, so the bottom list binds to
            ' Tables(1).
            ds1.Tables.Add(DtPrintedRecipients)
            Dim bindingsource2 As New BindingSource
            bindingsource2.DataSource = ds1.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingsource2
            lstbottom.SelectedIndex = -1

            If searchtext <> "Search for Recipient" AndAlso searchtop = False Then
                bindingsource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bindingsource2.RemoveFilter()
            End If
            If sorting = "TIN" Then
                bindingsource2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function SetPrinted1099A(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String
            ' After this update, the next PopulateRecipientsForPrinting call shows this
            ' recipient's form for this ClientId in the printed list. Quotes in both keys are
            ' doubled.
            sqlstr = "UPDATE IrsFormData1099A SET IsPrinted = 'True' "
            sqlstr = sqlstr & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(sqlstr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Function SetNotPrinted1099A(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String
            ' Reverse of SetPrinted1099A: the row returns to the not-printed list on the next
            ' population.
            sqlstr = "UPDATE IrsFormData1099A SET IsPrinted = 'False' "
            sqlstr = sqlstr & "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(sqlstr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    Public Sub Prepare1099A(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim sqlstr As String
            ' "98" (void) and "99" (total) are marker ids with no form row, so no query runs for
            ' them.
            If transId <> "98" AndAlso transId <> "99" Then
                sqlstr = "select * from vwTEMP_IrsForm1099aPerRecipientPerFiler "
                sqlstr = sqlstr & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtListbox = _currMdiHostVm.GetDetails(sqlstr)
                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    ' SSN and federal id are decrypted before merging, so PrintRecords holds plain
                    ' values that PrintLast4Ssn can mask.
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString())
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
                Next
                ' Merge appends to the shared table and, on first use, adds the view's columns to
                ' it.
                PrintRecords.Merge(DtListbox)
            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' An 11-character SSN is masked, e.g. "123-45-6789" becomes "***-**-6789". A 10-character
    ''' value, e.g. "12-3456789", is kept as it is. Values starting "000" or "00", and values of
    ''' any other length such as "XTF" on the void and total rows, print blank.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim ssnToCompare As String
            Dim masked As String = String.Empty
            ' Works on decrypted values and rewrites R_SSN in place. A second pass changes
            ' nothing, since "***-**-6789" is still 11 characters not starting "000" and maps to
            ' itself.
            For k As Integer = 0 To PrintRecords.Rows.Count - 1
                ssnToCompare = PrintRecords.Rows(k)("R_SSN").ToString()
                masked = String.Empty
                If Len(ssnToCompare) = 11 Then
                    If ssnToCompare.Substring(0, 3) <> "000" Then
                        masked = "***-**-" & StringUtil.GetRight(ssnToCompare, 4)
                    End If
                ElseIf Len(ssnToCompare) = 10 Then
                    If ssnToCompare.Substring(0, 2) <> "00" Then
                        masked = ssnToCompare
                    End If
                End If
                PrintRecords.Rows(k)("R_SSN") = masked

            Next
        Catch ex As Exception
        End Try

    End Sub

    Public Sub Combined1099A(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim sqlstr As String
            ' Same lookup as Prepare1099A, but rows are not decrypted. They go to CombinedRecords,
            ' which feeds only the count and sums in PrintTotal.
            If transId <> "98" AndAlso transId <> "99" Then
                sqlstr = "select * from vwTEMP_IrsForm1099aPerRecipientPerFiler "
                sqlstr = sqlstr & "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(sqlstr)
                CombinedRecords.Merge(DtWorking)
                ' Any normal id clears the void flag, so the flag reflects whichever id came last.
                _bVoid = False

            ElseIf transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds a placeholder row whose ZZZ names and ID_CLIENT "98" mark a void form. PrintRecords
    ''' must already have these columns from an earlier merge; otherwise setting a field throws and
    ''' the message is shown.
    ''' </summary>
    Private Sub CreateVoidRecord1099A(ByRef payerid As String)
        Try
            Dim row As DataRow
            row = PrintRecords.NewRow
            row("ACCT_NO") = "ZZZZZZZ"
            row("R_SSN") = "XTF"
            row("R_FNAME") = "ZZZ"
            row("R_LNAME") = "ZZZ"
            row("R_NAME2") = "ZZZ"
            row("ID_CLIENT") = "98"
            row("IsVoid") = True
            PrintRecords.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        ' The void row is added before the empty check, so it appears even with no combined
        ' records. _bVoid is not cleared here, so each call made while it stays True adds another
        ' void row.
        If _bVoid = True Then
            CreateVoidRecord1099A(payerId)
        End If
        If CombinedRecords.Rows.Count = 0 Then
            Exit Sub
        End If
        If transid = "99" Then
            ' Sums are taken from a copy. For example, three rows with Balance 100, 200 and 50
            ' give Phone "3" and Balance "350". Compute returns DBNull when there is no value to
            ' sum, and ToString turns that into "", so that column stays unset.
            Dim dtClone As DataTable = CombinedRecords.Copy()
            Try
                Dim payername As String = dtClone.Rows(0)("P_NAME").ToString()
                Dim totalRecipient As String = dtClone.Rows.Count.ToString()
                Dim sumOfBalance As String = dtClone.Compute("SUM(Balance)", "").ToString()
                Dim sumOfFairMarket As String = dtClone.Compute("SUM(FairMarket)", "").ToString()
                Dim row As DataRow
                row = PrintRecords.NewRow

                row("P_NAME") = payername
                row("P_NAME2") = String.Empty
                ' FilerCity and Phone are reused to carry the label and the recipient count on the
                ' totals row.
                row("FilerCity") = "Total number of recipients "
                row("Phone") = totalRecipient

                If sumOfBalance <> "" Then
                    row("Balance") = sumOfBalance
                End If

                If sumOfFairMarket <> "" Then
                    row("FairMarket") = sumOfFairMarket
                End If

                ' IsVoid True, R_SSN "XTF" and PERSID 99999 mark this as a totals row rather than
                ' a recipient's form; PrintLast4Ssn blanks the "XTF".
                row("IsVoid") = True
                row("R_SSN") = "XTF"
                row("PERSID") = "99999"

                row("ID_CLIENT") = "99"
                PrintRecords.Rows.Add(row)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Cleared even on failure, so the next batch of totals starts from zero. For ids
                ' other than "99" the records keep accumulating.
                CombinedRecords.Clear()
                dtClone.Clear()
            End Try
        End If
    End Sub

    Public Sub Print1099APreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim pgmargin As CrystalDecisions.Shared.PageMargins = cr.PrintOptions.PageMargins
            Dim section1 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim section2 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupFooterSection1")
            ' The group header and footer heights act as top and bottom margins, and the left
            ' margin is set directly. CInt throws on non-numeric text, which goes to the catch.
            section1.Height = CInt(topmargin)
            section2.Height = CInt(bottommargin)
            pgmargin.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(pgmargin)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet at a time. The shared PrintRecords is
            ' therefore removed again afterwards; otherwise adding it to the next new DataSet
            ' would throw.
            _dataset1.Tables.Add(PrintRecords)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Passing 0, 0 prints every page, as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            ' Clear drops the rows but keeps the columns, so the next merge and the void and total
            ' rows still find their schema. The report is closed and disposed here, so the caller
            ' can't reuse cr.
            PrintRecords.Clear()
            _dataset1.Tables.Remove(PrintRecords)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintRecords.Clear()
            ' Cleanup mirrors the success path. The table is removed only if it was added before
            ' the failure.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Contains(PrintRecords.TableName) Then
                _dataset1.Tables.Remove(PrintRecords)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the preprinted path, without the margin or section changes.
    ''' </summary>
    Public Sub Print1099ALaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintRecords)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            PrintRecords.Clear()
            _dataset1.Tables.Remove(PrintRecords)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintRecords.Clear()
            ' Only PrintRecords is ever added to this DataSet, so a non-zero count means it was
            ' added before the failure.
            If (_dataset1.Tables.Count > 0) Then
                _dataset1.Tables.Remove(PrintRecords)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
