' Lists a filer's recipients that have IrsFormData1095C rows in two list boxes, moves single rows
' between those lists, and prints a per-payer summary through a Crystal Reports document. The
' TaxYear column decides which list a row is in. SoftwareTaxYear puts it in the top list and 94
' puts it in the bottom list. SetPrinted1094C and SetNotPrinted1094C switch a row between these
' two values, so callers must re-run PopulateRecipientsForPrinting to see the move. Prepare1094C
' appends decrypted summary rows to the Shared MergedRecipients table, and Print1094CPreprinted
' prints and then empties it, so these must be called in that order.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.TaxSoftware.Library
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Model

Public Class PrintTax1094C
    Inherits _BaseVM


    ''' <summary>
    ''' Only the MdiHostVM constructor sets this. PopulateRecipientsForPrinting, SetNotPrinted1094C
    ''' and Prepare1094C call methods on it, and GetFilers passes it to each FilerVm, so instances
    ''' built with the other constructors leave those calls working with Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Public Shared DtTaxStates As DataTable
    Public Shared TaxTable As DataTable
    ''' <summary>
    ''' This table is shared by every instance. Prepare1094C merges rows into it and
    ''' Print1094CPreprinted empties it, so rows from several Prepare1094C calls pile up until the
    ''' next print.
    ''' </summary>
    Public Shared MergedRecipients As New DataTable
    Private _dataset1 As DataSet

    Protected DtWorking As New DataTable
    Protected SecondaryTable As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub


    ''' <summary>
    ''' No checks are made here; the empty dictionary means there are no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function

    ''' <summary>
    ''' Rebuilds Filers with one FilerVm per filer Id and returns an empty string. When there are no
    ''' filers it returns a message, and Filers is left empty because it was cleared first.
    ''' </summary>
    Public Function GetFilers() As String
        Dim filerIDs = (From f In _Context.Filers Select f.Id)
        Filers.Clear()
        If filerIDs.Any = False Then
            Return "There are no filers/payers"

        End If
        For Each rid As Integer In filerIDs
            Filers.Add(New FilerVm(Me._currMdiHostVm, rid))
        Next
        Return String.Empty
    End Function


    ''' <summary>
    ''' Fills lstTop with rows whose TaxYear is SoftwareTaxYear and lstbottom with rows whose
    ''' TaxYear is 94, both limited to filer id, IsPrinted = 1 and the corrected flag. Any exception
    ''' is shown in a message box, and Nothing is returned.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByRef searchtext As String, ByRef isCorrected As Boolean, ByRef methodFiling As String, ByRef searchtop As Boolean) As String
        Try
            Dim formTable As String = String.Empty
            ' This stays empty when sorting matches none of the five options below, so the queries
            ' then run without an ORDER BY.
            Dim sqlOrderClause As String = String.Empty
            Dim sqlCommand As String
            Dim strspace As String

            strspace = New String(" ", 100)

            'Sorting option
            If sorting = "Select Sort Option" Then
                sqlOrderClause = "ORDER BY bus.TaxId"
            End If

            If sorting = "TIN" Then
                sqlOrderClause = "ORDER BY bus.TaxId"
            End If

            If sorting = "First Name" Then
                sqlOrderClause = "ORDER BY bus.PersNameFirst"
            End If

            If sorting = "Last Name" Then
                sqlOrderClause = "ORDER BY bus.PersNameLast"
            End If

            If sorting = "Company Name" Then
                sqlOrderClause = "ORDER BY bus.EntityName2"
            End If

            formTable = "IrsFormData1095C"

            If formTable = String.Empty Then
                Exit Function
            End If

            ' Rows still to print are those with TaxYear SoftwareTaxYear; SetNotPrinted1094C writes that
            ' value back. The 100 spaces push ClientId past the visible width of the list
            ' text.
            sqlCommand = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & strspace & "' || " & formTable & ".ClientId as TaxIdAndEntityName " _
                   & " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id And " & formTable & ".RecipientId = recip.Id  And " & formTable & ".TaxYear = " & SoftwareTaxYear & " And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & id & " And " & formTable & ".IsCorrected = " & -isCorrected & " "



            ' Above, -isCorrected turns the Boolean into a 0/1 flag: True is -1 in VB, so True
            ' gives 1 and False gives 0. A methodFiling other than Paper or E-File adds no IsEfile
            ' filter.
            If methodFiling = "Paper" Then
                sqlCommand = sqlCommand + " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                sqlCommand = sqlCommand + " AND IsEfile = 1"
            End If

            sqlCommand = sqlCommand & " " & sqlOrderClause

            DtNotPrintRecipients = Me._currMdiHostVm.GetDetails(sqlCommand)

            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' The first 24 characters of the display text are taken as the encrypted TaxId and
                ' replaced by the decrypted value. A display string shorter than 24 characters
                ' makes Substring throw, and the Catch reports it.
                Dim encryptedTaxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptedTaxId = LanraNix.Utilities.DataEncryption.Decrypt(encryptedTaxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)
            Next i

            Dim ds As DataSet = New DataSet
            ds.Tables.Add(DtNotPrintRecipients)

            Dim bsourceNotPrintRecipients As BindingSource = New BindingSource()

            ' Both lists share this DataSet, so Tables(0) is the top list and Tables(1) is the
            ' bottom list, in the order they were added.
            bsourceNotPrintRecipients.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsourceNotPrintRecipients

            ' Clears the selection that binding makes, so no recipient starts out selected.
            lstTop.SelectedIndex = -1


            ' This is the same query as for the top list, except TaxYear = 94, the value
            ' SetPrinted1094C writes.
            sqlCommand = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '" & strspace & "' || " & formTable & ".ClientId as TaxIdAndEntityName " _
                & " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id And  " & formTable & ".RecipientId = recip.Id  And " & formTable & ".TaxYear = 94 And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & id & " And " & formTable & ".IsCorrected = " & -isCorrected & " "

            If methodFiling = "Paper" Then
                sqlCommand = sqlCommand + " AND IsEfile = 0"
            ElseIf methodFiling = "E-File" Then
                sqlCommand = sqlCommand + " AND IsEfile = 1"
            End If

            sqlCommand = sqlCommand + " " + sqlOrderClause

            DtPrintedRecipients = Me._currMdiHostVm.GetDetails(sqlCommand)

            For i As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim encryptedTaxId As String = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptedTaxId = LanraNix.Utilities.DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(i)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i)("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)
            Next i


            ds.Tables.Add(DtPrintedRecipients)
            Dim bsourcePrintedRecipients As BindingSource = New BindingSource()
            bsourcePrintedRecipients.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsourcePrintedRecipients

            lstbottom.SelectedIndex = -1

            ' The search filter applies only to the bottom list, and only when searchtext is
            ' neither placeholder prompt and searchtop is False. Single quotes are doubled, so
            ' O'Neil becomes O''Neil inside the filter literal. In any other case an earlier
            ' filter is removed.
            If searchtext <> "Search for Recipient" AndAlso searchtext <> "Search for Employee" AndAlso searchtop = False Then
                bsourcePrintedRecipients.Filter = "TaxIdAndEntityName Like '%" & If(searchtext, "").Replace("'", "''") & "%'"
            Else
                bsourcePrintedRecipients.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                ' The SQL order is by encrypted TaxId. This re-sorts both lists by their
                ' display text, which now starts with the decrypted TIN.
                bsourceNotPrintRecipients.Sort = "TaxIdAndEntityName ASC"
                bsourcePrintedRecipients.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message())
        End Try
    End Function

    ''' <summary>
    ''' Moves one form row to the bottom list by setting TaxYear to 94 for that RecipientId and
    ''' ClientId. It returns Nothing when either argument is not a whole number and also after a
    ''' successful update. Only a failure returns the exception message.
    ''' </summary>
    Public Function SetPrinted1094C(ByRef id As String, ByRef trans As String) As String
        Try
            Dim sqlCommand As String
            Dim recipientId As Long
            Dim clientId As Long

            ' Both values must parse as Long, and only the parsed numbers are put into the
            ' statement.
            If Not Long.TryParse(id, recipientId) OrElse Not Long.TryParse(trans, clientId) Then
                Return Nothing
            End If

            sqlCommand = "Update IrsFormData1095C SET TaxYear = 94 "
            sqlCommand = sqlCommand + "WHERE RecipientId = " + recipientId.ToString() + " And ClientId = " + clientId.ToString()
            DBUtils.ExecuteLongQuery(DBConnString, sqlCommand)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Does the reverse of SetPrinted1094C for the same keys and gives the same return values, but
    ''' it runs the update through _currMdiHostVm.UpdateDetails.
    ''' </summary>
    Public Function SetNotPrinted1094C(ByRef id As String, ByRef trans As String) As String
        Try

            Dim sqlCommand As String
            Dim recipientId As Long
            Dim clientId As Long

            If Not Long.TryParse(id, recipientId) OrElse Not Long.TryParse(trans, clientId) Then
                Return Nothing
            End If

            ' Restoring TaxYear SoftwareTaxYear returns the form to the to-print list.
            sqlCommand = "Update IrsFormData1095C SET TaxYear = " & SoftwareTaxYear & " "
            sqlCommand = sqlCommand + "WHERE RecipientId = " + recipientId.ToString() + " And ClientId = " + clientId.ToString()
            _currMdiHostVm.UpdateDetails(sqlCommand)

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads one payer's rows from the summary view, decrypts FEDERALID in each row, sets
    ''' TotalFormCount on each row to totalforms, and merges the rows into MergedRecipients. A
    ''' payerId that is not a whole number exits without changing anything.
    ''' </summary>
    Public Sub Prepare1094C(ByRef payerId As String, ByRef totalforms As Integer)
        Try
            Dim sqlCommand As String
            Dim payerNumber As Long

            If Not Long.TryParse(payerId, payerNumber) Then
                Exit Sub
            End If

            sqlCommand = "select * from vwTEMP_IrsForm1094CPerRecipientPerFiler Where CompFedId = " & payerNumber.ToString()
            DtListbox = _currMdiHostVm.GetDetails(sqlCommand)

            For i As Integer = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(i)("FEDERALID") = LanraNix.Utilities.DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
                DtListbox.Rows(i)("TotalFormCount") = totalforms
            Next

            ' Merge adds to whatever earlier calls left in the shared table, so several payers can
            ' be queued for a single print.
            PrintTax1094C.MergedRecipients.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prints MergedRecipients through cr with the given margins on the printer named by
    ''' PrintTaxForms.GetPrinterName. It empties MergedRecipients whether printing succeeds or
    ''' fails, so Prepare1094C must be run again before a retry.
    ''' </summary>
    Public Sub Print1094CPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String)
        Try

            Dim pm As PageMargins = cr.PrintOptions.PageMargins

            ' The margin strings are converted to numbers on assignment, and text that is not
            ' numeric throws into the Catch.
            pm.topMargin = topmargin
            pm.bottomMargin = bottommargin
            pm.leftMargin = leftright

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            ' pm is a local copy of the report's margins, so the edits above take effect only
            ' through ApplyPageMargins.
            cr.PrintOptions.ApplyPageMargins(pm)

            _dataset1 = New DataSet

            _dataset1.Tables.Clear()
            ' A copy is bound so the shared table can be cleared after printing without emptying
            ' the report's data source.
            _dataset1.Tables.Add(MergedRecipients.Copy)

            cr.SetDataSource(_dataset1.Tables(0))
            ' This prints one copy, uncollated, all pages.
            cr.PrintToPrinter(1, False, 0, 0)

            MergedRecipients.Clear()
            _dataset1.Tables.Clear()

        Catch ex As Exception
            MergedRecipients.Clear()
            If _dataset1 IsNot Nothing Then _dataset1.Tables.Clear()
            MsgBox(ex.Message)
        End Try
    End Sub

End Class
