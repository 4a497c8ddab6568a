' Prepares and prints Form 3921 data: it lists a filer's recipients in two list boxes split by
' printed status, loads a recipient's form rows into the shared ReportRows table with encrypted
' tax IDs decrypted, and sends that table to a Crystal Reports document. Combined3921 gathers the
' same view rows into CombinedRecords so PrintTotal can append a summary row, while a transId of
' "98" or "99" skips the row lookup and drives the void and totals rows instead. A typical run
' loads rows, optionally masks SSNs and adds the total, then calls one print method, which clears
' ReportRows for the next batch. SetPrinted3921 and SetNotPrinted3921 move a form row between the
' two lists by flipping IsPrinted.
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports CrystalDecisions.CrystalReports.Engine
Imports LanraNix.TaxSoftware.Model
Imports CrystalDecisions.Shared
Imports LanraNix.Utilities
Public Class PrintTax3921
    Inherits _BaseVM

    ''' <summary>
    ''' Runs every SQL query and update in this class; only the constructor taking an MdiHostVM sets
    ''' it, so the data methods need an instance built that way.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm

    Private _viewer As CrystalViewerVM
    Public Filers As New List(Of FilerVm)   'This list is needed b/c one user could own more than one filer.
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Shared by all instances, so rows loaded through one instance are printed through any; it
    ''' gets its columns from the first Merge in Prepare3921 and is emptied by the print methods.
    ''' </summary>
    Public Shared ReportRows As New DataTable
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Raw view rows, not decrypted, collected by Combined3921 for the sums in PrintTotal, which
    ''' clears it.
    ''' </summary>
    Protected CombinedRecords As New DataTable
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' Back the unprinted and printed recipient lists bound to the two list boxes.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set to True by a transId of "98"; Prepare3921 resets it on every other call, and
    ''' Combined3921 resets it for any value other than "98" or "99".
    ''' </summary>
    Private _bVoid As Boolean = False

    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The empty dictionary reports no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function


    Public Function GetFilers() As String
        ' The query is deferred, so Any and the For Each each run it against the context.
        Dim filerIds = (From f In _Context.Filers
            Select f.Id)
        Me.Filers.Clear()

        If filerIds.Any Then
            For Each filerId In filerIds
                ' Each FilerVm gets the host view model, which is Nothing when this instance came
                ' from another constructor.
                Me.Filers.Add(New FilerVm(_currMdiHostVm, filerId))
            Next
            ' An empty string signals success; callers get message text only when no filer exists.
            Return ""
        Else
            Return "There are no filers/payers"
        End If
    End Function

    ''' <summary>
    ''' Builds a SQL string literal by wrapping in single quotes and doubling inner quotes, so
    ''' O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return "'" & Replace(value, "'", "''") & "'"
    End Function

#Region "Print3921"
    ''' <summary>
    ''' Fills lstTop with the filer's unprinted form rows and lstbottom with the printed ones, each
    ''' display text made of TIN, names and ClientId, then filters one list by the search text and
    ''' applies the TIN sort to both. Any error is shown in a message box and stops the remaining
    ''' binding.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef Id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim strTable As String = String.Empty
            Dim SQL As String = String.Empty
            Dim strOrder As String = String.Empty
            Dim strOrder2 As String
            Dim blanks As String
            ' The 100 spaces separate the name part from the trailing ClientId in the display
            ' text.
            blanks = New String(" ", 100)
            ' An unrecognised sort option leaves strOrder empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then
                strOrder = "ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                strOrder = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strOrder = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strOrder = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strOrder = "ORDER BY bus.EntityName2"
            End If
            strTable = "IrsFormData3921"
            If strTable = String.Empty Then Exit Function
            SQL = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " & _
                " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & blanks & "' || " & strTable & ".ClientId" & _
                " as TaxIdAndEntityName " & _
                      " From BusinessEntity bus, Recipient recip, " & strTable & _
                      " where recip.RecipientEntityId = bus.Id And " & strTable & ".RecipientId = recip.Id " & _
                      " And " & strTable & ".IsPrinted = 0" & _
                      " and recip.FilerId = " & Id
            'Add condition if user chose doing just the corrected one
            If isCorrected Then
                SQL &= " And " & strTable & ".IsCorrected = 1 "
            End If
            ' An isEfiled of 2 drops the IsEfile test; any other value must equal IsEfile. The
            ' ORDER BY is appended last in both branches.
            If isEfiled <> 2 Then
                SQL &= " And " & strTable & ".IsEfile = " & isEfiled & " " & strOrder
            Else
                SQL &= " " & strOrder
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(SQL)
            For Each row As DataRow In DtNotPrintRecipients.Rows
                ' The encrypted TaxId is taken as the first 24 characters of the display text and
                ' swapped for its decrypted form. Text shorter than 24 characters throws and ends
                ' the method in the catch.
                Dim strOrigTIN As String = row("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim strDecryptTin = DataEncryption.Decrypt(strOrigTIN)
                row("TaxIdAndEntityName") = row("TaxIdAndEntityName").ToString().Replace(strOrigTIN, strDecryptTin)
            Next
            Dim dsdest As New DataSet
            ' The unprinted list is added first and read as Tables(0); the printed list is added
            ' later and read as Tables(1).
            dsdest.Tables.Add(DtNotPrintRecipients)

            Dim bsdest As New BindingSource
            bsdest.DataSource = dsdest.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bsdest
            ' Binding selects the first row; -1 clears it so nothing starts selected.
            lstTop.SelectedIndex = -1
            ' The placeholder text means no search; otherwise searchtop picks which list is
            ' filtered and the other list has its filter removed. Quotes in the search text are
            ' doubled for the filter expression.
            If Not (searchtext = "Search for Recipient") Then
                If (searchtop = True) Then
                    bsdest.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsdest.RemoveFilter()
                End If
            Else
                bsdest.RemoveFilter()
            End If

            If sorting = "TIN" Then
                ' ORDER BY TaxId sorts on the stored encrypted value, so the TIN option re-sorts
                ' on the decrypted display text.
                bsdest.Sort = "TaxIdAndEntityName ASC"
            End If

            'populate already printed recipients
            SQL = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' || " & _
                " IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & blanks & "' || " & strTable & ".ClientId" & _
                    " as TaxIdAndEntityName " & _
                      " From BusinessEntity bus, Recipient recip, " & strTable & _
                      " where recip.RecipientEntityId = bus.Id And " & _
                            " " & strTable & ".RecipientId = recip.Id " & _
                      " And " & strTable & ".IsPrinted = 1" & _
                      " and recip.FilerId = " & Id
            ' The printed list takes the same corrected, e-file and order conditions as the
            ' unprinted one.
            If isCorrected Then
                SQL &= " And " & strTable & ".IsCorrected = 1 "
            End If
            If isEfiled <> 2 Then
                SQL &= " And " & strTable & ".IsEfile = " & isEfiled & " " & strOrder
            Else
                SQL &= " " & strOrder
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(SQL)

            For Each row As DataRow In DtPrintedRecipients.Rows
                Dim strOrigTIN As String = row("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim strDecrypt = DataEncryption.Decrypt(strOrigTIN)
                row("TaxIdAndEntityName") = row("TaxIdAndEntityName").ToString().Replace(strOrigTIN, strDecrypt)
            Next

            dsdest.Tables.Add(DtPrintedRecipients)

            Dim bsdest2 As New BindingSource
            bsdest2.DataSource = dsdest.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bsdest2
            lstbottom.SelectedIndex = -1    'Blank out the selected index
            If Not (searchtext = "Search for Recipient") Then
                ' Filtered only when searchtop is False, the reverse of the top list.
                If (searchtop = False) Then
                    bsdest2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
                Else
                    bsdest2.RemoveFilter()
                End If
            Else
                bsdest2.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bsdest2.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The update matches on both RecipientId and ClientId, so only that one form row changes.
    ''' An error returns its message.
    ''' </summary>
    Public Function SetPrinted3921(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String = "UPDATE IrsFormData3921 SET IsPrinted = 1 "
            strSql = strSql & "WHERE RecipientId = " & SqlText(id) & _
                     " And ClientId = " & SqlText(trans)
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Moves a form row back to the unprinted list by clearing IsPrinted on the row matching both
    ''' RecipientId and ClientId. Returns the exception message on error and Nothing on success.
    ''' </summary>
    Public Function SetNotPrinted3921(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql As String = "UPDATE IrsFormData3921 SET IsPrinted = 0 "
            strSql = strSql & "WHERE RecipientId = " & SqlText(id) & _
                     " And ClientId = " & SqlText(trans)
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Loads one recipient's rows for the given payer, recipient and ClientId from the view,
    ''' decrypts R_SSN and FEDERALID, and appends them to ReportRows. A transId of "98" or "99"
    ''' loads nothing, and only "98" turns on the void flag.
    ''' </summary>
    Public Sub Prepare3921(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId = "98" Or transId = "99" Then
            Else
                Dim strSQL As String

                strSQL = "select * from vwTEMP_IrsForm3921PerRecipientPerFiler "
                strSQL &= "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & _
                       " AND ID_CLIENT = " & SqlText(transId)
                DtListbox = _currMdiHostVm.GetDetails(strSQL)
                For count As Integer = 0 To DtListbox.Rows.Count - 1
                    ' Decrypted in place so the report shows plain values; PrintLast4Ssn can mask
                    ' R_SSN afterwards.
                    DtListbox.Rows(count)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(count)("R_SSN").ToString())
                    DtListbox.Rows(count)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(count)("FEDERALID").ToString())
                Next

                ' The first Merge also copies the view's columns into ReportRows, which
                ' CreateVoidRecord3921 and PrintTotal need for their new rows; rows build up
                ' across calls until a print method clears the table.
                ReportRows.Merge(DtListbox)

            End If

            _bVoid = False
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks R_SSN in every ReportRows row. An 11-character value such as 123-45-6789 becomes
    ''' ***-**-6789. A 10-character value not starting with "00" is kept as is. Any other
    ''' value prints blank.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            'This code takes the last 4 digits of r_ssn.
            'If the decrypted value begins with "000", then it's not processed.
            Dim strOrig As String
            Dim strOut As String = String.Empty

            ' AndAlso tests the length first, so Substring never runs on a shorter value.
            For intRowCount = 0 To ReportRows.Rows.Count - 1
                strOrig = ReportRows.Rows(intRowCount)("R_SSN").ToString
                strOut = String.Empty
                If (Len(strOrig) = 11 AndAlso strOrig.Substring(0, 3) <> "000") Then

                    strOut = "***-**-" & Utilities.StringUtil.GetRight(strOrig, 4)

                ElseIf (Len(strOrig) = 10 AndAlso strOrig.Substring(0, 2) <> "00") Then
                    strOut = strOrig

                End If
                ReportRows.Rows(intRowCount)("R_SSN") = strOut
            Next


        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Collects the same view rows as Prepare3921 into CombinedRecords, without decrypting, for the
    ''' sums PrintTotal builds. "98" and "99" load nothing; "98" sets the void flag, loaded values
    ''' clear it, and "99" leaves it unchanged.
    ''' </summary>
    Public Sub Combined3921(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId = "98" Or transId = "99" Then
            Else
                Dim strSQL As String
                strSQL = "select * from vwTEMP_IrsForm3921PerRecipientPerFiler "
                strSQL &= "Where CompFedId = " & SqlText(payerId) & " AND PERSID = " & SqlText(payeeId) & _
                       " AND ID_CLIENT = " & SqlText(transId)
                DtWorking = _currMdiHostVm.GetDetails(strSQL)
                CombinedRecords.Merge(DtWorking)
                _bVoid = False
            End If
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a row flagged IsVoid with ID_CLIENT "98". NewRow needs ReportRows to already hold
    ''' the view's columns, or the assignments throw into the message box.
    ''' </summary>
    Private Sub CreateVoidRecord3921(ByRef payerid As String)
        Try
            Dim drow As DataRow = ReportRows.NewRow()
            drow("ACCT_NO") = "ZZZZZZZ"
            drow("R_SSN") = "XTF"
            drow("R_FNAME") = "ZZZ"
            drow("R_LNAME") = "ZZZ"
            drow("R_NAME2") = "ZZZ"
            drow("ID_CLIENT") = "98"
            drow("IsVoid") = True
            ReportRows.Rows.Add(drow)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the void row when the flag is set, even if CombinedRecords is empty, and adds the
    ''' summary row only for transid "99" with at least one combined row.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        Dim dt3 As DataTable
        If _bVoid = True Then
            CreateVoidRecord3921(payerId)
        End If
        If CombinedRecords.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid = "99" Then
            ' The sums run over a copy, and the Finally clears both tables so the next batch
            ' starts empty even after an error.
            dt3 = CombinedRecords.Copy()
            Try
                Dim payerName As String = dt3.Rows(0)("P_NAME").ToString()
                ' The combined row count is the recipient total, so three rows put "3" into Phone.
                Dim totalNoOFRecipients As String = dt3.Rows().Count.ToString()

                'Total Exercise Price
                Dim totalExercisePrice As String = dt3.Compute("SUM(ExercisePrice)", "").ToString()
                'Total Fair Price
                Dim totalFairPrice As String = dt3.Compute("SUM(FairMarket)", "").ToString()
                'Total shares
                Dim totalShares As String = dt3.Compute("SUM(Shares)", "").ToString()
                ' The summary row reuses report columns: FilerCity carries the label and Phone the
                ' count, while IsVoid, R_SSN, PERSID and ID_CLIENT get fixed values.
                Dim drow As DataRow = ReportRows.NewRow()
                drow("P_NAME") = payerName
                drow("P_NAME2") = String.Empty
                drow("FilerCity") = "Total number of recipients "
                drow("Phone") = totalNoOFRecipients
                ' SUM gives DBNull when every value is null, which ToString turns into "", so
                ' these tests leave such columns unset.
                If totalExercisePrice <> "" Then
                    drow("ExercisePrice") = totalExercisePrice
                End If
                If totalFairPrice <> "" Then
                    drow("FairMarket") = totalFairPrice
                End If
                If totalShares <> "" Then
                    drow("Shares") = totalShares
                End If
                drow("IsVoid") = True
                drow("R_SSN") = "XTF"
                drow("PERSID") = "99999"

                drow("ID_CLIENT") = "99"
                ReportRows.Rows.Add(drow)
            Catch ex As Exception
                MsgBox(ex.Message)
            Finally
                CombinedRecords.Clear()
                dt3.Clear()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Sets the group header and footer heights from the top and bottom margins and the left margin
    ''' from leftright, then binds ReportRows and prints. Non-numeric margin text makes CInt throw
    ''' into the catch, which still clears the data.
    ''' </summary>
    Public Sub Print3921Preprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
        Try
            Dim margins As PageMargins = cr.PrintOptions.PageMargins
            Dim GroupHeaderSection As Section = cr.ReportDefinition.Sections("GroupHeaderSection1")
            Dim GroupFooterSection As Section = cr.ReportDefinition.Sections("GroupFooterSection1")

            GroupHeaderSection.Height = CInt(topmargin)
            GroupFooterSection.Height = CInt(bottommargin)
            margins.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            cr.PrintOptions.ApplyPageMargins(margins)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet at a time, so ReportRows is removed again
            ' after printing; otherwise the next print's Add would throw.
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
            ' Prints one copy of all pages, as the laser version does.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            ' Clearing the shared table ends the batch, so the next print needs rows loaded again.
            ReportRows.Clear()
            _dataset1.Tables.Remove(ReportRows)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            ReportRows.Clear()
            ' The guard skips removal when the error came before the table was added.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(ReportRows)
            End If
            ' The report is closed and disposed on both paths, so the caller cannot reuse cr.
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Binds and prints like Print3921Preprinted, without the margin and section changes.
    ''' </summary>
    Public Sub Print3921LaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(ReportRows)
            cr.SetDataSource(_dataset1.Tables(0))
            ' One copy, uncollated, where a page range of 0 to 0 means all pages.
            cr.PrintToPrinter(1, False, 0, 0)

            DtListbox.Clear()
            ReportRows.Clear()
            _dataset1.Tables.Remove(ReportRows)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            ReportRows.Clear()
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(ReportRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region


End Class
