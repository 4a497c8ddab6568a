' Loads 1099-B rows for a filer and its recipients, fills WinForms list boxes with printed and
' unprinted recipients, and turns the gathered rows into 1099-B form objects that are printed or
' written to PDF. A print run goes through several calls in order. Prepare1099B merges each
' recipient's decrypted rows into the shared table Dt, and PrintLast4Ssn can mask the recipient
' TINs there. Combined1099B and PrintTotal can add a payer totals row. Print1099B then snapshots
' Dt, clears it and hands the snapshot to GetTaxData, which maps each row onto one form. The
' shared Dt and BPrintError let separate instances and calls see the same pending rows and the
' same failure state.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities

Imports FireFormData.Forms2026
Imports FireFormPDF
Imports FireFormPDF.Forms2026


Public Class PrintTax1099B
    Inherits BaseVm

    ''' <summary>
    ''' Set only by the MdiHostVm constructor. Every query and update in the class goes through it,
    ''' so an instance built with the other constructors fails in those methods.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds the most recent Combined1099B query result before it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As New DataTable
    ''' <summary>
    ''' Collects rows across Combined1099B calls until PrintTotal sums them into one totals row and
    ''' clears it.
    ''' </summary>
    Protected Dt2 As New DataTable
    ''' <summary>
    ''' Replaced by each Prepare1099B query and cleared on every Print1099B call, whether it prints,
    ''' returns early or fails.
    ''' </summary>
    Protected DtListbox As New DataTable
    ''' <summary>
    ''' The unprinted and printed recipient lists built by PopulateRecipientsForPrinting. They
    ''' become tables 0 and 1 of the DataSet that backs the two list boxes.
    ''' </summary>
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Shared by all instances. It gains its columns from the first Merge in Prepare1099B, collects
    ''' every row to print, and is cleared by Print1099B.
    ''' </summary>
    Public Shared Dt As New DataTable
    ''' <summary>
    ''' Shared flag that Print1099B sets when printing throws. The next Print1099B call checks it
    ''' and clears it.
    ''' </summary>
    Public Shared BPrintError As Boolean = False

    ''' <summary>
    ''' The only constructor that enables database access. The queries in
    ''' PopulateRecipientsForPrinting, SetPrinted99B, Prepare1099B and Combined1099B need it.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    ''' <summary>
    ''' Stores the filer view model only. _currMdiHostVm stays Nothing with this constructor.
    ''' </summary>
    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns an empty dictionary, which callers see as no validation errors.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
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

    Public Overrides Function GetPayerData(ByVal id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    '_______________________________________________________________________________________________

    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox,
                                              ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String,
                                                  ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String

        ' Runs two queries for the filer id: one for rows with IsPrinted = 0 and one for rows with
        ' IsPrinted = 1. Each is filtered by the corrected flag and, optionally, the e-file flag.
        ' Each result is bound to its own list box. The value member is the recipient Id, and the
        ' display text is the decrypted TIN, the names and the ClientId. Errors are shown in a
        ' message box, and the function always returns an empty string.
        Dim temp = ""
        Try
            Dim strSql As String
            Dim orderby As String = String.Empty
            Dim extraSpace As String = PrintTaxForms.ExtraSpaces
            ' Maps the sort drop-down text to an ORDER BY clause. Any other text leaves orderby
            ' empty, so the query has no ordering.
            If sorting = "Select Sort Option" Then
                orderby = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                orderby = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                orderby = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                orderby = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                orderby = " ORDER BY bus.EntityName2"
            End If
            Dim tbl = "IrsFormData1099b"
            If tbl = String.Empty Then
                GoTo finished
            End If
            ' Builds the display text in SQL by joining the stored TaxId, the name parts with
            ' NULLs turned into empty text, the ExtraSpaces padding and the form row's ClientId.
            ' The joins tie BusinessEntity to Recipient and Recipient to the 1099-B rows.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extraSpace & "' || " & tbl & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & tbl & " where recip.RecipientEntityId = bus.Id And " & tbl & ".RecipientId = recip.Id  And " & tbl & ".IsPrinted = 0 and recip.FilerId = " & CType(id, String)

            If isCorrected Then
                strSql = strSql + " And " & tbl & ".IsCorrected = 1 "
            Else
                strSql = strSql + " And " & tbl & ".IsCorrected = 0 "
            End If
            ' An isEfiled value of 2 drops the e-file condition, so both e-filed and non-e-filed
            ' rows are listed. Any other value must equal IsEfile. The ORDER BY clause is appended
            ' in both branches.
            If isEfiled <> 2 Then
                strSql = strSql & " And " & tbl & ".IsEfile = " & isEfiled & " " & orderby
            Else
                strSql = strSql & orderby
            End If


            ' Each returned row's display text starts with the stored TaxId. The loop below
            ' replaces that prefix with its decrypted form.
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strSql)
            For i = 0 To DtNotPrintRecipients.Rows.Count - 1
                ' Treats the first 24 characters of the display text as the stored TaxId and
                ' decrypts them. Text shorter than 24 characters makes Substring throw, which ends
                ' up in the message box below.
                Dim strTaxId As String = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId As Object = DataEncryption.Decrypt(strTaxId)
                ' Replace swaps every occurrence of the stored text, then collapses double spaces
                ' in one pass. Blank name parts therefore leave fewer gaps; for example, a run of
                ' four spaces becomes two.
                DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptedTaxId).Replace("  ", " ")
            Next

            ' The unprinted table becomes index 0 here. The printed table is added later as index
            ' 1, and the second BindingSource binds to that index.
            Dim datasetForRes0 As New DataSet
            datasetForRes0.Tables.Add(DtNotPrintRecipients)
            Dim bs0 = New BindingSource()
            bs0.DataSource = datasetForRes0.Tables(0)

            With lstTop
                .ValueMember = "Id"
                .DisplayMember = "TaxIdAndEntityName"
                .DataSource = bs0
                ' Clears the automatic first-item selection so nothing is preselected after
                ' rebinding.
                .SelectedIndex = -1
            End With

            ' The placeholder text means no search. Otherwise the search applies only to the list
            ' chosen by searchtop, and the other list's filter is removed.
            If searchtext <> "Search for Recipient" Then
                If searchtop = True Then
                    ' Single quotes are doubled before wildcard characters are bracketed. For
                    ' example, O'Hara 50% becomes O''Hara 50[%] inside the Like pattern.
                    bs0.Filter = "TaxIdAndEntityName Like '%" & EscapeLikeValue(Replace(searchtext, "'", "''")) & "%'"
                Else
                    bs0.RemoveFilter()
                End If
            Else
                bs0.RemoveFilter()
            End If

            ' For TIN or default sorting, the list is re-sorted on the display text. That text
            ' starts with the decrypted TIN, which the SQL ORDER BY on the stored TaxId cannot
            ' order by.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bs0.Sort = "TaxIdAndEntityName ASC"
            End If


            ' Same query as above except for IsPrinted = 1. It feeds the bottom list of recipients
            ' already printed.
            strSql = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extraSpace & "' || " & tbl & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, Recipient recip, " & tbl & " where recip.RecipientEntityId = bus.Id And  " & tbl & ".RecipientId = recip.Id  And " & tbl & ".IsPrinted = 1 and recip.FilerId = " & CType(id, String)
            If isCorrected Then
                strSql = strSql + " And " & tbl & ".IsCorrected = 1 "
            Else
                strSql = strSql + " And " & tbl & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                strSql = strSql & " And " & tbl & ".IsEfile = " & isEfiled & " " & orderby
            Else
                strSql = strSql & orderby
            End If

            DtPrintedRecipients = _currMdiHostVm.GetDetails(strSql)
            For i = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim strTaxId As String = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decryptedTaxId As Object = DataEncryption.Decrypt(strTaxId)
                DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(i).Item("TaxIdAndEntityName").ToString.Replace(strTaxId, decryptedTaxId).Replace("  ", " ")
            Next

            ' Second table in the same DataSet, so bs1 binds to Tables(1).
            datasetForRes0.Tables.Add(DtPrintedRecipients)
            Dim bs1 = New BindingSource()
            bs1.DataSource = datasetForRes0.Tables(1)
            With lstbottom
                .ValueMember = "Id"
                .DisplayMember = "TaxIdAndEntityName"
                .DataSource = bs1
                .SelectedIndex = -1
            End With

            ' Mirror of the top list's rule: the search filters this list only when searchtop is
            ' False.
            If searchtext <> "Search for Recipient" Then
                If searchtop = False Then
                    bs1.Filter = "TaxIdAndEntityName Like '%" & EscapeLikeValue(Replace(searchtext, "'", "''")) & "%'"
                Else
                    bs1.RemoveFilter()
                End If
            Else
                bs1.RemoveFilter()
            End If
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bs1.Sort = "TaxIdAndEntityName ASC"
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

finished:

        ' The result is always empty. Callers get the lists through the ByRef list boxes, not the
        ' return value.
        Return temp
    End Function


    ''' <summary>
    ''' Marks one recipient's 1099-B row for one ClientId as printed. Any exception is shown
    ''' in a message box and the return value is always empty, so callers get no status.
    ''' </summary>
    Public Function SetPrinted99B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql = "UPDATE IrsFormData1099b SET IsPrinted = 1 "
            ' Matches on RecipientId and ClientId, both compared as quoted text with single quotes
            ' doubled. Every row with that pair is updated.
            strSql = strSql + "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Reverse of SetPrinted99B, with the same matching, message and empty return.
    ''' </summary>
    Public Function SetNotPrinted99B(ByRef id As String, ByRef trans As String) As String
        Try
            Dim strSql = "UPDATE IrsFormData1099b SET IsPrinted = 0 "
            strSql = strSql + "WHERE RecipientId = '" & Replace(id, "'", "''") & "' And ClientId = '" & Replace(trans, "'", "''") & "'"

            ' After either update, calling PopulateRecipientsForPrinting again moves the entry
            ' between the unprinted and printed lists, because those lists are split on IsPrinted.
            _currMdiHostVm.UpdateDetails(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Loads the view rows for one payer, recipient and ClientId. It decrypts the recipient TIN and
    ''' payer federal id in place and appends the rows to the shared Dt for the next Print1099B.
    ''' Errors are shown in a message box and nothing is merged.
    ''' </summary>
    Public Sub Prepare1099B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try

            Dim strSsn As String
            Dim strState As String
            ' The view is keyed by payer federal id (CompFedId), recipient id (PERSID) and client
            ' id (ID_CLIENT). All three are quoted with single quotes doubled.
            Dim strSql = "select * from viewForm1099bPerRecipientPerFiler "
            strSql = strSql + "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "';"
            DtListbox = _currMdiHostVm.GetDetails(strSql)
            For currRow = 0 To DtListbox.Rows.Count - 1

                ' Decrypts in place so that GetTaxData and PrintLast4Ssn later read plain values.
                ' PrintLast4Ssn depends on this having run first.
                DtListbox.Rows(currRow)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(currRow)("R_SSN").ToString())
                DtListbox.Rows(currRow)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(currRow)("FEDERALID").ToString())
                ' Despite its name, strSsn holds RecZip here. When the first two characters are
                ' CA, RecState is passed through ValidCanadaProvince and replaced with the result.
                strSsn = DtListbox.Rows(currRow)("RecZip").ToString
                If Not String.IsNullOrEmpty(strSsn.Trim) Then
                    strSsn = StringUtil.GetLeft(strSsn, 2)
                    If strSsn = "CA" Then
                        strState = DtListbox.Rows(currRow)("RecState").ToString
                        DtListbox.Rows(currRow)("RecState") = BaseIrsFormVm.ValidCanadaProvince(strState)
                    End If
                End If
            Next

            ' With no primary key, Merge appends these rows to Dt. The first merge also adds the
            ' view's columns to Dt, and PrintTotal and PrintOnSecondForm need those columns for
            ' Dt.NewRow.
            Dt.Merge(DtListbox)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks every R_SSN in the shared Dt after Prepare1099B has decrypted it. Any exception is
    ''' ignored, which leaves the remaining rows unmasked.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim strSsn As String
            Dim lastFourSsn As String = String.Empty
            For currRow = 0 To Dt.Rows.Count - 1
                lastFourSsn = String.Empty
                strSsn = Dt.Rows(currRow)("R_SSN").ToString
                ' An 11-character value such as 123-45-6789 becomes ***-**-6789, and a
                ' 10-character value such as 12-3456789 becomes **-***6789. A value starting with
                ' 000 or 00, or of any other length, is replaced with an empty string.
                If Len(strSsn) = 11 Then
                    If strSsn.Substring(0, 3) <> "000" Then
                        lastFourSsn = "***-**-" & StringUtil.GetRight(strSsn, 4)
                    End If
                Else
                    If Len(strSsn) = 10 Then
                        If strSsn.Substring(0, 2) <> "00" Then
                            lastFourSsn = "**-***" & StringUtil.GetRight(strSsn, 4)
                        End If
                    End If
                End If
                ' Every row's R_SSN is overwritten, so rows that do not match a pattern print a
                ' blank TIN.
                Dt.Rows(currRow)("R_SSN") = lastFourSsn
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Gathers the same view rows as Prepare1099B into Dt2 for PrintTotal, without decrypting them.
    ''' A transId of "99" adds nothing.
    ''' </summary>
    Public Sub Combined1099B(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)

        Try
            If transId <> "99" Then
                Dim strSql = "select * from viewForm1099bPerRecipientPerFiler "
                strSql = strSql + "Where CompFedId = '" & Replace(payerId, "'", "''") & "' AND PERSID = '" & Replace(payeeId, "'", "''") & "' AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
                DtWorking = _currMdiHostVm.GetDetails(strSql)
                ' Merge appends the rows, so Dt2 grows across calls until PrintTotal clears it.
                Dt2.Merge(DtWorking)
            End If
        Catch ex As Exception

            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one totals row to the shared Dt from the rows gathered in Dt2. It runs only when Dt2
    ''' has rows and transid is "99", the same value Combined1099B skips. The first gathered row
    ''' supplies the payer name.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If Dt2.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid <> "99" Then
            Exit Sub
        End If

        ' The sums run over a copy. The Finally block clears both the copy and Dt2, so the next
        ' batch starts empty even if this one fails.
        Dim gatheredRows As DataTable = Dt2.Copy
        Try
            Dim PAYERS_name1 As String = gatheredRows.Rows(0)("P_NAME").ToString + " " + gatheredRows.Rows(0)("P_NAME2").ToString

            Dim recipientCount As String = gatheredRows.Rows.Count.ToString
            ' DataTable.Compute ignores DBNull values. For example, Proceeds values of 100, 200
            ' and null give "300". When every value in a column is null, the sum is DBNull, and
            ' its ToString is an empty string.
            Dim proceed As String = gatheredRows.Compute("SUM(Proceeds)", "").ToString
            Dim cost As String = gatheredRows.Compute("SUM(Costs)", "").ToString
            Dim mark As String = gatheredRows.Compute("SUM(Market)", "").ToString
            Dim wash As String = gatheredRows.Compute("SUM(WashSales)", "").ToString
            Dim fed As String = gatheredRows.Compute("SUM(FedTax)", "").ToString
            Dim current As String = gatheredRows.Compute("SUM(CurrentClosedContract)", "").ToString
            Dim prior As String = gatheredRows.Compute("SUM(PriorOpenContract)", "").ToString
            Dim openCon As String = gatheredRows.Compute("SUM(CurrentOpenContract)", "").ToString
            Dim agg As String = gatheredRows.Compute("SUM(AggregateProfit)", "").ToString
            Dim barter As String = gatheredRows.Compute("SUM(Bartering)", "").ToString
            Dim stax1 As String = gatheredRows.Compute("SUM(StateTax1)", "").ToString
            Dim stax2 As String = gatheredRows.Compute("SUM(StateTax2)", "").ToString

            Dim myrow As DataRow = Dt.NewRow
            myrow("P_NAME") = PAYERS_name1.Trim
            myrow("P_NAME2") = String.Empty
            ' The payer address line carries the recipient count instead of an address. For
            ' example, three gathered rows give the NumberOfRecipients text followed by 3.
            myrow("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & recipientCount

            ' Only non-empty sums are stored. Columns with no values stay DBNull, and GetTaxData
            ' skips empty amounts, so those boxes stay blank.
            If proceed <> "" Then
                myrow("Proceeds") = proceed
            End If
            If cost <> "" Then
                myrow("Costs") = cost
            End If
            If mark <> "" Then
                myrow("Market") = mark
            End If
            If wash <> "" Then
                myrow("WashSales") = wash
            End If
            If fed <> "" Then
                myrow("FedTax") = fed
            End If


            If current <> "" Then
                myrow("CurrentClosedContract") = current
            End If
            If prior <> "" Then
                myrow("PriorOpenContract") = prior
            End If
            If openCon <> "" Then
                myrow("CurrentOpenContract") = openCon
            End If
            If agg <> "" Then
                myrow("AggregateProfit") = agg
            End If
            If barter <> "" Then
                myrow("Bartering") = barter
            End If
            If stax1 <> "" Then
                myrow("StateTax1") = stax1
            End If

            If stax2 <> "" Then
                myrow("StateTax2") = stax2
            End If

            ' The totals row is marked void. It also gets explicit False values for each check-box
            ' flag because GetTaxData converts these columns from text to Boolean, and DBNull text
            ' would not convert.
            myrow("IsVoid") = True
            myrow("IsCorrected") = False


            myrow("FATCA") = False
            myrow("TIN_2") = False
            myrow("ShortTerm") = False
            myrow("LongTerm") = False
            myrow("Ordinary") = False
            myrow("IrsReported") = False
            myrow("Noncovered") = False
            myrow("GrossProceeds") = False
            myrow("NetProceeds") = False
            myrow("LossNotAllowed") = False
            myrow("Collectibles") = False
            myrow("QOF") = False
            Dt.Rows.Add(myrow)
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs on success and on failure, so gathered rows never carry over into the next
            ' totals.
            Dt2.Clear()
            gatheredRows.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Inserts a row with no payer or recipient data at the top of Dt, so it becomes the first form
    ''' built by GetTaxData. An exception, such as Dt having no columns yet, is ignored and Dt is
    ''' left as it was.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef addPrint As String)

        Try
            Dim index = 0
            Dim myrow As DataRow = Dt.NewRow

            ' The TwoUpKeepPrint option gives a non-void form and TwoUpVoidPrint a void one. Any
            ' other value leaves IsVoid unset.
            If addPrint = PrintTaxForms.TwoUpKeepPrint Then
                myrow("IsVoid") = False
            ElseIf addPrint = PrintTaxForms.TwoUpVoidPrint Then
                myrow("IsVoid") = True
            End If

            myrow("IsCorrected") = False

            myrow("FATCA") = False
            myrow("TIN_2") = False
            myrow("ShortTerm") = False
            myrow("LongTerm") = False
            myrow("Ordinary") = False
            myrow("IrsReported") = False
            myrow("Noncovered") = False
            myrow("GrossProceeds") = False
            myrow("NetProceeds") = False
            myrow("LossNotAllowed") = False
            myrow("Collectibles") = False
            myrow("QOF") = False
            ' Index 0 puts the row ahead of every row already gathered.
            Dt.Rows.InsertAt(myrow, index)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Prints or views one copy (A, B, 1 or 2) of every row gathered in Dt. Any other copy value
    ''' produces no output. The offsets come in as text and are converted to a printer offset in
    ''' PrintParameters. Any failure sets BPrintError and clears the gathered rows.
    ''' </summary>
    Public Sub Print1099B(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef bottomposition As String, ByRef printOption As String)
        ' One output object per copy. Copies 1 and 2 use the same form class, held in separate
        ' instances.
        Dim formOutputCopyForFiler As New Print_5153_1099B_2026_CopyA_OUTPUT
        Dim formOutputCopyForPayee As New Print_5154_1099B_2026_CopyB_OUTPUT
        Dim formOutput1_1099B As New Print_5155_1099B_2026_Copy2_1_OUTPUT
        Dim formOutput2_1099B As New Print_5155_1099B_2026_Copy2_1_OUTPUT

        Try
            ' A failed print sets this shared flag. The next call clears it and the gathered
            ' rows, then returns, so the copy requested right after a failure produces nothing.
            If BPrintError Then
                BPrintError = False
                DtListbox.Clear()
                Dt.Clear()
                Exit Sub
            End If

            ' The snapshot is taken before Dt is cleared, so GetTaxData reads _dataset1 rather
            ' than the shared table.
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            Dim dtCopy As DataTable = Dt.Copy

            _dataset1.Tables.Add(dtCopy)
            ' Non-numeric margin text throws here, which goes to the outer catch and sets
            ' BPrintError.
            Dim iLeftRight As Integer = CType(leftright, Integer)
            Dim iTopMargin As Integer = CType(topmargin, Integer)

            ' Clearing here empties the shared tables for the next batch while this call prints
            ' from the snapshot.
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()

            'Create output forms
            Dim formsToPrint As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)

            ' leftright becomes the X offset and topmargin the Y offset of the pre-printed form.
            ' For example, "5" and "-3" give Point(5, -3).
            Dim printParams = New PrintParameters() With {
                .PrintType = GetPrintType(printOption),
                .FormKind = GetFormKind(),
                .PrePrintedOffset = New Point(iLeftRight, iTopMargin),
                .PrePrintedSizeOffset = New Point(0D, 0D)
            }

            ' View writes a PDF to the temp folder and opens it. Any other output value sends the
            ' forms straight to the printer.
            If (output = "View") Then
                If (copy = "A") Then

                    'print the schedule
                    Try
                        Dim pdfNameCopyA As String = "1099B_Copy_A.PDF"
                        ' FileExistIncrementer is given the full temp path, and its result is
                        ' combined with TempFolderPath again both when the file is created and
                        ' when it is opened.
                        Dim pdfFileNameForPrinterAOutput As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, pdfNameCopyA))
                        'Generates the PDF document to a stream
                        Using readStreamA As Stream = formOutputCopyForFiler.PrintToPDF(formsToPrint, printParams)
                            'Creates the PDF file in the temp folder
                            Using fileStreamA As FileStream = File.Create(Path.Combine(TempFolderPath, pdfFileNameForPrinterAOutput))
                                'Copy the PDF document from Stream to file
                                Threading.Thread.Sleep(500)
                                ' Rewinds the generated stream before copying, so that CopyTo
                                ' starts from the first byte rather than the current position.
                                readStreamA.Seek(0, SeekOrigin.Begin)
                                readStreamA.CopyTo(fileStreamA)
                                fileStreamA.Close()
                            End Using
                        End Using
                        ' Opened through WebApiCall.OpenSite with the same name returned by
                        ' FileExistIncrementer. Errors in this view branch show a message box and
                        ' do not set BPrintError.
                        WebApiCall.OpenSite(pdfFileNameForPrinterAOutput)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical + vbApplicationModal, Title:="Tax Form Viewing")
                    End Try
                End If

                If (copy = "B") Then
                    'print the schedule
                    Try
                        Dim pdfNameCopyB As String = "1099B_Copy_B.PDF"
                        Dim pdfFileNameForPrinterBOutput As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, pdfNameCopyB))
                        'Generates the PDF document to a stream
                        Using readStreamB As Stream = formOutputCopyForPayee.PrintToPDF(formsToPrint, printParams)
                            'Creates the PDF file in the temp folder
                            Using fileStreamB As FileStream = File.Create(Path.Combine(TempFolderPath, pdfFileNameForPrinterBOutput))
                                'Copy the PDF document from Stream to file
                                Threading.Thread.Sleep(500)
                                readStreamB.Seek(0, SeekOrigin.Begin)
                                readStreamB.CopyTo(fileStreamB)
                                fileStreamB.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(pdfFileNameForPrinterBOutput)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical + vbApplicationModal, Title:="Tax Form Viewing")
                    End Try
                End If

                If (copy = "1") Then
                    'print the schedule
                    Try
                        Dim pdfName1 As String = "1099B_Copy_1.PDF"
                        Dim pdfFileNameForPrinterB1Output As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, pdfName1))
                        'Generates the PDF document to a stream
                        Using readStreamB As Stream = formOutput1_1099B.PrintToPDF(formsToPrint, printParams)
                            'Creates the PDF file in the temp folder
                            Using fileStreamB As FileStream = File.Create(Path.Combine(TempFolderPath, pdfFileNameForPrinterB1Output))
                                'Copy the PDF document from Stream to file
                                Threading.Thread.Sleep(500)
                                readStreamB.Seek(0, SeekOrigin.Begin)
                                readStreamB.CopyTo(fileStreamB)
                                fileStreamB.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(pdfFileNameForPrinterB1Output)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical + vbApplicationModal, Title:="Tax Form Viewing")
                    End Try
                End If


                If (copy = "2") Then
                    'print the schedule
                    Try
                        Dim pdfName2 As String = "1099B_Copy_2.PDF"
                        Dim pdfFileNameForPrinterB2Output As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, pdfName2))
                        'Generates the PDF document to a stream
                        Using readStreamB As Stream = formOutput2_1099B.PrintToPDF(formsToPrint, printParams)
                            'Creates the PDF file in the temp folder
                            Using fileStreamB As FileStream = File.Create(Path.Combine(TempFolderPath, pdfFileNameForPrinterB2Output))
                                'Copy the PDF document from Stream to file
                                Threading.Thread.Sleep(500)
                                readStreamB.Seek(0, SeekOrigin.Begin)
                                readStreamB.CopyTo(fileStreamB)
                                fileStreamB.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(pdfFileNameForPrinterB2Output)
                    Catch ex As Exception
                        MsgBox(ex.Message, vbCritical + vbApplicationModal, Title:="Tax Form Viewing")
                    End Try
                End If
            Else
                ' Direct printing has no inner Try, so a print failure reaches the outer catch and
                ' sets BPrintError.
                If (copy = "A") Then
                    formOutputCopyForFiler.Print(formsToPrint, printParams)
                End If
                If (copy = "B") Then
                    formOutputCopyForPayee.Print(formsToPrint, printParams)
                End If

                If (copy = "1") Then
                    formOutput1_1099B.Print(formsToPrint, printParams)
                End If

                If (copy = "2") Then
                    formOutput2_1099B.Print(formsToPrint, printParams)
                End If
            End If
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical + vbApplicationModal, Title:="Tax Form Printing")
            ' Setting the flag makes the next Print1099B call discard its gathered rows and return
            ' without printing.
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' "Laser Generated" always gives vector output. Any other option gives vector output when
    ''' PrintTaxForms.IsQAPrint is True and raster output when it is False, because IsQa is a fixed
    ''' True.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
        Dim IsQa As Boolean = True
        If printOption = "Laser Generated" Then
            Return PrintParameters.PrintTypeEnum.Vector
        End If
        'Else go through the normal routine
        Dim Vector As Boolean = PrintTaxForms.IsQAPrint
        If Vector = IsQa Then
            Return PrintParameters.PrintTypeEnum.Vector
        Else
            Return PrintParameters.PrintTypeEnum.Raster
        End If
    End Function

    ''' <summary>
    ''' Every form printed here, instructions included, uses the IrsCopy kind.
    ''' </summary>
    Private Shared Function GetFormKind() As PrintParameters.FormKindEnum
        Return PrintParameters.FormKindEnum.IrsCopy
    End Function

    ''' <summary>
    ''' Encloses the filter pattern characters in brackets so they match literally.
    ''' </summary>
    Private Shared Function EscapeLikeValue(ByVal value As String) As String
        ' Each [, ], * or % is wrapped in brackets so the Like filter treats it as literal. For
        ' example, a[1]* becomes a[[]1[]][*].
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In value
            If c = "["c OrElse c = "]"c OrElse c = "*"c OrElse c = "%"c Then
                sb.Append("[").Append(c).Append("]")
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Builds one _1099_B object per row of the snapshot table, in row order. Copy A, copy B and
    ''' the other copies lay out payer names, addresses and country differently. Amounts are parsed
    ''' with PrintTaxForms.GetNumber only when non-empty, so their boxes stay blank otherwise.
    ''' </summary>
    Private Function GetTaxData(ByVal numberOfForms As Integer, Optional ByVal copy As String = "") As List(Of Object)
        Dim field As New List(Of Object)
        Dim fedId As String
        Dim payerName1 As String
        Dim payerName2 As String
        Dim payerAddress1 As String
        Dim payerAddress2 As String
        Dim payerCity As String
        Dim payerState As String
        Dim payerZip As String
        Dim payerZeroZip As String
        Dim payerTelephone As String
        Dim tin As String
        Dim fname As String
        Dim mname As String
        Dim lname As String
        Dim suffix As String
        Dim name As String
        Dim name2 As String
        Dim recAddress1 As String
        Dim recAddress2 As String
        Dim recCity As String
        Dim recState As String
        Dim recZip As String
        Dim recZeroZip As String
        Dim Void As Boolean
        Dim Corrected As Boolean
        Dim fatca As Boolean
        Dim secondtin As Boolean
        Dim accountnumber As String
        Dim cusipno As String
        Dim checkbox As String
        Dim description As String
        Dim dateaquired As String
        Dim datesold As String
        Dim proceed As String
        Dim cost As String
        Dim market As String
        Dim wash As String
        Dim ShortTerm As Boolean
        Dim LongTerm As Boolean
        Dim Ordinary As Boolean
        Dim IrsReported As Boolean
        Dim FedTax As String
        Dim noncovered_security_ As Boolean
        Dim Gross_proceeds_ As Boolean
        Dim Net_proceeds_ As Boolean
        Dim loss_not_allowed_1d_ As Boolean
        Dim Collectibles As Boolean
        Dim qof As Boolean
        Dim closed As String
        Dim prior As String
        Dim open1 As String
        Dim agg As String
        Dim barter As String
        Dim state1 As String
        Dim idno1 As String
        Dim stax1 As String
        Dim state2 As String
        Dim idno2 As String
        Dim stax2 As String


        ' numberOfForms is the snapshot's row count, so every gathered row, including any totals
        ' row or top row, becomes one form.
        For index As Integer = 0 To numberOfForms - 1
            Dim form As New _1099_B
            fedId = _dataset1.Tables(0).Rows(index)("FEDERALID").ToString
            payerName1 = _dataset1.Tables(0).Rows(index)("P_NAME").ToString
            payerName2 = _dataset1.Tables(0).Rows(index)("P_NAME2").ToString
            payerAddress1 = _dataset1.Tables(0).Rows(index)("P_ADDRLN1").ToString
            payerAddress2 = _dataset1.Tables(0).Rows(index)("P_ADDRLN2").ToString
            payerCity = _dataset1.Tables(0).Rows(index)("FilerCity").ToString
            payerState = _dataset1.Tables(0).Rows(index)("FilerState").ToString
            payerZip = _dataset1.Tables(0).Rows(index)("FilerZip").ToString
            ' Zip text is split into a country part and a postal code. For example, "US, 12345"
            ' gives a country part "US, " with ", " removed, leaving "US", and after Remove(0, 4)
            ' the zip is " 12345", which is trimmed when assigned. A non-blank zip shorter than
            ' four characters makes Remove throw.
            If Not String.IsNullOrEmpty(payerZip.Trim) Then
                payerZeroZip = StringUtil.GetLeft(payerZip, 4)
                payerZeroZip = Replace(payerZeroZip, ", ", "")
                payerZip = payerZip.Remove(0, 4)
            Else
                payerZeroZip = String.Empty
            End If
            payerTelephone = _dataset1.Tables(0).Rows(index)("Phone").ToString

            tin = _dataset1.Tables(0).Rows(index)("R_SSN").ToString
            fname = _dataset1.Tables(0).Rows(index)("R_FNAME").ToString
            mname = _dataset1.Tables(0).Rows(index)("R_MNAME").ToString
            lname = _dataset1.Tables(0).Rows(index)("R_LNAME").ToString
            suffix = _dataset1.Tables(0).Rows(index)("R_SUFFIX").ToString
            name = fname & " " & mname & " " & lname & " " & suffix
            name2 = _dataset1.Tables(0).Rows(index)("R_NAME2").ToString

            recAddress1 = _dataset1.Tables(0).Rows(index)("RecAddress1").ToString
            recAddress2 = _dataset1.Tables(0).Rows(index)("RecAddress2").ToString
            recCity = _dataset1.Tables(0).Rows(index)("RecCity").ToString
            recState = _dataset1.Tables(0).Rows(index)("RecState").ToString
            recZip = _dataset1.Tables(0).Rows(index)("RecZip").ToString
            If Not String.IsNullOrEmpty(recZip.Trim) Then
                recZeroZip = StringUtil.GetLeft(recZip, 4)
                recZeroZip = Replace(recZeroZip, ", ", "")
                ' The recipient's country part is normalized with ValidCountryCode. The payer's
                ' country part is used as it was split.
                recZeroZip = BaseIrsFormVm.ValidCountryCode(recZeroZip)
                recZip = recZip.Remove(0, 4)
            Else
                recZeroZip = String.Empty
            End If

            ' These Boolean variables are assigned from the column text, so the columns must hold
            ' True or False. That is why PrintTotal and PrintOnSecondForm set the flags on the
            ' rows they add.
            Void = _dataset1.Tables(0).Rows(index)("IsVoid").ToString
            Corrected = _dataset1.Tables(0).Rows(index)("IsCorrected").ToString

            fatca = _dataset1.Tables(0).Rows(index)("FATCA").ToString
            secondtin = _dataset1.Tables(0).Rows(index)("TIN_2").ToString
            accountnumber = _dataset1.Tables(0).Rows(index)("ACCT_NO").ToString
            cusipno = _dataset1.Tables(0).Rows(index)("CUSIP").ToString
            checkbox = _dataset1.Tables(0).Rows(index)("FORM8949Code").ToString
            description = _dataset1.Tables(0).Rows(index)("PropertyDescription").ToString
            dateaquired = _dataset1.Tables(0).Rows(index)("DateAcquired").ToString
            datesold = _dataset1.Tables(0).Rows(index)("DateSold").ToString
            proceed = _dataset1.Tables(0).Rows(index)("Proceeds").ToString
            cost = _dataset1.Tables(0).Rows(index)("Costs").ToString
            market = _dataset1.Tables(0).Rows(index)("Market").ToString
            wash = _dataset1.Tables(0).Rows(index)("WashSales").ToString
            ShortTerm = _dataset1.Tables(0).Rows(index)("ShortTerm").ToString
            LongTerm = _dataset1.Tables(0).Rows(index)("LongTerm").ToString
            Ordinary = _dataset1.Tables(0).Rows(index)("Ordinary").ToString
            IrsReported = _dataset1.Tables(0).Rows(index)("IrsReported").ToString
            FedTax = _dataset1.Tables(0).Rows(index)("FedTax").ToString

            noncovered_security_ = _dataset1.Tables(0).Rows(index)("Noncovered").ToString
            Gross_proceeds_ = _dataset1.Tables(0).Rows(index)("GrossProceeds").ToString
            Net_proceeds_ = _dataset1.Tables(0).Rows(index)("NetProceeds").ToString
            loss_not_allowed_1d_ = _dataset1.Tables(0).Rows(index)("LossNotAllowed").ToString


            closed = _dataset1.Tables(0).Rows(index)("CurrentClosedContract").ToString
            prior = _dataset1.Tables(0).Rows(index)("PriorOpenContract").ToString
            open1 = _dataset1.Tables(0).Rows(index)("CurrentOpenContract").ToString
            agg = _dataset1.Tables(0).Rows(index)("AggregateProfit").ToString
            Collectibles = _dataset1.Tables(0).Rows(index)("Collectibles").ToString
            qof = _dataset1.Tables(0).Rows(index)("QOF").ToString

            barter = _dataset1.Tables(0).Rows(index)("Bartering").ToString
            state1 = _dataset1.Tables(0).Rows(index)("State1").ToString
            idno1 = _dataset1.Tables(0).Rows(index)("StateIdNo1").ToString
            stax1 = _dataset1.Tables(0).Rows(index)("StateTax1").ToString
            state2 = _dataset1.Tables(0).Rows(index)("State2").ToString
            idno2 = _dataset1.Tables(0).Rows(index)("StateIdNo2").ToString
            stax2 = _dataset1.Tables(0).Rows(index)("StateTax2").ToString

            'PAYER'S TIN
            form.PAYERS_TIN_ = fedId

            ' Copy B puts the first payer name line in the first-name slot and the second line in
            ' name1. Other copies fill only name1, using the second line when the federal id is 10
            ' characters long and the first line otherwise.
            If copy = "B" Then
                'PAYER'S name, address, city, state, ZIP code, and telephone number
                form.PAYERS_firstname_ = payerName1.Trim
                form.PAYERS_name1_ = payerName2.Trim
            Else
                If fedId.Length = 10 Then
                    form.PAYERS_name1_ = payerName2.Trim
                Else
                    'PAYER'S name, address, city, state, ZIP code, and telephone number
                    form.PAYERS_name1_ = payerName1.Trim
                End If
            End If

            ' Copy A fills both address slots as stored. Other copies put a lone first line into
            ' the second slot and fill both slots only when a second line exists.
            If copy = "A" Then
                form.PAYERS_address1_ = payerAddress1.Trim
                form.PAYERS_address2_ = payerAddress2.Trim
            Else
                If String.IsNullOrEmpty(payerAddress2.Trim) Then
                    form.PAYERS_address2_ = payerAddress1.Trim
                Else
                    form.PAYERS_address1_ = payerAddress1.Trim
                    form.PAYERS_address2_ = payerAddress2.Trim
                End If
            End If

            form.PAYERS_city_ = payerCity.Trim
            form.PAYERS_state_ = payerState.Trim
            form.PAYERS_country_ = payerZeroZip.Trim
            form.PAYERS_zip_ = payerZip.Trim
            form.PAYERS_phone_ = payerTelephone
            form.RECIPIENTS_TIN_ = tin

            'RECIPIENT'S name
            If String.IsNullOrEmpty(name2.Trim) Then
                ' Without a second name, the joined person name goes into the business name slot.
                ' With one, the person name goes to name1 and the second name to the business
                ' slot.
                form.RECIPIENTS_businessname_ = name.Trim
            Else
                form.RECIPIENTS_name1_ = name.Trim
                form.RECIPIENTS_businessname_ = name2.Trim
            End If

            'RECIPIENT'S address
            If copy = "A" Then
                form.RECIPIENTS_address1_ = recAddress1.Trim
                form.RECIPIENTS_address2_ = recAddress2.Trim
            Else
                If String.IsNullOrEmpty(recAddress2.Trim) Then
                    form.RECIPIENTS_address2_ = recAddress1.Trim
                Else
                    form.RECIPIENTS_address1_ = recAddress1.Trim
                    form.RECIPIENTS_address2_ = recAddress2.Trim
                End If
            End If

            'RECIPIENT'S city, state, ZIP code, and telephone number
            form.RECIPIENTS_city_ = recCity.Trim
            form.RECIPIENTS_state_ = recState.Trim
            ' Copy A prints the country code. Other copies print the country name from
            ' GetCountryName, and for US they leave the country empty.
            If copy = "A" Then
                form.RECIPIENTS_country_ = recZeroZip.Trim
            Else
                If recZeroZip <> "US" Then
                    recZeroZip = BaseIrsFormVm.GetCountryName(recZeroZip)
                    form.RECIPIENTS_country_ = recZeroZip.Trim
                End If
            End If
            form.RECIPIENTS_ZIP_ = recZip.Trim

            form.VOID_ = Void
            form.CORRECTED_ = Corrected

            form.FATCA_filiing_requirement_ = fatca
            form._2nd_TIN_not_ = secondtin
            form.Account_number_ = accountnumber.Trim
            form.CUSIP_number_ = cusipno
            form.Applicable_checkbox_ = checkbox.Trim
            form.Description_property_ = description.Trim
            ' Dates are converted from their text only when present, so an empty date leaves the
            ' form's date unset.
            If Not String.IsNullOrEmpty(dateaquired) Then
                form.Date_acquired_ = CType(dateaquired, Date)
            End If
            If Not String.IsNullOrEmpty(datesold) Then
                form.Date_sold_ = CType(datesold, Date)
            End If


            ' GetNumber is applied only to non-empty text. An empty amount, as from a null totals
            ' sum, leaves that box unset.
            If Not String.IsNullOrEmpty(proceed) Then
                form.Proceeds_ = PrintTaxForms.GetNumber(proceed)
            End If


            If Not String.IsNullOrEmpty(cost) Then
                form.Cost_other_basis_ = PrintTaxForms.GetNumber(cost)
            End If


            If Not String.IsNullOrEmpty(market) Then
                form.Accrued_market_discount_ = PrintTaxForms.GetNumber(market)
            End If

            If Not String.IsNullOrEmpty(wash) Then
                form.Wash_loss_disallowed_ = PrintTaxForms.GetNumber(wash)
            End If

            If Not String.IsNullOrEmpty(FedTax) Then
                form.Federal_tax_withheld_ = PrintTaxForms.GetNumber(FedTax)
            End If

            form.Short_term_gain_or_loss_ = ShortTerm
            form.Long_term_gain_or_loss_ = LongTerm
            form.Ordinary_ = Ordinary
            form.Collectibles_ = Collectibles
            form.QOF_ = qof
            form.noncovered_security_ = noncovered_security_
            form.Gross_proceeds_ = Gross_proceeds_
            form.Net_proceeds_ = Net_proceeds_
            form.loss_not_allowed_1d_ = loss_not_allowed_1d_
            form.basis_reported_toIRS_ = IrsReported

            If Not String.IsNullOrEmpty(closed) Then
                form.Profit_loss_closed_contracts_ = PrintTaxForms.GetNumber(closed)
            End If

            If Not String.IsNullOrEmpty(prior) Then
                form.loss_open_contracts_17_ = PrintTaxForms.GetNumber(prior)
            End If

            If Not String.IsNullOrEmpty(open1) Then
                form.loss_open_contracts_18_ = PrintTaxForms.GetNumber(open1)
            End If

            If Not String.IsNullOrEmpty(agg) Then
                form.Aggregate_profit_loss_contracts_ = PrintTaxForms.GetNumber(agg)
            End If

            If Not String.IsNullOrEmpty(barter) Then
                form.Bartering_ = PrintTaxForms.GetNumber(barter)
            End If

            form.State_name1_ = state1.Trim
            form.State_identification_a_ = idno1.Trim

            If Not String.IsNullOrEmpty(stax1) Then
                form.State_tax_withheld_a_ = PrintTaxForms.GetNumber(stax1)
            End If

            form.State_name2_ = state2.Trim
            form.State_identification_b_ = idno2.Trim

            If Not String.IsNullOrEmpty(stax2) Then
                form.State_tax_withheld_b_ = PrintTaxForms.GetNumber(stax2)
            End If

            ' Forms are added in row order, so the printed order matches the order of rows in the
            ' snapshot.
            field.Add(form)
            MyMsg.FlushMemory()
        Next
        Return field
    End Function

    ''' <summary>
    ''' Writes the instructions for 1099-B to a PDF in the temp folder and opens it. Only copy B
    ''' produces output, and the output argument is not consulted.
    ''' </summary>
    Public Sub Print1099BInstructions(ByRef output As String, ByRef copy As String)
        Dim filename As String
        filename = "f1099BInstruction.PDF"
        ' A single void form is passed to the backer output.
        Dim formsToPrint1 As List(Of Object) = GetInstructions(1)


        ' The fixed "Laser Generated" option always selects vector output, whatever the IsQAPrint
        ' setting.
        Dim printParams = New PrintParameters() With {
            .PrintType = GetPrintType("Laser Generated"),
            .FormKind = GetFormKind()
        }


        Dim pdfFileNameForPrinterInstrOutput As String = PrintTaxForms.FileExistIncrementer(Path.Combine(TempFolderPath, filename))

        ' Any copy other than B does nothing. Exceptions here are not caught inside this method.
        If copy = "B" Then
            Dim instructionsOutput As New Print_5154_1099B_2026_Backer
            'Generates the PDF document to a stream
            Using readStreamInstructions As Stream = instructionsOutput.PrintToPDF(formsToPrint1, printParams)
                'Creates the PDF file in the temp folder
                Using fileStreamInstructions As FileStream = File.Create(Path.Combine(TempFolderPath, pdfFileNameForPrinterInstrOutput))
                    'Copy the PDF document from Stream to file
                    readStreamInstructions.Seek(0, SeekOrigin.Begin)
                    readStreamInstructions.CopyTo(fileStreamInstructions)
                    fileStreamInstructions.Close()
                End Using
            End Using
            WebApiCall.OpenSite(pdfFileNameForPrinterInstrOutput)
        End If
    End Sub

    ''' <summary>
    ''' Returns numberOfForms empty _1099_B objects with VOID_ set. For example, 1 gives a list with
    ''' one void form and 0 gives an empty list.
    ''' </summary>
    Private Function GetInstructions(ByVal numberOfForms As Integer) As List(Of Object)
        Dim field As New List(Of Object)
        For index As Integer = 0 To numberOfForms - 1
            Dim form As New _1099_B
            form.VOID_ = True
            field.Add(form)
        Next

        Return field

    End Function

End Class
