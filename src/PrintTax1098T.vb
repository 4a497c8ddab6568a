' Lists a filer's 1098-T recipients, lets their printed flag be switched, and builds and prints
' form data through Crystal Reports. PopulateRecipientsForPrinting fills two list boxes from
' IrsFormData1098t: unprinted recipients at the top and printed ones at the bottom. Prepare1098T
' adds decrypted view rows to the Shared DtPrintable, and Combined1098T collects raw rows in
' DtCombined. PrintTotal then appends a void row and, for transaction "99", a totals row built
' from DtCombined. Either print method binds DtPrintable to the report, prints it and clears it,
' so every batch starts empty.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Windows.Forms
Imports CrystalDecisions
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.Utilities

Imports System.Runtime.CompilerServices


Public Class PrintTax1098T
    Inherits _BaseVM

#Region "Declarations"
    ''' <summary>
    ''' Shared, so every instance adds to and prints from this one table. It has no columns until
    ''' the first Merge in Prepare1098T, and Clear keeps those columns, so the NewRow calls in
    ''' CreateVoidRecord1098T and PrintTotal need that schema to exist first.
    ''' </summary>
    Public Shared DtPrintable As New DataTable
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' DtWorking holds one query result, and DtCombined gathers those results across calls, still
    ''' encrypted, until PrintTotal clears it.
    ''' </summary>
    Protected DtWorking As New DataTable
    Protected DtCombined As New DataTable
    ''' <summary>
    ''' Set by a "98" transaction in Prepare1098T or Combined1098T and cleared only when
    ''' Combined1098T sees a regular transaction. PrintTotal reads it to decide whether to add a
    ''' void row.
    ''' </summary>
    Dim _bVoid As Boolean = False
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Data sources for the top list (IsPrinted = 0) and the bottom list (IsPrinted = 1).
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
#End Region

#Region "Events"
    ''' <summary>
    ''' Only this constructor sets _currMdiHostVm, which every query, update and GetFilers call goes
    ''' through. Objects built with the other constructors leave it as Nothing.
    ''' </summary>
    Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub
    Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Always returns an empty dictionary, so no validation error is reported.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function
    ''' <summary>
    ''' Uses integer style plus a decimal point, so " 42 " becomes "42" and "-7" becomes "-7", while
    ''' "1,000" or "abc" throws FormatException. Only text that parses as a number reaches the SQL
    ''' strings below.
    ''' </summary>
    Private Shared Function ToSqlNumber(ByVal value As String) As String
        Return Decimal.Parse(value, NumberStyles.Integer Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Rebuilds Filers with one FilerVm for each filer Id. It returns a message when there are none
    ''' and an empty string otherwise.
    ''' </summary>
    Public Function GetFilers() As String
        Dim q = From f In _Context.Filers
                Select f.Id
        Filers.Clear()
        If Not q.Any Then
            Return "There are no filers/payers"
        End If
        For Each id In q
            Filers.Add(New FilerVm(_currMdiHostVm, id))
        Next
        Return String.Empty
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
    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function
    ''' <summary>
    ''' Runs two almost identical queries that differ only in IsPrinted, decrypts the TIN in each
    ''' result, and binds each result to its list box through its own BindingSource. Any exception
    ''' is shown in a message box instead of being thrown.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim tablename As String = String.Empty
            Dim sqlstr As String
            Dim sqlstr2 As String = String.Empty
            Dim strSpace As New String(CChar(" "), 100)
            ' Any sorting text not listed here leaves sqlstr2 empty, so no ORDER BY is added.
            If sorting = "Select Sort Option" Then sqlstr2 = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then sqlstr2 = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then sqlstr2 = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then sqlstr2 = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then sqlstr2 = "ORDER BY bus.EntityName2"

            tablename = "IrsFormData1098t"
            If tablename = String.Empty Then
                Exit Function
            End If

            ' With isCorrected, only rows flagged IsCorrected = 1 are listed. Otherwise corrected
            ' and uncorrected rows appear together.
            If isCorrected = True Then
                ' The display text is TaxId, " - ", the name parts, 100 spaces, then ClientId. The
                ' list filters match against this whole text, so a search can also hit the
                ' ClientId.
                sqlstr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" +
                             strSpace +
                             "' || " + tablename + ".ClientId as TaxIdAndEntityName " +
                             " From " +
                             "BusinessEntity bus, Recipient recip, " + tablename + " where recip.RecipientEntityId = bus.Id And " +
                             tablename + ".RecipientId = recip.Id  And " + tablename + ".IsPrinted = 0 and recip.FilerId = " +
                             CStr(id) + " And " + tablename + ".IsCorrected = 1 "
            Else
                sqlstr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" +
                             strSpace +
                             "' || " + tablename + ".ClientId as TaxIdAndEntityName " +
                             " From " +
                             "BusinessEntity bus, Recipient recip, " + tablename + " where recip.RecipientEntityId = bus.Id And " +
                             tablename + ".RecipientId = recip.Id  And " + tablename + ".IsPrinted = 0 and recip.FilerId = " +
                             CStr(id)
            End If


            ' An isEfiled of 2 means no IsEfile condition at all. For example, isEfiled 1 appends
            ' " And IrsFormData1098t.IsEfile = 1 ORDER BY bus.TaxId". The ORDER BY clause always
            ' goes last, after the conditions.
            If isEfiled <> 2 Then
                sqlstr = sqlstr + " And " + tablename + ".IsEfile = " + isEfiled.ToString + " " + sqlstr2
            Else
                sqlstr = sqlstr + " " + sqlstr2
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlstr)

            ' The first 24 characters of the display text are taken as the stored TaxId,
            ' decrypted, and swapped into the text. A row shorter than 24 characters throws
            ' ArgumentOutOfRangeException, which is caught and shown, and the lists are then not
            ' bound.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim tempStr As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim temp As Object = DataEncryption.Decrypt(tempStr)
                Dim tempChange As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(tempStr, temp)
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = tempChange
            Next

            Dim _dataset3 As New DataSet
            _dataset3.Tables.Add(DtNotPrintRecipients)

            Dim bindingSourceTop As New BindingSource
            bindingSourceTop.DataSource = _dataset3.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSourceTop
            ' A SelectedIndex of -1 leaves nothing preselected after rebinding.
            lstTop.SelectedIndex = -1

            ' The placeholder "Search for Recipient" means no search. Otherwise searchtop True
            ' filters only the top list, and the other list is left unfiltered. Single quotes are
            ' doubled so a name like O'Neil does not break the filter expression.
            If searchtext <> "Search for Recipient" Then
                If Not searchtop = False Then
                    bindingSourceTop.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bindingSourceTop.RemoveFilter()
                End If
            Else
                bindingSourceTop.RemoveFilter()
            End If
            ' For TIN or the default choice, the SQL ORDER BY ran on the stored, still encrypted
            ' TaxId. Sorting the display text in memory orders the rows by the decrypted TIN.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSourceTop.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as the top list but with IsPrinted = 1, for the bottom list.
            If isCorrected = True Then
                sqlstr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" +
                             strSpace +
                             "' || " + tablename + ".ClientId as TaxIdAndEntityName " +
                             " From " +
                             "BusinessEntity bus, Recipient recip, " + tablename + " where recip.RecipientEntityId = bus.Id And  " +
                             tablename + ".RecipientId = recip.Id  And " + tablename + ".IsPrinted = 1 and recip.FilerId = " +
                             CStr(id) + " And " + tablename + ".IsCorrected = 1 "
            Else
                sqlstr = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" +
                             strSpace +
                             "' || " + tablename + ".ClientId as TaxIdAndEntityName " +
                             " From " +
                             "BusinessEntity bus, Recipient recip, " + tablename + " where recip.RecipientEntityId = bus.Id And  " +
                             tablename + ".RecipientId = recip.Id  And " + tablename + ".IsPrinted = 1 and recip.FilerId = " +
                             CStr(id)
            End If


            If isEfiled <> 2 Then
                sqlstr = sqlstr + " And " + tablename + ".IsEfile = " + isEfiled.ToString + " " + sqlstr2
            Else
                sqlstr = sqlstr + " " + sqlstr2
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlstr)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim tempStr As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim temp As Object = DataEncryption.Decrypt(tempStr)
                Dim tempChange As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(tempStr, temp)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = tempChange
            Next

            ' Added as the second table, so the bottom list binds to Tables(1).
            _dataset3.Tables.Add(DtPrintedRecipients)

            Dim bindingSourceBottom As New BindingSource
            bindingSourceBottom.DataSource = _dataset3.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingSourceBottom
            lstbottom.SelectedIndex = -1

            ' The bottom list is filtered only when searchtop is False, which mirrors the top-list
            ' rule.
            If searchtext <> "Search for Recipient" Then
                If Not searchtop Then
                    bindingSourceBottom.Filter = "TaxIdAndEntityName Like '%" + Replace(searchtext, "'", "''") + "%'"
                Else
                    bindingSourceBottom.RemoveFilter()
                End If
            Else
                bindingSourceBottom.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSourceBottom.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Function
    ''' <summary>
    ''' Matches on the RecipientId and ClientId pair. Errors, including a non-numeric id or trans,
    ''' leave the flag unchanged and are shown.
    ''' </summary>
    Public Function SetPrinted1098T(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String
            sqlstr = "UPDATE IrsFormData1098t SET IsPrinted = 1 "
            sqlstr = sqlstr + "WHERE RecipientId = " + ToSqlNumber(id) + " And ClientId = " + ToSqlNumber(trans)
            _currMdiHostVm.UpdateDetails(sqlstr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Resets IsPrinted to 0 for the same RecipientId and ClientId pair, so the next
    ''' PopulateRecipientsForPrinting shows the recipient in the top list again. It follows the same
    ''' ToSqlNumber rule, and errors are shown without rethrowing.
    ''' </summary>
    Public Function SetNotPrinted1098T(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlstr As String
            sqlstr = "UPDATE IrsFormData1098t SET IsPrinted = 0 "
            sqlstr = sqlstr + "WHERE RecipientId = " + ToSqlNumber(id) + " And ClientId = " + ToSqlNumber(trans)
            _currMdiHostVm.UpdateDetails(sqlstr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Adds one recipient transaction's view rows to DtPrintable with decrypted identifiers. "98"
    ''' adds no rows and only sets _bVoid, and "99" does nothing here.
    ''' </summary>
    Public Sub Prepare1098T(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" And transId <> "99" Then
                Dim sqlstr As String = "select * from vwTEMP_IrsForm1098tPerRecipientPerFiler "
                sqlstr = sqlstr + "Where CompFedId = " + ToSqlNumber(payerId) +
                    " AND PERSID = " + ToSqlNumber(payeeId) +
                    " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtListbox = _currMdiHostVm.GetDetails(sqlstr)

                For i As Integer = 0 To DtListbox.Rows.Count - 1
                    ' R_SSN and FEDERALID are decrypted in place before the merge, so DtPrintable
                    ' holds plain values for PrintLast4Ssn to mask.
                    DtListbox.Rows(i).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("R_SSN").ToString)
                    DtListbox.Rows(i).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i).Item("FEDERALID").ToString)
                Next
                ' Merge appends these rows to the rows already there. The first merge also gives
                ' DtPrintable its columns.
                DtPrintable.Merge(DtListbox)
            End If

            If transId = "98" Then _bVoid = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Must run after Prepare1098T has decrypted R_SSN. An 11-character value such as 123-45-6789
    ''' is masked to ***-**- plus GetRight(4). Any other value is printed unchanged.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        ' Any exception ends the loop without a message, so rows after the failing one keep their
        ' full R_SSN.
        Try
            Dim tempssn2 As String
            Dim tempssn As String
            For i As Integer = 0 To DtPrintable.Rows.Count - 1
                tempssn = DtPrintable.Rows(i).Item("R_SSN").ToString
                tempssn2 = tempssn
                If Len(tempssn) = 11 Then
                    If Not tempssn.Substring(0, 3) = "000" Then
                        tempssn2 = "***-**-" + tempssn.GetRight(4)
                    End If
                ElseIf Len(tempssn) = 10 Then
                    If Not tempssn.Substring(0, 2) = "00" Then
                        tempssn2 = tempssn
                    End If
                End If
                DtPrintable.Rows(i).Item("R_SSN") = tempssn2
            Next
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds a placeholder row marked IsVoid with ID_CLIENT "98" and fixed filler values. PrintTotal
    ''' calls it when _bVoid is set.
    ''' </summary>
    Private Sub CreateVoidRecord1098T(ByRef payerid As String)
        Try
            Dim row As DataRow
            row = DtPrintable.NewRow()
            row("ACCT_NO") = "ZZZZZZZ"
            row("R_SSN") = "XTF"
            row("R_FNAME") = "ZZZ"
            row("R_LNAME") = "ZZZ"
            row("R_NAME2") = "ZZZ"
            row("ID_CLIENT") = "98"
            row("IsVoid") = True

            DtPrintable.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Gathers raw view rows for the totals row in PrintTotal. They are not decrypted because only
    ''' P_NAME and the money columns are read from them.
    ''' </summary>
    Public Sub Combined1098T(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If Not transId = "98" And Not transId = "99" Then
                Dim sqlstr As String = "select * from vwTEMP_IrsForm1098tPerRecipientPerFiler "
                sqlstr = sqlstr + "Where CompFedId = " + ToSqlNumber(payerId) +
                    " AND PERSID = " + ToSqlNumber(payeeId) +
                    " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtWorking = _currMdiHostVm.GetDetails(sqlstr)
                DtCombined.Merge(DtWorking)

                ' A regular transaction clears the void flag that an earlier "98" set. A "99"
                ' transaction leaves the flag as it is.
                _bVoid = False
            ElseIf transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' The void row is added whatever transid is. The totals row is added only when transid is "99"
    ''' and DtCombined has rows; otherwise DtCombined keeps growing across calls.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then CreateVoidRecord1098T(payerId)
        If DtCombined.Rows.Count <> 0 Then
            If transid = "99" Then
                Dim dt1 As DataTable = DtCombined.Copy()
                Try
                    Dim VoidY As Boolean = True
                    Dim totalLabel As String = "Total number of recipients "
                    ' The payer name is taken from the first collected row.
                    Dim employerName As String = dt1.Rows(0).Item("P_NAME").ToString
                    Dim recipientCount As String
                    recipientCount = dt1.Rows.Count.ToString

                    ' SUM skips null values. For example, Tuition values 100, 200 and null give
                    ' "300". If every value is null the result is DBNull, whose text is "".
                    Dim stuition As String = dt1.Compute("SUM(Tuition)", "").ToString
                    Dim expenses As String = dt1.Compute("SUM(RelatedExpenses)", "").ToString
                    Dim adjusted As String = dt1.Compute("SUM(Adjusted)", "").ToString
                    Dim grants As String = dt1.Compute("SUM(Grants)", "").ToString
                    Dim adjustedpriorY As String = dt1.Compute("SUM(AmtAdjustPriorYear)", "").ToString
                    Dim refund As String = dt1.Compute("SUM(AmtRefund)", "").ToString

                    Dim row As DataRow

                    row = DtPrintable.NewRow()
                    row("P_NAME") = employerName
                    row("P_NAME2") = String.Empty
                    ' FilerCity and Phone carry the total label and the recipient count on this
                    ' summary row. For example, three collected rows give "3".
                    row("FilerCity") = totalLabel
                    row("Phone") = recipientCount

                    ' An empty sum leaves the column null rather than storing "".
                    If Not stuition = "" Then row("Tuition") = stuition
                    If Not expenses = "" Then row("RelatedExpenses") = expenses
                    If Not adjusted = "" Then row("Adjusted") = adjusted
                    If Not grants = "" Then row("Grants") = grants
                    If Not adjustedpriorY = "" Then row("AmtAdjustPriorYear") = adjustedpriorY
                    If Not refund = "" Then row("AmtRefund") = refund
                    row("IsVoid") = VoidY
                    row("R_SSN") = "XTF"
                    row("PERSID") = "99999"
                    row("ID_CLIENT") = "99"
                    DtPrintable.Rows.Add(row)
                Catch ex As Exception
                    MsgBox(ex.Message)
                Finally
                    ' Cleared in Finally, so the next payer's totals start from zero even after an
                    ' error.
                    DtCombined.Clear()
                    dt1.Clear()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Prints DtPrintable on preprinted stock after adjusting the report layout. The margin strings
    ''' are converted implicitly and throw on non-numeric text.
    ''' </summary>
    Public Sub Print1098TPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
        Try
            Dim pgMargins As PageMargins
            pgMargins = cr.PrintOptions.PageMargins
            Dim sRHSection4 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim sRFSection4 As CrystalDecisions.CrystalReports.Engine.Section = cr.ReportDefinition.Sections("GroupFooterSection1")
            ' The group header height takes the top offset and the group footer height takes the
            ' bottom offset. leftright sets only the left page margin.
            sRHSection4.Height = topmargin
            sRFSection4.Height = bottommargin
            pgMargins.leftMargin = leftright
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(pgMargins)
            ' DtPrintable is wrapped in a fresh DataSet because SetDataSource is given a table
            ' from a DataSet.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(DtPrintable)
            cr.SetDataSource(_dataset1.Tables(0))

            ' Prints one uncollated copy of every page.
            cr.PrintToPrinter(1, False, 0, 0)
            ' DtListbox and DtPrintable are emptied so the next batch does not reprint these rows.
            DtListbox.Clear()
            DtPrintable.Clear()
            ' A DataTable can belong to only one DataSet. Removing the Shared DtPrintable here
            ' lets the next print add it to a new DataSet without an ArgumentException.
            _dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            ' The same cleanup runs on failure, so a failed print leaves no rows behind for the
            ' next batch.
            DtListbox.Clear()
            DtPrintable.Clear()
            ' Remove is attempted only when the DataSet holds a table. When the failure came
            ' before Tables.Add, the table is not in it.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(DtPrintable)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Same flow as Print1098TPreprinted, but without section heights or margins, so the report's
    ''' own layout is used.
    ''' </summary>
    Public Sub Print1098TLaserGenerated(ByRef cr As ReportDocument)
        Try

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(DtPrintable)

            cr.SetDataSource(_dataset1.Tables(0))

            ' Prints one uncollated copy of every page, as in the preprinted path.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            DtPrintable.Clear()
            _dataset1.Tables.Remove(DtPrintable)
            cr.Close()
            cr.Dispose()
        Catch ex As Exception
            DtListbox.Clear()
            DtPrintable.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(DtPrintable)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

End Class
