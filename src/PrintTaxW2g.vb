' Builds and prints W-2G forms with Crystal Reports. It lists a filer's recipients in two list
' boxes, unprinted and printed, flips the IsPrinted flag on IrsFormDataW2g rows, and gathers
' decrypted form rows into the shared PrintRows table. PrepareW2g fills PrintRows one recipient at
' a time, and PrintLast4Ssn can then mask the recipient numbers. A run of CombinedW2g calls
' followed by PrintTotal with transaction id "99" appends a payer totals row. A print method then
' binds PrintRows to a report, prints it and empties PrintRows, so rows pile up only between
' preparing and printing.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Public Class PrintTaxW2g
    Inherits _BaseVM
    ''' <summary>
    ''' Set only by the MdiHostVM constructor. Every query and update goes through it, so those
    ''' methods need an instance built with that constructor.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared across all instances, so rows merged by one instance are printed and cleared by
    ''' whichever instance prints next.
    ''' </summary>
    Public Shared PrintRows As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects the view rows for one payer across CombinedW2g calls until PrintTotal turns them
    ''' into a totals row and clears it.
    ''' </summary>
    Protected CombinedRecipients As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    Public Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always returns an empty dictionary, so this view model reports no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Round-trips the text through Long so only a plain integer reaches the SQL. For example, "
    ''' +007 " becomes "7", while "7a" or an empty string throws FormatException and a value beyond
    ''' the Long range throws OverflowException.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Dim number As Long = Long.Parse(value.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture)
        Return number.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer id and returns an empty string. When the table
    ''' has no rows, it returns a message and leaves Filers empty.
    ''' </summary>
    Public Function GetFilers() As String
        Dim qry = From f In _Context.Filers Select f.Id
        Filers.Clear()
        If qry.Any = False Then
            Return "There are no filers/payers"
        Else
            For Each filer As Integer In qry
                Filers.Add(New FilerVm(_currMdiHostVm, filer))
            Next
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' Fills the top list box with the filer's unprinted W-2G recipients and the bottom one with
    ''' printed recipients, each row holding an Id and a display string. Errors are shown in a
    ''' message box rather than returned.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim wherestring As String
            Dim SqlString As String = String.Empty
            Dim strOrder As String = String.Empty
            Dim mPadding As New String(" "c, 100)
            ' "Select Sort Option" and "TIN" both order by TaxId. Any other unlisted text leaves
            ' strOrder empty, so no ORDER BY is added.
            If sorting = "Select Sort Option" Then
                strOrder = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then strOrder = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then strOrder = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then strOrder = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then strOrder = "ORDER BY bus.EntityName2"
            SqlString = "IrsFormDataW2g"
            If SqlString = String.Empty Then
                Exit Function
            End If
            ' The display string is TaxId, the names and EntityName2, then 100 spaces and the
            ' ClientId, so the ClientId stays at the end of the text, set apart from the names.
            wherestring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & mPadding & "' + " + SqlString + ".ClientId as TaxIdAndEntityName " &
                " From BusinessEntity bus, Recipient recip, " + SqlString + " where recip.RecipientEntityId = bus.Id And " + SqlString &
                ".RecipientId = recip.Id  And " + SqlString & ".IsPrinted = 'False' and recip.FilerId = " & id
            If isCorrected = True Then
                wherestring = wherestring & " And " + SqlString & ".IsCorrected = 'True' "
            End If
            ' An isEfiled of 2 skips the IsEfile filter, and any other value is compared to the
            ' column as is. In both branches the ORDER BY must be appended last.
            If isEfiled <> 2 Then
                wherestring = wherestring & " And " + SqlString & ".IsEfile = " & isEfiled & " " & strOrder
            Else
                wherestring = wherestring & strOrder
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(wherestring)
            ' Assumes the display string starts with a 24-character encrypted TaxId and replaces
            ' that prefix with its decrypted text. A display string shorter than 24 characters
            ' makes Substring throw, which ends the whole method in the message box.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim encstring As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrstring As Object = DataEncryption.Decrypt(encstring)
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(encstring, CStr(decrstring))
            Next
            Dim ds As New DataSet
            ' Both result tables go into one DataSet: table 0 feeds the top list and table 1 the
            ' bottom one.
            ds.Tables.Add(DtNotPrintRecipients)
            Dim BindingSource1 As New BindingSource
            BindingSource1.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = BindingSource1
            lstTop.SelectedIndex = -1
            ' The placeholder text means no search. Otherwise searchtop picks which list gets the
            ' Like filter, and the other list stays unfiltered. Single quotes are doubled for the
            ' filter expression.
            If searchtext <> "Search for Recipient" Then
                If searchtop <> False Then
                    BindingSource1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    BindingSource1.RemoveFilter()
                End If
            Else
                BindingSource1.RemoveFilter()
            End If
            ' The SQL ordering by TaxId runs on the stored encrypted values, so for TIN the bound
            ' rows are re-sorted on the decrypted display string.
            If sorting = "TIN" Then
                BindingSource1.Sort = "TaxIdAndEntityName ASC"
            End If
            wherestring = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" & mPadding & "' + " + SqlString + ".ClientId as TaxIdAndEntityName " &
               " From BusinessEntity bus, Recipient recip, " + SqlString + " where recip.RecipientEntityId = bus.Id And  " + SqlString &
               ".RecipientId = recip.Id  And " + SqlString & ".IsPrinted = 'True' and recip.FilerId = " & id
            If isCorrected = True Then
                wherestring = wherestring & " And " + SqlString & ".IsCorrected = 'True' "
            End If
            If isEfiled <> 2 Then
                wherestring = wherestring & " And " + SqlString & ".IsEfile = " & isEfiled & " " & strOrder
            Else
                wherestring = wherestring & strOrder
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(wherestring)
            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encstring As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrstring As Object = DataEncryption.Decrypt(encstring)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(encstring, CStr(decrstring))
            Next
            ds.Tables.Add(DtPrintedRecipients)
            Dim BindingSource2 As New BindingSource
            BindingSource2.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = BindingSource2
            lstbottom.SelectedIndex = -1
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    BindingSource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    BindingSource2.RemoveFilter()
                End If
            Else
                BindingSource2.RemoveFilter()
            End If
            If sorting = "TIN" Then
                BindingSource2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function
    ''' <summary>
    ''' If id or trans is not an integer, ToSqlInteger throws before the update runs. The
    ''' exception's message is returned, and the row keeps its IsPrinted value.
    ''' </summary>
    Public Function SetPrintedW2g(ByRef id As String, ByRef trans As String) As String
        ' On success no Return runs, so the function yields Nothing.
        Try
            Dim SqlString As String = "UPDATE IrsFormDataW2g SET IsPrinted = 'True' "
            SqlString = SqlString & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(SqlString)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverses SetPrintedW2g for one RecipientId and ClientId pair. A non-integer id or trans
    ''' returns the exception message before any update runs, and success yields Nothing.
    ''' </summary>
    Public Function SetNotPrintedW2g(ByRef id As String, ByRef trans As String) As String
        Try
            Dim SqlString As String = "UPDATE IrsFormDataW2g SET IsPrinted = 'False' "
            SqlString = SqlString & "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(SqlString)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Loads the view rows for one payer, payee and transaction, decrypts R_SSN and FEDERALID in
    ''' place, and merges them into PrintRows, so repeated calls add each recipient's form to the
    ''' next print job. transId is compared as quoted text with its quotes doubled, while the two
    ''' numeric ids go through ToSqlInteger.
    ''' </summary>
    Public Sub PrepareW2g(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim SqlString As String = "select * from vwTEMP_IrsFormW2gPerRecipientPerFiler "
            SqlString = SqlString & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtListbox = _currMdiHostVm.GetDetails(SqlString)
            For Each drow As DataRow In DtListbox.Rows
                Dim ssn As String = drow.Item("R_SSN").ToString
                Dim fed As String = drow.Item("FEDERALID").ToString
                Dim decr As Object = DataEncryption.Decrypt(ssn)
                Dim decr2 As Object = DataEncryption.Decrypt(fed)
                drow.Item("R_SSN") = decr
                drow.Item("FEDERALID") = decr2
            Next
            ' With the default schema action, Merge also adds any columns PrintRows lacks, so the
            ' first call gives the empty shared table its schema.
            PrintRows.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces every R_SSN in PrintRows with print text. An 11-character value becomes "***-**-"
    ''' plus its last four characters, e.g. "123-45-6789" to "***-**-6789", unless it starts with
    ''' "000". A 10-character value is kept unless it starts with "00". Any other length, and the
    ''' excluded prefixes, print blank. Errors are swallowed, leaving the remaining rows unchanged.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim ssn As String
            Dim last4 As String = String.Empty
            For i As Integer = 0 To PrintRows.Rows.Count - 1
                last4 = String.Empty
                ssn = PrintRows.Rows(i).Item("R_SSN").ToString
                If Len(ssn) = 11 Then
                    If ssn.Substring(0, 3) <> "000" Then
                        last4 = "***-**-" & StringUtil.GetRight(ssn, 4)
                    End If
                ElseIf Len(ssn) = 10 Then
                    If ssn.Substring(0, 2) <> "00" Then
                        last4 = ssn
                    End If
                End If
                PrintRows.Rows(i).Item("R_SSN") = last4
            Next
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Adds the view rows for one recipient to CombinedRecipients for the payer totals. A transId
    ''' of "99" marks the totals call, so no rows are fetched for it.
    ''' </summary>
    Public Sub CombinedW2g(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "99" Then
                Dim SqlString As String = "select * from vwTEMP_IrsFormW2gPerRecipientPerFiler "
                SqlString = SqlString & "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(SqlString)
                CombinedRecipients.Merge(DtWorking)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Acts only when transid is "99" and rows were collected. It appends one row to PrintRows with
    ''' the first row's P_NAME, the recipient count and the sum of each amount column. For example,
    ''' three rows with ReportWinnings 100, 250 and 50 give FilerState "3" and ReportWinnings 400.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If CombinedRecipients.Rows.Count <> 0 Then
            If transid = "99" Then
                Dim dt3 As DataTable = CombinedRecipients.Copy
                Try
                    Dim IsVoid As Boolean = True
                    Dim payername As String = dt3.Rows(0).Item("P_NAME").ToString
                    Dim count As String = dt3.Rows.Count.ToString

                    ' Compute returns DBNull when a column has no non-null values, and its text is
                    ' empty, so that field is left unset on the totals row.
                    Dim sumrw As String = dt3.Compute("SUM(ReportWinnings)", "").ToString
                    Dim sumft As String = dt3.Compute("SUM(FederalTax)", "").ToString
                    Dim sumww As String = dt3.Compute("SUM(WagerWinnings)", "").ToString
                    Dim sumsw As String = dt3.Compute("SUM(StateWinnings)", "").ToString
                    Dim sumstw As String = dt3.Compute("SUM(StateTaxWithheld)", "").ToString
                    Dim sumlw As String = dt3.Compute("SUM(LocalWinnings)", "").ToString
                    Dim sumltw As String = dt3.Compute("SUM(LocalTaxWithheld)", "").ToString
                    Dim Dr As DataRow = PrintRows.NewRow
                    Dr.Item("P_NAME") = payername
                    Dr.Item("P_NAME2") = String.Empty
                    ' The count label and number go into the FilerCity and FilerState columns of
                    ' the totals row, which is also flagged IsVoid True below.
                    Dr.Item("FilerCity") = "Total number of recipients:"
                    Dr.Item("FilerState") = count
                    Dr.Item("Phone") = ""

                    If sumrw <> "" Then
                        Dr.Item("ReportWinnings") = sumrw
                    End If
                    If sumft <> "" Then
                        Dr.Item("FederalTax") = sumft
                    End If
                    If sumww <> "" Then
                        Dr.Item("WagerWinnings") = sumww
                    End If
                    If sumsw <> "" Then
                        Dr.Item("StateWinnings") = sumsw
                    End If
                    If sumstw <> "" Then
                        Dr.Item("StateTaxWithheld") = sumstw
                    End If
                    If sumlw <> "" Then
                        Dr.Item("LocalWinnings") = sumlw
                    End If
                    If sumltw <> "" Then
                        Dr.Item("LocalTaxWithheld") = sumltw
                    End If

                    Dr.Item("IsVoid") = IsVoid
                    PrintRows.Rows.Add(Dr)
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    ' Runs even after an error, so the next payer's totals start from an empty
                    ' CombinedRecipients.
                    CombinedRecipients.Clear()
                    dt3.Clear()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Inserts a row at index 0 whose only set value is IsVoid True. This shifts every prepared row
    ''' down one, so the report's first record is that row.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim IsVoid As Boolean = True
            Dim c As Integer = 0
            Dim Dr As DataRow = PrintRows.NewRow
            Dr.Item("IsVoid") = IsVoid
            PrintRows.Rows.InsertAt(Dr, c)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The top and bottom margin texts set the heights of the report's first group header and
    ''' footer sections, and leftright sets the left page margin. CInt throws on non-numeric text,
    ''' which lands in the catch.
    ''' </summary>
    Public Sub PrintW2gPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, ByVal formatTwo As Boolean)
        Try
            Dim pm As PageMargins = cr.PrintOptions.PageMargins
            Dim GroupHeaderSection As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim GroupFooterSection As Section = cr.ReportDefinition.Sections("GroupFooterSection1")
            GroupHeaderSection.Height = CInt(topmargin)
            GroupFooterSection.Height = CInt(bottommargin)
            pm.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(pm)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' PrintRows goes into a new DataSet on each call and is removed after printing,
            ' because a DataTable can belong to only one DataSet at a time and the shared table is
            ' reused by the next job.
            _dataset1.Tables.Add(PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Arguments are one copy, uncollated, and start and end page 0, which prints every
            ' page.
            cr.PrintToPrinter(1, False, 0, 0)    'controls which page range to print 
            ' Empties the job once it has printed. cr is closed and disposed, so the caller needs
            ' a new ReportDocument for each print.
            DtListbox.Clear()
            PrintRows.Clear()
            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            ' Same cleanup on failure. The Count check skips the removal when _dataset1 holds no
            ' table.
            DtListbox.Clear()
            PrintRows.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as PrintW2gPreprinted, without adjusting margins or section heights.
    ''' </summary>
    Public Sub PrintW2gLaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)    'controls which page range to print 
            DtListbox.Clear()
            PrintRows.Clear()
            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            PrintRows.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
