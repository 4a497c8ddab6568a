' Lists a filer's 1095-B recipients in two list boxes and prints 1094-B forms through a Crystal
' Reports document. PopulateRecipientsForPrinting fills both lists from two queries that differ
' only in TaxYear, and SetPrinted1094B and SetNotPrinted1094B move a row between the lists by
' rewriting that column. To print, call Prepare1094B for each payer so its decrypted rows are
' merged into the shared DtMerged table. Then call Print1094BPreprinted, which binds a copy of
' that table to the report, prints it and clears it.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Public Class PrintTax1094B
    Inherits _BaseVM

    ''' <summary>
    ''' Set only by the MdiHostVM constructor. GetFilers, PopulateRecipientsForPrinting,
    ''' SetNotPrinted1094B and Prepare1094B all use it, so an instance built with another
    ''' constructor has it as Nothing in those calls.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    ''' <summary>
    ''' Shared by every instance. Rows pile up here across Prepare1094B calls until
    ''' Print1094BPreprinted clears them. It starts with no columns, and the first Merge gives it
    ''' the schema of the view's result.
    ''' </summary>
    Public Shared DtMerged As New DataTable
    Public Shared DtTaxStates As DataTable
    Public Shared DtTax As DataTable
    Private _dataset1 As DataSet

    Protected DtWorking As New DataTable
    Protected DtSecondary As New DataTable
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

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function    ' IsValid

    ''' <summary>
    ''' Rebuilds Filers from the Id of every filer in _Context, clearing the list first so repeated
    ''' calls don't duplicate entries. Returns a message when there are no filers and an empty
    ''' string otherwise. The query is deferred, so Any and the loop each enumerate it.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIds = From f In _Context.Filers
                       Select f.Id
        Filers.Clear()
        If Not filerIds.Any Then
            Return "There are no filers/payers"
        End If
        For Each id In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, id))
        Next

        Return String.Empty
    End Function    ' GetFilers

    ''' <summary>
    ''' Fills both list boxes with 1095-B recipients of filer id. Rows with TaxYear SoftwareTaxYear go to
    ''' lstTop and rows with TaxYear 94 go to lstbottom. SetPrinted1094B and SetNotPrinted1094B
    ''' move a recipient between the lists by rewriting TaxYear. None of the ByRef arguments are
    ''' changed.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByRef searchtext As String, ByRef isCorrected As Boolean, ByRef methodFiling As String, ByRef searchtop As Boolean) As String
        Try
            Dim strQuery As String
            Dim sTable As String = String.Empty
            Dim sOrder As String = String.Empty
            Dim strChar As String = New String(" "c, 100)

            ' A sorting text that matches none of these leaves sOrder empty, so the query gets no
            ' ORDER BY.
            If sorting = "Select Sort Option" Then
                sOrder = "ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                sOrder = "ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                sOrder = "ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                sOrder = "ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                sOrder = "ORDER BY bus.EntityName2"
            End If


            sTable = "IrsFormData1095B"
            If sTable = String.Empty Then Exit Function

            ' isCorrected is concatenated as 1 or 0 for the bit comparison. A methodFiling other
            ' than Paper or E-File adds no IsEfile filter.
            strQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & strChar & "' || " & sTable & ".ClientId as TaxIdAndEntityName  " & "From BusinessEntity bus, Recipient recip, " & sTable & " where recip.RecipientEntityId = bus.Id And " & sTable & ".RecipientId = recip.Id  And " & sTable & ".TaxYear = " & SoftwareTaxYear & " And " & sTable & ".IsPrinted = 1 and recip.FilerId = " & id & " And " & sTable & ".IsCorrected = " & -isCorrected & " "
            If methodFiling = "Paper" Then
                strQuery &= " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                strQuery &= " AND IsEfile = 1"
            End If
            strQuery &= " " & sOrder

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strQuery)
            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim tin As String = String.Empty
                ' Splitting on the first dash separates the encrypted TaxId from the rest: for 'X
                ' - Doe Jane ...7', str(0) is 'X ' and str(1) is ' Doe Jane ...7'. An empty or
                ' single-space first part means there is no TaxId, so only the remainder is kept.
                ' Otherwise the encrypted text is replaced in place by its decrypted form, and the
                ' names and ClientId are left as they were.
                Dim str() As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Split(New Char() {"-"c}, 2)
                If String.IsNullOrEmpty(str(0).ToString) Or str(0).ToString = " " Then
                    tin = String.Empty
                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = If(str.Length > 1, str(1), String.Empty)
                Else
                    tin = str(0)
                    tin = DataEncryption.Decrypt(tin)
                    DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(str(0), tin)
                End If
            Next
            Dim ds1 As New DataSet()
            ' Both result tables go into one DataSet. The top list binds to Tables(0), and the
            ' bottom list, whose table is added later, binds to Tables(1).
            ds1.Tables.Add(DtNotPrintRecipients)
            Dim dvs As New BindingSource
            dvs.DataSource = ds1.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = dvs
            lstTop.SelectedIndex = -1

            strQuery = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & strChar & "' || " & sTable & ".ClientId as TaxIdAndEntityName  " & "From BusinessEntity bus, Recipient recip, " & sTable & " where recip.RecipientEntityId = bus.Id And  " & sTable & ".RecipientId = recip.Id  And " & sTable & ".TaxYear = 94 And " & sTable & ".IsPrinted = 1 and recip.FilerId = " & id & " And " & sTable & ".IsCorrected = " & -isCorrected & " "

            If methodFiling = "Paper" Then
                strQuery &= " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                strQuery &= " AND IsEfile = 1"
            End If
            strQuery &= " " & sOrder
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strQuery)
            For i2 = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim tin As String = String.Empty
                Dim str() As String = DtPrintedRecipients.Rows(i2)("TaxIdAndEntityName").ToString.Split(New Char() {"-"c}, 2)
                If String.IsNullOrEmpty(str(0).ToString) Or str(0).ToString = " " Then
                    tin = String.Empty
                    DtPrintedRecipients.Rows(i2)("TaxIdAndEntityName") = If(str.Length > 1, str(1), String.Empty)
                Else
                    tin = str(0)
                    tin = DataEncryption.Decrypt(tin)
                    DtPrintedRecipients.Rows(i2)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i2)("TaxIdAndEntityName").ToString.Replace(str(0), tin)
                End If
            Next
            ds1.Tables.Add(DtPrintedRecipients)
            Dim dvs1 As New BindingSource
            dvs1.DataSource = ds1.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = dvs1
            lstbottom.SelectedIndex = -1
            ' The search filter applies only to the bottom list. It is set only when searchtext is
            ' neither placeholder prompt and searchtop is False; otherwise any filter is removed.
            ' It matches the decrypted display text, so a TIN can be searched. Single quotes are
            ' doubled for the filter syntax, so O'Neil becomes Like '%O''Neil%'.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop = False Then dvs1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'" Else dvs1.RemoveFilter()
            ' The SQL ORDER BY sorts on the encrypted TaxId. Re-sorting both lists by display
            ' text orders them by the decrypted TIN instead.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                dvs.Sort = "TaxIdAndEntityName ASC"
                dvs1.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            ' Errors are only shown; the function returns Nothing whether or not the queries
            ' succeed.
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Marks a recipient/ClientId pair as printed by setting TaxYear to 94. If either value
    ''' does not parse as Long, nothing is updated. An exception is shown and returned.
    ''' </summary>
    Public Function SetPrinted1094B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim recipientNumber As Long
            Dim clientNumber As Long
            ' Parsing only checks that both values are numeric. The original strings, not the
            ' parsed numbers, go into the SQL.
            If Not Long.TryParse(id, recipientNumber) OrElse Not Long.TryParse(trans, clientNumber) Then Exit Function
            Dim strSql As String
            strSql = "Update IrsFormData1095B SET TaxYear = 94 "
            strSql &= "WHERE RecipientId = " & id & " And ClientId = " & trans
            ' Runs through DBUtils with DBConnString, unlike SetNotPrinted1094B, which goes
            ' through the host view model, so this call doesn't need _currMdiHostVm.
            LanraNix.Utilities.DBUtils.ExecuteLongQuery(DBConnString, strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reverses SetPrinted1094B by setting TaxYear back to SoftwareTaxYear, under the same parsing rule.
    ''' </summary>
    Public Function SetNotPrinted1094B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim recipientNumber As Long
            Dim clientNumber As Long
            If Not Long.TryParse(id, recipientNumber) OrElse Not Long.TryParse(trans, clientNumber) Then Exit Function
            Dim strSql As String
            strSql = "Update IrsFormData1095B SET TaxYear = " & SoftwareTaxYear & " "
            strSql &= "WHERE RecipientId = " & id & " And ClientId = " & trans
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    Public Sub Prepare1094B(ByRef payerId As String, ByRef totalforms As Integer)
        Try
            Dim payerNumber As Long
            ' A non-numeric payerId returns without touching DtMerged.
            If Not Long.TryParse(payerId, payerNumber) Then Exit Sub
            Dim strSql As String
            strSql = "select * from vwTEMP_IrsForm1094BPerRecipientPerFiler Where CompFedId = " & payerId
            DtListbox = _currMdiHostVm.GetDetails(strSql)
            ' Each row's FEDERALID is decrypted in place and its TotalFormCount is overwritten
            ' with the caller's totalforms. For example, a totalforms of 12 on three rows gives 12
            ' on all three.
            For i = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(i)("FEDERALID") = LanraNix.Utilities.DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString)
                DtListbox.Rows(i)("TotalFormCount") = totalforms
            Next
            ' Appends this payer's rows to the shared table; rows from earlier calls stay until
            ' printing clears them.
            DtMerged.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub Print1094BPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Try
            ' The margins arrive as strings and are converted with CType, and leftright sets only
            ' the left margin. Text that isn't a whole number throws, which lands in the Catch and
            ' discards the merged rows.
            Dim fields As PageMargins = cr.PrintOptions.PageMargins
            fields.topMargin = CType(topmargin, Integer)
            fields.bottomMargin = CType(bottommargin, Integer)
            fields.leftMargin = CType(leftright, Integer)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(fields)

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' The report gets a copy, so clearing DtMerged afterwards doesn't change the table
            ' bound to the report.
            _dataset1.Tables.Add(DtMerged.Copy)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one uncollated copy of every page.
            cr.PrintToPrinter(1, False, 0, 0)
            ' Clearing here and in the Catch means the next batch starts empty. After a failed
            ' print, Prepare1094B has to be run again for each payer.
            DtMerged.Clear()
            _dataset1.Tables.Clear()
        Catch ex As Exception
            DtMerged.Clear()
            If _dataset1 IsNot Nothing Then _dataset1.Tables.Clear()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
