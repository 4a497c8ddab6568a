' Handles 1099-B printing. It lists a filer's recipients as not-printed and printed sets in two
' list boxes, and it sets or clears the IsPrinted flag on single form rows. It also gathers
' decrypted form rows into the shared RecipientRows table, which a Crystal Reports document then
' prints. Prepare1099B must fill RecipientRows before PrintLast4Ssn, PrintTotal or
' PrintOnSecondForm write to it, because its first merge supplies the table's columns. The print
' methods then bind RecipientRows to the report and empty it.
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

Public Class PrintTax1099b
    Inherits _BaseVM

    ''' <summary>
    ''' Only the MdiHostVM constructor sets this. Every query and update below, and each FilerVm
    ''' built by GetFilers, depends on it.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Dim _dataset1 As DataSet
    ''' <summary>
    ''' Shared by all instances, so rows merged by one instance stay until a print method clears
    ''' them. It starts with no columns and takes its schema from the first merged view result.
    ''' </summary>
    Public Shared RecipientRows As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects the view rows from each Combined1099B call until PrintTotal sums them and clears
    ''' it.
    ''' </summary>
    Protected CombinedTable As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"


    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        MyBase.New()
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        MyBase.New()
        CurrFilerVm = currentFilerVm
    End Sub
    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Rebuilds Filers from scratch, one FilerVm per filer Id. It returns a message when there are
    ''' none and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim query = From f In _Context.Filers Select f.Id

        Filers.Clear()
        If Not query.Any Then Return "There are no filers/payers"

        For Each filerId In query
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next
        Return String.Empty
    End Function
    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function
    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException
    End Function
    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Turns text into a SQL integer literal or NULL. For example, "42" becomes 42 and "4a" becomes
    ''' NULL, so a WHERE RecipientId = NULL test matches no row.
    ''' </summary>
    Private Shared Function SqlNumber(ByVal value As String) As String
        Dim number As Long
        If Long.TryParse(value, number) Then Return number.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "NULL"
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside a SQL string literal, so A'B becomes A''B.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function


    ''' <summary>
    ''' Fills lstTop with the filer's not-printed 1099-B recipients and lstbottom with the printed
    ''' ones. Both lists come from the same query shape and differ only in the IsPrinted test. The
    ''' search text filters just one list, picked by searchtop.
    ''' </summary>
    Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox,
                                           ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String,
                                           ByRef isCorrected As Boolean, ByRef isEfiled As Integer,
                                           ByRef searchtop As Boolean) As String
        Try
            Dim taxcodetable As String = String.Empty
            Dim sqlstr As String
            Dim strsort As String = String.Empty
            Dim strSpace As String
            strSpace = New String(" "c, 100)

            ' "Select Sort Option" and "TIN" both order by TaxId. Any other sorting value leaves
            ' strsort empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then
                strsort = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strsort = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strsort = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strsort = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strsort = "ORDER BY bus.EntityName2"
            End If
            taxcodetable = "IrsFormData1099b"
            If taxcodetable = String.Empty Then Exit Try

            'Not Printed Recipient
            sqlstr = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + " &
                    "bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & strSpace & "' + " &
                     taxcodetable & ".ClientId as TaxIdAndEntityName  " &
                   "From BusinessEntity bus, Recipient recip, " & taxcodetable &
                   " where recip.RecipientEntityId = bus.Id And " &
                   taxcodetable & ".RecipientId = recip.Id  And " &
                     taxcodetable & ".IsPrinted = 'False' and recip.FilerId = " & id
            ' isCorrected narrows the list to corrected forms. An isEfiled of 2 skips the IsEfile
            ' test, and any other value must equal IsEfile.
            If isCorrected = True Then
                sqlstr = sqlstr & " And " & taxcodetable & ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                sqlstr = sqlstr & " And " & taxcodetable & ".IsEfile = " & isEfiled & " " & strsort

            Else
                sqlstr &= strsort
            End If

            ' The display text is the TaxId followed by the names, 100 spaces and the ClientId.
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlstr)

            ' Decrypt the TaxId value
            For index = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The first 24 characters of the display text are taken as the encrypted TaxId.
                ' They are decrypted and replaced in place, which assumes every TaxId value fills
                ' exactly that width.
                Dim encryptedtext As String = DtNotPrintRecipients.Rows(index)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptvalue As Object
                decryptvalue = DataEncryption.Decrypt(encryptedtext)
                DtNotPrintRecipients.Rows(index)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(index)("TaxIdAndEntityName").ToString().Replace(encryptedtext, decryptvalue)
            Next
            Dim ds As New DataSet

            ' The not-printed table becomes ds.Tables(0) and the printed one ds.Tables(1). Each
            ' list box binds through its own BindingSource.
            ds.Tables.Add(DtNotPrintRecipients)

            Dim bsTop As New BindingSource()
            bsTop.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsTop
            ' Leaves nothing selected after rebinding.
            lstTop.SelectedIndex = -1
            ' The placeholder text means no search. Otherwise the LIKE filter with % on both sides
            ' matches the text anywhere in the decrypted display string, and only the top list is
            ' filtered when searchtop is True.
            If searchtext <> "Search for Recipient" Then
                If searchtop <> False Then
                    bsTop.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsTop.RemoveFilter()
                End If
            Else
                bsTop.RemoveFilter()
            End If

            ' The SQL ordered by the stored TaxId. This re-sorts the list by the decrypted display
            ' text, which begins with the TIN.
            If sorting = "TIN" Then
                bsTop.Sort = "TaxIdAndEntityName ASC"
            End If

            'Printed Recipient
            sqlstr = "Select recip.Id as Id, " &
                                    "bus.TaxId + ' - ' + bus.PersNameLast + ' ' + " &
                    "bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & strSpace & "' + " &
                     taxcodetable & ".ClientId as TaxIdAndEntityName  " &
                   "From BusinessEntity bus, Recipient recip, " & taxcodetable &
                   " where recip.RecipientEntityId = bus.Id And  " &
                   taxcodetable & ".RecipientId = recip.Id  And " &
                     taxcodetable & ".IsPrinted = 'True' and recip.FilerId = " & id
            If isCorrected = True Then
                sqlstr = sqlstr & " And " & taxcodetable & ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                sqlstr = sqlstr & " And " & taxcodetable & ".IsEfile = " & isEfiled & " " & strsort
            Else
                sqlstr &= strsort
            End If

            ' Same decryption as for the not-printed list.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlstr)

            ' Decrypt the TaxId value
            For index = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedtext As String = DtPrintedRecipients.Rows(index)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptvalue As Object
                decryptvalue = DataEncryption.Decrypt(encryptedtext)
                DtPrintedRecipients.Rows(index)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(index)("TaxIdAndEntityName").ToString().Replace(encryptedtext, decryptvalue)
            Next

            ds.Tables.Add(DtPrintedRecipients)

            Dim bs1 As New BindingSource()

            bs1.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bs1
            lstbottom.SelectedIndex = -1
            ' Mirror of the top list: the bottom list is filtered only when searchtop is False.
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    bs1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bs1.RemoveFilter()
                End If
            Else
                bs1.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bs1.Sort = "TaxIdAndEntityName ASC"

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Marks one form row as printed, matched by recipient Id and ClientId together. A non-numeric
    ''' id yields NULL and updates nothing. Errors are shown in a message box.
    ''' </summary>
    Function SetPrinted99B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String

            sqlstr = "UPDATE IrsFormData1099b SET IsPrinted = 'True' "

            ' Only the form row that matches both the recipient and the ClientId is updated.
            ' Errors are shown in a message box.
            sqlstr = sqlstr & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = '" & SqlText(trans) & "'"
            _currMdiHostVm.UpdateDetails(sqlstr)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Reverse of SetPrinted99B: sets IsPrinted back to 'False' for the same recipient and ClientId
    ''' pair.
    ''' </summary>
    Function SetNotPrinted99B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String

            sqlstr = "UPDATE IrsFormData1099b SET IsPrinted = 'False' "

            sqlstr = sqlstr & "WHERE RecipientId = " & SqlNumber(id) & " And ClientId = '" & SqlText(trans) & "'"
            _currMdiHostVm.UpdateDetails(sqlstr)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Loads the form rows for one payer, payee and ClientId from the view. It decrypts them and
    ''' appends them to RecipientRows, ready for printing.
    ''' </summary>
    Sub Prepare1099B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            Dim sqlstr As String
            sqlstr = "select * from vwTEMP_IrsForm1099bPerRecipientPerFiler "
            sqlstr = sqlstr & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & "" &
                 " AND ID_CLIENT = '" & SqlText(transId) & "'"

            DtListbox = _currMdiHostVm.GetDetails(sqlstr)

            ' Decrypt the TaxId value
            For index = 0 To DtListbox.Rows.Count - 1
                ' Both the recipient number R_SSN and the payer FEDERALID are stored encrypted and
                ' are replaced with plain values before the report sees them.
                Dim encryptedRSsn As String = DtListbox.Rows(index)("R_SSN").ToString()
                Dim decryptRvalue As Object
                decryptRvalue = DataEncryption.Decrypt(encryptedRSsn)
                DtListbox.Rows(index)("R_SSN") = decryptRvalue

                Dim encryptedPSsn As String = DtListbox.Rows(index)("FEDERALID").ToString()
                Dim decryptPvalue As Object
                decryptPvalue = DataEncryption.Decrypt(encryptedPSsn)
                DtListbox.Rows(index)("FEDERALID") = decryptPvalue
            Next

            ' The first merge into the empty shared table adds its columns. Later merges append
            ' the rows of each further form.
            RecipientRows.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Masks R_SSN in every row of RecipientRows. An 11-character value not starting with "000"
    ''' shows only its last four characters, so 123-45-6789 becomes ***-**-6789. A 10-character
    ''' value not starting with "00" is kept whole. Any other value becomes empty.
    ''' </summary>
    Sub PrintLast4Ssn()
        Try
            Dim lastssn As String
            Dim sqlstr As String = String.Empty
            For indexj = 0 To RecipientRows.Rows.Count - 1

                lastssn = RecipientRows.Rows(indexj)("R_SSN").ToString()
                sqlstr = String.Empty

                If Len(lastssn) = 11 Then
                    If (lastssn.Substring(0, 3) <> "000") Then
                        sqlstr = "***-**-" + StringUtil.GetRight(lastssn, 4)
                    End If
                ElseIf Len(lastssn) = 10 Then
                    If (lastssn.Substring(0, 2) <> "00") Then
                        sqlstr = lastssn
                    End If
                End If

                RecipientRows.Rows(indexj)("R_SSN") = sqlstr
            Next

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds a form's view rows to CombinedTable for later totalling. A transId of "99" adds
    ''' nothing, because that value is what makes PrintTotal run.
    ''' </summary>
    Sub Combined1099B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId <> "99" Then

                Dim sqlstr As String
                sqlstr = "select * from vwTEMP_IrsForm1099bPerRecipientPerFiler "
                sqlstr = sqlstr & "Where CompFedId = " & SqlNumber(payerId) & " AND PERSID = " & SqlNumber(payeeId) & "" &
                     " AND ID_CLIENT = '" & SqlText(transId) & "'"

                DtWorking = _currMdiHostVm.GetDetails(sqlstr)
                CombinedTable.Merge(DtWorking)
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Does nothing unless CombinedTable has rows and transid is "99". It then appends one totals
    ''' row to RecipientRows, marked IsVoid.
    ''' </summary>
    Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        '  PARAMETER CONTROL
        If CombinedTable.Rows.Count = 0 Then Exit Sub
        If transid = "99" Then
            ' Sums over all rows of a copy. A column that is null in every row sums to DBNull,
            ' which turns into "" and leaves that column unset.
            Dim dtcopy As DataTable = CombinedTable.Copy

            Try
                Dim isvoid As Boolean
                isvoid = True
                Dim filercity As String = "Total number of recipients "
                Dim companyname As String
                Dim phone As String
                companyname = dtcopy.Rows(0).Item("P_NAME").ToString()
                ' Phone carries the row count, and FilerCity carries the label. With 3 combined
                ' rows whose Proceeds are 100, 200 and null, the row shows "Total number of
                ' recipients", 3 and Proceeds 300.
                phone = dtcopy.Rows.Count.ToString

                Dim proceeds As String = dtcopy.Compute("SUM(Proceeds)", "").ToString()
                Dim costs As String = dtcopy.Compute("SUM(Costs)", "").ToString()
                Dim market As String = dtcopy.Compute("SUM(Market)", "").ToString()
                Dim washsales As String = dtcopy.Compute("SUM(WashSales)", "").ToString()
                Dim fedtax As String = dtcopy.Compute("SUM(FedTax)", "").ToString()
                Dim currentclosedcontract As String = dtcopy.Compute("SUM(CurrentClosedContract)", "").ToString()
                Dim prioropen As String = dtcopy.Compute("SUM(PriorOpenContract)", "").ToString()
                Dim currentopen As String = dtcopy.Compute("SUM(CurrentOpenContract)", "").ToString()
                Dim ap As String = dtcopy.Compute("SUM(AggregateProfit)", "").ToString()
                Dim barter As String = dtcopy.Compute("SUM(Bartering)", "").ToString()
                Dim state1 As String = dtcopy.Compute("SUM(StateTax1)", "").ToString()
                Dim state2 As String = dtcopy.Compute("SUM(StateTax2)", "").ToString()

                Dim drNew As DataRow = RecipientRows.NewRow()

                drNew.Item("P_NAME") = companyname
                drNew.Item("P_NAME2") = String.Empty
                drNew.Item("FilerCity") = filercity
                drNew.Item("Phone") = phone

                If proceeds <> "" Then drNew.Item("Proceeds") = proceeds
                If costs <> "" Then drNew.Item("Costs") = costs
                If market <> "" Then drNew.Item("Market") = market
                If washsales <> "" Then drNew.Item("WashSales") = washsales
                If fedtax <> "" Then drNew.Item("FedTax") = fedtax
                If currentclosedcontract <> "" Then drNew.Item("CurrentClosedContract") = currentclosedcontract
                If prioropen <> "" Then drNew.Item("PriorOpenContract") = prioropen
                If currentopen <> "" Then drNew.Item("CurrentOpenContract") = currentopen
                If ap <> "" Then drNew.Item("AggregateProfit") = ap
                If barter <> "" Then drNew.Item("Bartering") = barter
                If state1 <> "" Then drNew.Item("StateTax1") = state1
                If state2 <> "" Then drNew.Item("StateTax2") = state2

                drNew.Item("IsVoid") = isvoid
                RecipientRows.Rows.Add(drNew)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                ' Clearing here, even after an error, makes the next batch start from an empty
                ' CombinedTable.
                CombinedTable.Clear()
                dtcopy.Clear()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Inserts a blank row at the top of RecipientRows that sets only IsVoid to True. Everything
    ''' already in the table moves down one position.
    ''' </summary>
    Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim xtrue As Boolean
            xtrue = True
            Dim k As Integer
            k = 0
            Dim drNew1 As DataRow = RecipientRows.NewRow()

            drNew1.Item("IsVoid") = xtrue
            RecipientRows.Rows.InsertAt(drNew1, k)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Prints RecipientRows on pre-printed forms. Section heights and the left margin come from the
    ''' margin strings, and CInt makes a non-numeric string fail into the catch.
    ''' </summary>
    Sub Print1099BPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument,
                             ByRef topmargin As String,
                             ByRef bottommargin As String,
                             ByRef leftright As String, ByVal formatTwo As Boolean)

        Try
            Dim pgMargins = cr.PrintOptions.PageMargins
            Dim groupHeader = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim groupFooter = cr.ReportDefinition.Sections("GroupFooterSection1")

            ' The top and bottom margins are applied as the group header and footer heights, so
            ' each group is offset on the page.
            groupHeader.Height = CInt(topmargin)
            groupFooter.Height = CInt(bottommargin)
            pgMargins.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(pgMargins)
            ' RecipientRows is placed in a fresh DataSet only so it can serve as the report
            ' source.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(RecipientRows)
            cr.SetDataSource(_dataset1.Tables(0))

            ' Prints one copy of all pages (0 and 0), as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            RecipientRows.Clear()
            ' A DataTable belongs to at most one DataSet, so removing the shared table lets the
            ' next print add it again. The report is closed and disposed, so the caller cannot
            ' reuse cr.
            _dataset1.Tables.Remove(RecipientRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            RecipientRows.Clear()
            ' The table is removed only when it was added, because the failure may have come
            ' before the Add.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(RecipientRows)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Prints RecipientRows on laser-generated forms. It uses the report's own layout with no
    ''' margin changes, and the cleanup matches the pre-printed path.
    ''' </summary>
    Sub Print1099BLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)

        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()

            _dataset1.Tables.Add(RecipientRows)
            cr.SetDataSource(_dataset1.Tables(0))

            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            RecipientRows.Clear()
            ' Detaching the shared table here keeps the next print's Add on a new DataSet from
            ' failing.
            _dataset1.Tables.Remove(RecipientRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            RecipientRows.Clear()
            If _dataset1.Tables.Count > 0 Then _dataset1.Tables.Remove(RecipientRows)
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
