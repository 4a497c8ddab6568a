Imports System.IO
Imports System.Threading
Imports FireFormData
Imports FireFormPDF
Imports FireFormPDF.Forms2026
Imports LanraNix.Utilities
Imports System.ComponentModel
Imports TaxSoftware.Library

''' <summary>
''' Builds IRS 1099-G forms for one filer's recipients and sends them to PDF or to a printer.
''' PopulateRecipientsForPrinting fills two list boxes, one with recipients whose forms are not yet
''' printed and one with those already printed, and the SetPrinted and SetNotPrinted methods flip
''' that flag. For each chosen recipient, Prepare1099G adds decrypted rows to the shared Dt table,
''' and Combined1099G gathers the same rows in Dt2 for a totals form. PrintTotal, PrintLast4Ssn and
''' PrintOnBlankForm then add, mask or insert rows in Dt. Print1099G prints only what those earlier
''' calls left in Dt, then clears it, so each run is one batch.
''' </summary>
Public Class PrintTax1099G
    Inherits BaseVm
    ''' <summary>
    ''' Runs every query and update in this class. Only the MdiHostVm constructor sets it, so the
    ''' query and update methods need an instance built that way.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVm
    Protected CurrFilerVm As FilerVm
    Public Filers As List(Of FilerVm) = New List(Of FilerVm)
    ''' <summary>
    ''' Holds a copy of Dt made by Print1099G. GetTaxData reads its first table, so it must be set
    ''' before GetTaxData runs.
    ''' </summary>
    Private _dataset1 As DataSet
    ''' <summary>
    ''' Holds the result of the latest Combined1099G query until it is merged into Dt2.
    ''' </summary>
    Protected DtWorking As DataTable = New DataTable
    ''' <summary>
    ''' Collects rows across Combined1099G calls so PrintTotal can sum them. PrintTotal clears it in
    ''' its Finally block.
    ''' </summary>
    Protected Dt2 As DataTable = New DataTable
    ''' <summary>
    ''' Holds the latest Prepare1099G query result. Print1099G clears it together with Dt.
    ''' </summary>
    Protected DtListbox As DataTable = New DataTable
    ''' <summary>
    ''' Shared, so rows added through any instance collect in the same table until Print1099G copies
    ''' it and clears it.
    ''' </summary>
    Public Shared Dt As DataTable = New DataTable
    ''' <summary>
    ''' Replaced by each PopulateRecipientsForPrinting call with the IsPrinted = 0 query result,
    ''' after TIN decryption.
    ''' </summary>
    Protected DtNotPrintRecipients As DataTable = New DataTable
    ''' <summary>
    ''' Same as the not-printed table, but for rows with IsPrinted = 1, bound to the bottom list.
    ''' </summary>
    Protected DtPrintedRecipients As DataTable = New DataTable
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set when a "98" id reaches Prepare1099G or Combined1099G, so PrintTotal appends a void
    ''' record. Only Combined1099G clears it, and only for a normal id.
    ''' </summary>
    Private _bVoid As Boolean = False
    ''' <summary>
    ''' Shared flag set when Print1099G fails. The next Print1099G call clears it and discards the
    ''' queued rows instead of printing.
    ''' </summary>
    Public Shared BPrintError As Boolean = False
    Public Sub New(currentMdiHostVm As MdiHostVm)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' These overrides do no work. IsValid reports no errors through an empty dictionary, and the
    ''' others return Nothing.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    Public Overrides Function CancelEdit() As String
        Return Nothing
    End Function

    Public Overrides Function Add() As String
        Return Nothing
    End Function

    Public Overrides Function Delete() As String
        Return Nothing
    End Function

    Public Overrides Function GetData() As String
        Return Nothing
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function GetPayerData(id As Integer) As String
        Return Nothing
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs two queries that differ only in IsPrinted (0 for lstTop, 1 for lstbottom), both limited
    ''' to the filer id, the corrected flag and the e-file flag. It decrypts the TIN at the start of
    ''' each display string and binds each table to its list through a BindingSource. Errors go to a
    ''' message box. The return value is always an empty string.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String,
                                              searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Dim retVal As String = String.Empty
        Try
            Dim sqlNotPrinted As String
            Dim sqlPrinted As String
            Dim extra As String = PrintTaxForms.ExtraSpaces
            Dim sortBy As String = String.Empty
            ' Sort labels map to ORDER BY clauses. Any label not listed here leaves sortBy empty,
            ' so the SQL has no ORDER BY.
            If sorting = "Select Sort Option" Then
                sortBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "TIN" Then
                sortBy = " ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                sortBy = " ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                sortBy = " ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                sortBy = " ORDER BY bus.EntityName2"
            End If

            ' formTable is fixed here, so the empty check never returns early.
            Dim formTable As String = "IrsFormData1099g"
            If formTable = String.Empty Then
                Return Nothing
            End If


            ' The display text is TaxId, " - ", last, first and middle names, two spaces,
            ' EntityName2, the extra spacing, then ClientId. IfNull keeps a missing name part from
            ' turning the whole string NULL, since SQL concatenation with NULL yields NULL. TaxId
            ' is still stored encrypted at this point.
            sqlNotPrinted = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extra & "' || " & formTable & ".ClientId as TaxIdAndEntityName " &
                                     " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id And " & formTable & ".RecipientId = recip.Id " &
                                     " And " & formTable & ".IsPrinted = 0 and recip.FilerId = " & id
            If isCorrected Then
                sqlNotPrinted += " And " & formTable & ".IsCorrected = 1 "
            Else
                sqlNotPrinted += " And " & formTable & ".IsCorrected = 0 "
            End If
            ' An isEfiled value of 2 drops the e-file filter, and any other value is compared
            ' directly with IsEfile. sortBy is appended last in both branches so ORDER BY follows
            ' every WHERE term.
            If isEfiled <> 2 Then
                sqlNotPrinted += " And " & formTable & ".IsEfile = " & isEfiled & " " &
                                sortBy
            Else
                sqlNotPrinted += sortBy
            End If
            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sqlNotPrinted)
            ' The first 24 characters of the display text are taken as the encrypted TaxId and
            ' replaced with the decrypted value. A string shorter than 24 makes Substring throw,
            ' and the catch reports it. Replace("  ", " ") collapses each pair of spaces only
            ' once, so four spaces left by empty name parts become two.
            For i As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1
                Dim inputTaxId As String = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrypttaxId = DataEncryption.Decrypt(inputTaxId)
                DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(i)("TaxIdAndEntityName").ToString.Replace(inputTaxId, decrypttaxId).Replace("  ", " ")
            Next

            ' Both result tables go into one DataSet, so Tables(0) feeds the top list and
            ' Tables(1), added later, feeds the bottom list.
            Dim ds As DataSet = New DataSet()
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bindingSource1 As New BindingSource()
            bindingSource1.DataSource = ds.Tables(0)
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bindingSource1
            ' Clears the automatic first-row selection that binding makes, so no recipient starts
            ' out selected.
            lstTop.SelectedIndex = -1

            ' The placeholder text "Search for Recipient" means no search. searchtop decides
            ' whether the search filters the top list (True) or the bottom list (False). Single
            ' quotes are doubled so a name such as O'Neil does not end the filter literal early.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> False Then
                bindingSource1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bindingSource1.RemoveFilter()
            End If

            ' ORDER BY bus.TaxId sorts the encrypted values, which need not match the order of the
            ' plain TINs. This re-sorts on the decrypted display text, which starts with the TIN.
            ' Name sorts keep the SQL order.
            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSource1.Sort = "TaxIdAndEntityName ASC"
            End If

            sqlPrinted = "Select recip.Id as Id, bus.TaxId || ' - ' || IfNull(bus.PersNameLast, '') || ' ' || IfNull(bus.PersNameFirst, '') || ' ' ||  IfNull(bus.PersNameMiddle, '') || '  ' || IfNull(bus.EntityName2, '') || '" & extra & "' || " & formTable & ".ClientId as TaxIdAndEntityName " &
                                   " From BusinessEntity bus, Recipient recip, " & formTable & " where recip.RecipientEntityId = bus.Id And " &
                                   " " & formTable & ".RecipientId = recip.Id " &
                                   " And " & formTable & ".IsPrinted = 1 and recip.FilerId = " & id
            If isCorrected Then
                sqlPrinted += " And " & formTable & ".IsCorrected = 1 "
            Else
                sqlPrinted += " And " & formTable & ".IsCorrected = 0 "
            End If
            If isEfiled <> 2 Then
                sqlPrinted += " And " & formTable & ".IsEfile = " & isEfiled & " " &
                                        sortBy
            Else
                sqlPrinted += sortBy
            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sqlPrinted)
            For j As Integer = 0 To DtPrintedRecipients.Rows.Count - 1
                Dim inputTaxId As String = DtPrintedRecipients.Rows(j)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrypttaxId = DataEncryption.Decrypt(inputTaxId)
                DtPrintedRecipients.Rows(j)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(j)("TaxIdAndEntityName").ToString.Replace(inputTaxId, decrypttaxId).Replace("  ", " ")
            Next

            ds.Tables.Add(DtPrintedRecipients)
            Dim bindingSource2 As New BindingSource()
            bindingSource2.DataSource = ds.Tables(1)
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bindingSource2
            lstbottom.SelectedIndex = -1

            ' This is the bottom-list twin of the top search. It filters only when the search is
            ' aimed at the printed list.
            If searchtext <> "Search for Recipient" AndAlso searchtop <> True Then
                bindingSource2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                bindingSource2.RemoveFilter()
            End If

            If sorting = "TIN" OrElse sorting = "Select Sort Option" Then
                bindingSource2.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


        Return retVal
    End Function

    ''' <summary>
    ''' Marks one 1099-G row as printed, matched by recipient id and ClientId. CLng throws on a
    ''' non-numeric id, and that message is returned. An empty string means success.
    ''' </summary>
    Public Function SetPrinted1099G(ByRef id As String, ByRef trans As String) As String
        Try
            Dim updateCriteria As String = "UPDATE IrsFormData1099g SET IsPrinted = 1 "
            updateCriteria += "WHERE RecipientId = " & CLng(id).ToString() & " And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(updateCriteria)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Reverses SetPrinted1099G for the same recipient and ClientId pair, with the same error and
    ''' return rules.
    ''' </summary>
    Public Function SetNotPrinted1099G(ByRef id As String, ByRef trans As String) As String
        Try
            Dim updateCriteria As String = "UPDATE IrsFormData1099g SET IsPrinted = 0 "
            updateCriteria += "WHERE RecipientId = " & CLng(id).ToString() & " And ClientId = '" & Replace(trans, "'", "''") & "'"
            _currMdiHostVm.UpdateDetails(updateCriteria)
        Catch ex As Exception
            Return ex.Message
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Ids "98" and "99" are markers, not client ids, so no query runs for them. "98" sets the void
    ''' flag and "99" is left to PrintTotal. Each fetched row gets its recipient SSN and payer
    ''' FEDERALID decrypted before being appended to the shared Dt, so repeated calls build one
    ''' batch.
    ''' </summary>
    Public Sub Prepare1099G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim searchCriteria As String
                Dim recZip As String
                Dim recState As String
                searchCriteria = "select * from viewForm1099gPerRecipientPerFiler "
                searchCriteria += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtListbox = _currMdiHostVm.GetDetails(searchCriteria)

                For i = 0 To DtListbox.Rows.Count - 1
                    DtListbox.Rows(i)("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(i)("R_SSN").ToString()) 'decrypt the SSN
                    DtListbox.Rows(i)("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(i)("FEDERALID").ToString())
                    recZip = DtListbox.Rows(i)("RecZip").ToString()
                    ' RecZip starts with a country prefix. For example, "CA, K1A 0B1" gives "CA"
                    ' from its first two characters, and then RecState is normalised through
                    ' ValidCanadaProvince. Blank zips skip this check.
                    If Not String.IsNullOrEmpty(recZip.Trim()) Then
                        recZip = StringUtil.GetLeft(recZip, 2)
                        If (recZip = "CA") Then
                            recState = DtListbox.Rows(i)("RecState").ToString()
                            DtListbox.Rows(i)("RecState") = BaseIrsFormVm.ValidCanadaProvince(recState)
                        End If
                    End If
                Next
                ' Merge appends this recipient's rows to the shared Dt. DtListbox itself is
                ' overwritten on the next call.
                Dt.Merge(DtListbox)
            End If
            ' Prepare1099G never clears _bVoid, so a "98" stays in effect until Combined1099G sees
            ' a normal id.
            If transId = "98" Then
                _bVoid = True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks R_SSN in every Dt row. An 11-character value such as 123-45-6789 becomes
    ''' "***-**-6789", and a 10-character value such as 12-3456789 becomes "**-***6789". Values that
    ''' start with zeros, or have any other length, pass through unchanged. Errors are ignored. The
    ''' masking only reaches the output if it runs before Print1099G copies and clears Dt.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim SsNumber As String
            Dim lastfourssn As String = String.Empty

            For i = 0 To Dt.Rows.Count - 1
                SsNumber = Dt.Rows(i)("R_SSN").ToString
                If Len(SsNumber) = 11 AndAlso SsNumber.Substring(0, 3) <> "000" Then
                    lastfourssn = "***-**-" & StringUtil.GetRight(SsNumber, 4)
                ElseIf Len(SsNumber) = 10 AndAlso SsNumber.Substring(0, 2) <> "00" Then
                    lastfourssn = "**-***" & StringUtil.GetRight(SsNumber, 4)
                Else
                    lastfourssn = SsNumber
                End If
                Dt.Rows(i)("R_SSN") = lastfourssn
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Runs the same view query as Prepare1099G but without decryption, because PrintTotal reads
    ''' only the payer name and the amount columns from Dt2. A normal id clears the void flag, and
    ''' "98" sets it.
    ''' </summary>
    Public Sub Combined1099G(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" AndAlso transId <> "99" Then
                Dim searchCriteria As String = "select * from viewForm1099gPerRecipientPerFiler "
                searchCriteria += "Where CompFedId = " & payerId & " AND PERSID = " & payeeId & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

                DtWorking = _currMdiHostVm.GetDetails(searchCriteria)
                Dt2.Merge(DtWorking)
                _bVoid = False
            Else
                If transId = "98" Then
                    _bVoid = True
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends a blank row with VOID checked. The four boolean columns are always filled because
    ''' GetTaxData runs CBool on their text, and a DBNull reads as "", which CBool cannot convert.
    ''' </summary>
    Private Sub CreateVoidRecord1099G()
        Try
            Dim row As DataRow

            row = Dt.NewRow

            row("ACCT_NO") = ""
            row("R_SSN") = ""
            row("R_FNAME") = ""
            row("R_LNAME") = ""
            row("R_NAME2") = ""
            row("ID_CLIENT") = ""
            row("IsVoid") = True
            row("IsCorrected") = False
            row("TIN_2") = False
            row("IsTradeIncome") = False

            Dt.Rows.Add(row)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the pending void record first, whatever transid is. The summary row is built only when
    ''' transid is "99" and Dt2 has rows. It sums each amount column of a Dt2 copy into one row
    ''' appended to Dt, so it prints after the individual forms.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid Then
            CreateVoidRecord1099G()
        End If
        If Dt2.Rows.Count = 0 OrElse transid <> "99" Then ' 99: print total withholdings
            Return
        End If
        Dim dtTwo As DataTable = Dt2.Copy()
        Try
            Dim row As DataRow
            Dim payerName = dtTwo.Rows(0)("P_NAME").ToString() & " " & dtTwo.Rows(0)("P_NAME2").ToString()
            Dim numberOfForms = dtTwo.Rows.Count.ToString()
            ' Compute returns DBNull when every value in a column is null, and its ToString is "",
            ' so the checks below leave that column empty. For example, Unemployment values 100
            ' and 250 produce 350.
            Dim unemploymentCompensation As String = dtTwo.Compute("SUM(Unemployment)", "").ToString()
            Dim stateLocalTaxRefunds As String = dtTwo.Compute("SUM(StateRefunds)", "").ToString()
            Dim federalTaxWithheld As String = dtTwo.Compute("SUM(FederalTax)", "").ToString()
            Dim rTAAPayments As String = dtTwo.Compute("SUM(RTAA)", "").ToString()
            Dim taxableGrants As String = dtTwo.Compute("SUM(Grants)", "").ToString()
            Dim agriculturePayments As String = dtTwo.Compute("SUM(Agriculture)", "").ToString()
            Dim marketGains As String = dtTwo.Compute("SUM(MarketGain)", "").ToString()
            Dim stateTaxWithheld1 As String = dtTwo.Compute("SUM(StateTaxWithheld1)", "").ToString()
            Dim stateTaxWithheld2 As String = dtTwo.Compute("SUM(StateTaxWithheld2)", "").ToString()
            row = Dt.NewRow

            row("P_NAME") = payerName.Trim()
            row("P_NAME2") = String.Empty
            ' The address line carries the recipient count. With three rows in Dt2, it reads the
            ' NumberOfRecipients label followed by " 3".
            row("P_ADDRLN1") = PrintTaxForms.NumberOfRecipients & " " & numberOfForms
            If (unemploymentCompensation <> "") Then
                row("Unemployment") = unemploymentCompensation
            End If
            If (stateLocalTaxRefunds <> "") Then
                row("StateRefunds") = stateLocalTaxRefunds
            End If
            If (federalTaxWithheld <> "") Then
                row("FederalTax") = federalTaxWithheld
            End If
            If (rTAAPayments <> "") Then
                row("RTAA") = rTAAPayments
            End If
            If (taxableGrants <> "") Then
                row("Grants") = taxableGrants
            End If
            If (agriculturePayments <> "") Then
                row("Agriculture") = agriculturePayments
            End If
            If (marketGains <> "") Then
                row("MarketGain") = marketGains
            End If
            If (stateTaxWithheld1 <> "") Then
                row("StateTaxWithheld1") = stateTaxWithheld1
            End If
            If (stateTaxWithheld2 <> "") Then
                row("StateTaxWithheld2") = stateTaxWithheld2
            End If
            ' The flags are set so GetTaxData's CBool conversions succeed. IsVoid True checks the
            ' VOID box on the totals form.
            row("IsVoid") = True
            row("IsCorrected") = False
            row("IsTradeIncome") = False
            row("TIN_2") = False
            Dt.Rows.Add(row)

        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Dt2.Clear()
            dtTwo.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one or two placeholder rows at the top of Dt, with VOID checked or unchecked, so the
    ''' real forms print after them. It also sets PrintIndex, which Print1099G uses to pick which
    ''' default year fields it adds. One inserted row goes with 12, and two rows go with 2. An
    ''' unmatched addPrint leaves Dt and PrintIndex unchanged, and errors are ignored.
    ''' </summary>
    Public Sub PrintOnBlankForm(ByRef addPrint As String)
        Try
            If addPrint = PrintTaxForms.ThreeUpVoidPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpVoidPrintPrint Then
                Dim voidRow As DataRow = Dt.NewRow
                voidRow("IsVoid") = True
                voidRow("IsCorrected") = False
                voidRow("IsTradeIncome") = False
                voidRow("TIN_2") = False
                Dt.Rows.InsertAt(voidRow, 0)
                PrintTaxForms.PrintIndex = 12
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepPrintBlank OrElse addPrint = PrintTaxForms.ThreeUpKeepPrintPrint Then
                Dim keepRow As DataRow = Dt.NewRow
                keepRow("IsVoid") = False
                keepRow("IsCorrected") = False
                keepRow("IsTradeIncome") = False
                keepRow("TIN_2") = False
                Dt.Rows.InsertAt(keepRow, 0)
                PrintTaxForms.PrintIndex = 12
            ElseIf addPrint = PrintTaxForms.ThreeUpVoidVoidPrint Then
                Dim firstVoidRow As DataRow = Dt.NewRow
                firstVoidRow("IsVoid") = True
                firstVoidRow("IsCorrected") = False
                firstVoidRow("IsTradeIncome") = False
                firstVoidRow("TIN_2") = False
                Dt.Rows.InsertAt(firstVoidRow, 0)
                Dim secondVoidRow As DataRow = Dt.NewRow
                secondVoidRow("IsVoid") = True
                secondVoidRow("IsCorrected") = False
                secondVoidRow("IsTradeIncome") = False
                secondVoidRow("TIN_2") = False
                Dt.Rows.InsertAt(secondVoidRow, 1)
                PrintTaxForms.PrintIndex = 2
            ElseIf addPrint = PrintTaxForms.ThreeUpKeepKeepPrint Then
                Dim firstKeepRow As DataRow = Dt.NewRow
                firstKeepRow("IsVoid") = False
                firstKeepRow("IsCorrected") = False
                firstKeepRow("IsTradeIncome") = False
                firstKeepRow("TIN_2") = False
                Dt.Rows.InsertAt(firstKeepRow, 0)
                Dim secondKeepRow As DataRow = Dt.NewRow
                secondKeepRow("IsVoid") = False
                secondKeepRow("IsCorrected") = False
                secondKeepRow("IsTradeIncome") = False
                secondKeepRow("TIN_2") = False
                Dt.Rows.InsertAt(secondKeepRow, 1)
                PrintTaxForms.PrintIndex = 2
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Prints the batch that earlier calls left in Dt. It copies Dt into _dataset1, clears Dt and
    ''' DtListbox, turns the copy into form objects, and then renders a PDF for "View" or prints
    ''' directly. Any failure sets BPrintError and clears the queued rows.
    ''' </summary>
    Public Sub Print1099G(ByRef output As String, ByRef copy As String, ByRef topmargin As String, ByRef leftright As String, ByRef printOption As String, ByRef year As Integer)
        year = 4
        Dim fileName As String
        Dim newFileName As String
        Dim copyAForm As New Print_5156_1099G_2026_OUTPUT()
        Dim copyBForm As New Print_5157_1099G_2026_OUTPUT()
        Dim copy1And2Form As New Print_5158_1099G_2026_Copy2_1_Output()
        ' A failed previous run uses up this call. The flag is reset and the queued rows are
        ' dropped, with nothing printed.
        If BPrintError Then
            BPrintError = False
            DtListbox.Clear()
            Dt.Clear()
            Return
        End If
        Try
            _dataset1 = New DataSet()
            _dataset1.Tables.Clear()
            ' The copy is taken before Dt is cleared below. GetTaxData reads only this copy, so
            ' clearing the shared table does not affect the current job.
            Dim dtCopy As DataTable = Dt.Copy()
            _dataset1.Tables.Add(dtCopy)
            ' CInt throws on non-numeric margin text. The outer catch then shows the error and
            ' clears the batch.
            Dim leftRightOffset As Integer = CInt(leftright)
            Dim topOffset As Integer = CInt(topmargin)
            DtListbox.Clear()
            Dt.Clear()
            MyMsg.FlushMemory()
            Dim taxData As List(Of Object) = GetTaxData(_dataset1.Tables(0).Rows.Count, copy)
            Dim printParams As New PrintParameters() With {.PrintType = GetPrintType(printOption), .FormKind = GetFormKind(), .PrePrintedOffset = New Point(leftRightOffset, topOffset), .PrePrintedSizeOffset = New Point(0, 0)}
            ' PrintIndex 0 adds the year value to three default fields, 12 adds it to the last
            ' two, and 2 adds it to the last one only. This method does not reset PrintIndex.
            If PrintTaxForms.PrintIndex = 0 Then
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower0(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            ElseIf PrintTaxForms.PrintIndex = 12 Then
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower1(), .Value = PrintTaxForms.GetYearFormat(year)})
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            ElseIf PrintTaxForms.PrintIndex = 2 Then
                printParams.DefaultData.Add(New FieldDataInt() With {.Name = PrintTaxForms.GetPrintIndexLower2(), .Value = PrintTaxForms.GetYearFormat(year)})
            End If
            If output = "View" Then
                If copy = "A" Then
                    Try
                        fileName = "1099G_Copy_A.PDF"
                        ' FileExistIncrementer picks an unused name. Path.Combine returns its
                        ' second argument unchanged when that argument is rooted, so the later
                        ' combine works whether a bare name or a full path comes back.
                        newFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using pdfStream As Stream = copyAForm.PrintToPDF(taxData, printParams)
                            Using outputFile As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, newFileName))
                                Thread.Sleep(500)
                                ' CopyTo copies from the current position, so the stream is
                                ' rewound first in case the renderer left it at the end.
                                pdfStream.Seek(0, SeekOrigin.Begin)
                                pdfStream.CopyTo(outputFile)
                                outputFile.Close()
                            End Using
                        End Using
                        ' Opens the finished PDF. Errors in this copy's block are shown here and
                        ' do not set BPrintError.
                        WebApiCall.OpenSite(newFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "B" Then
                    Try
                        fileName = "1099G_Copy_B.PDF"
                        newFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using pdfStream As Stream = copyBForm.PrintToPDF(taxData, printParams)
                            Using outputFile As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, newFileName))
                                Thread.Sleep(500)
                                pdfStream.Seek(0, SeekOrigin.Begin)
                                pdfStream.CopyTo(outputFile)
                                outputFile.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(newFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                ' Copies 1 and 2 use the same renderer with the same data, so the two PDFs differ
                ' only by file name.
                If copy = "1" Then
                    Try
                        fileName = "1099G_Copy_1.PDF"
                        newFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using pdfStream As Stream = copy1And2Form.PrintToPDF(taxData, printParams)
                            Using outputFile As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, newFileName))
                                Thread.Sleep(500)
                                pdfStream.Seek(0, SeekOrigin.Begin)
                                pdfStream.CopyTo(outputFile)
                                outputFile.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(newFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
                If copy = "2" Then
                    Try
                        fileName = "1099G_Copy_2.PDF"
                        newFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
                        Using pdfStream As Stream = copy1And2Form.PrintToPDF(taxData, printParams)
                            Using outputFile As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, newFileName))
                                Thread.Sleep(500)
                                pdfStream.Seek(0, SeekOrigin.Begin)
                                pdfStream.CopyTo(outputFile)
                                outputFile.Close()
                            End Using
                        End Using
                        WebApiCall.OpenSite(newFileName)
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Viewing")
                    End Try
                End If
            Else
                ' Direct printing sends the same form data and parameters to the chosen copy's
                ' Print method. Copies 1 and 2 share one renderer.
                If copy = "A" Then
                    copyAForm.Print(taxData, printParams)
                End If
                If copy = "B" Then
                    copyBForm.Print(taxData, printParams)
                End If
                If copy = "1" OrElse copy = "2" Then
                    copy1And2Form.Print(taxData, printParams)
                End If
            End If
            MyMsg.FlushMemory()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Tax Form Printing")
            BPrintError = True
            DtListbox.Clear()
            Dt.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Returns LaserGenerated when the option reads "Laser Generated" or when IsQAPrint is true.
    ''' Otherwise it returns PrePrinted, the mode where the margin offsets in PrePrintedOffset
    ''' apply.
    ''' </summary>
    Private Shared Function GetPrintType(ByRef printOption As String) As PrintParameters.PrintTypeEnum
        Dim printType As PrintParameters.PrintTypeEnum
        If printOption = "Laser Generated" Then
            printType = PrintParameters.PrintTypeEnum.LaserGenerated
        Else
            If PrintTaxForms.IsQAPrint() Then
                printType = PrintParameters.PrintTypeEnum.LaserGenerated
            Else
                printType = PrintParameters.PrintTypeEnum.PrePrinted
            End If
        End If
        Return printType
    End Function

    Private Shared Function GetFormKind() As PrintParameters.FormKindEnum
        Return PrintParameters.FormKindEnum.Standard
    End Function

    ''' <summary>
    ''' Builds one 1099-G object for each of the first numberOfForms rows of _dataset1, so
    ''' numberOfForms must not exceed its row count. Copy A and the other copies lay out names and
    ''' addresses differently.
    ''' </summary>
    Private Function GetTaxData(numberOfForms As Integer, Optional copy As String = "") As List(Of Object)
        Dim taxData As New List(Of Object)
        Dim payerTin As String
        Dim payerName As String
        Dim payerName2 As String
        Dim payerAddress1 As String
        Dim payerAddress2 As String
        Dim payerCity As String
        Dim payerState As String
        Dim payerZip As String
        Dim payerCountry As String
        Dim payerPhone As String
        Dim recipientTin As String
        Dim firstName As String
        Dim middleName As String
        Dim lastName As String
        Dim suffix As String
        Dim recipientName As String
        Dim recipientName2 As String
        Dim recAddress1 As String
        Dim recAddress2 As String
        Dim recCity As String
        Dim recState As String
        Dim recZip As String
        Dim recCountry As String
        Dim isVoid As Boolean
        Dim isCorrected As Boolean
        Dim isTradeIncome As Boolean
        Dim secondTinNotice As Boolean
        Dim accountNumber As String
        Dim box2TaxYear As String
        Dim unemployment As String
        Dim stateRefunds As String
        Dim federalTax As String
        Dim rtaa As String
        Dim grants As String
        Dim agriculture As String
        Dim marketGain As String
        Dim familyLeave As String
        Dim state1 As String
        Dim stateIdNo1 As String
        Dim state2 As String
        Dim stateIdNo2 As String
        Dim stateTaxWithheld1 As String
        Dim stateTaxWithheld2 As String
        For i As Integer = 0 To numberOfForms - 1
            Dim form1099G As New FireFormData.Forms2026._1099_G()
            payerTin = _dataset1.Tables(0).Rows(i)("FEDERALID").ToString()
            payerName = _dataset1.Tables(0).Rows(i)("P_NAME").ToString()
            payerName2 = _dataset1.Tables(0).Rows(i)("P_NAME2").ToString()
            payerAddress1 = _dataset1.Tables(0).Rows(i)("P_ADDRLN1").ToString()
            payerAddress2 = _dataset1.Tables(0).Rows(i)("P_ADDRLN2").ToString()
            payerCity = _dataset1.Tables(0).Rows(i)("FilerCity").ToString()
            payerState = _dataset1.Tables(0).Rows(i)("FilerState").ToString()
            payerZip = _dataset1.Tables(0).Rows(i)("FilerZip").ToString()
            ' Zip fields hold a country prefix. For example, "US, 12345" gives "US, " from GetLeft
            ' 4, "US" after ", " is removed, and "12345" after Remove(0, 4). A zip shorter than
            ' four characters makes Remove throw, which ends the print run.
            If Not String.IsNullOrEmpty(payerZip) Then
                payerCountry = StringUtil.GetLeft(payerZip, 4)
                payerCountry = Replace(payerCountry, ", ", "")
                payerZip = payerZip.Remove(0, 4)
            Else
                payerCountry = " "
            End If
            payerPhone = _dataset1.Tables(0).Rows(i)("Phone").ToString()
            recipientTin = _dataset1.Tables(0).Rows(i)("R_SSN").ToString()
            firstName = _dataset1.Tables(0).Rows(i)("R_FNAME").ToString()
            middleName = _dataset1.Tables(0).Rows(i)("R_MNAME").ToString()
            lastName = _dataset1.Tables(0).Rows(i)("R_LNAME").ToString()
            suffix = _dataset1.Tables(0).Rows(i)("R_SUFFIX").ToString()
            ' Empty name parts leave inner double spaces. The Trim calls below remove only leading
            ' and trailing ones.
            recipientName = firstName & " " & middleName & " " & lastName & " " & suffix
            recipientName2 = _dataset1.Tables(0).Rows(i)("R_NAME2").ToString()
            recAddress1 = _dataset1.Tables(0).Rows(i)("RecAddress1").ToString()
            recAddress2 = _dataset1.Tables(0).Rows(i)("RecAddress2").ToString()
            recCity = _dataset1.Tables(0).Rows(i)("RecCity").ToString()
            recState = _dataset1.Tables(0).Rows(i)("RecState").ToString()
            recZip = _dataset1.Tables(0).Rows(i)("RecZip").ToString()
            If Not String.IsNullOrEmpty(recZip) Then
                ' Unlike the payer's country, the recipient's code is also passed through
                ' ValidCountryCode.
                recCountry = StringUtil.GetLeft(recZip, 4)
                recCountry = Replace(recCountry, ", ", "")
                recCountry = BaseIrsFormVm.ValidCountryCode(recCountry)
                recZip = recZip.Remove(0, 4)
            Else
                recCountry = " "
            End If
            ' CBool needs "True" or "False" text. Placeholder rows set these columns, and rows
            ' from the view must carry non-null values in them.
            isVoid = CBool(_dataset1.Tables(0).Rows(i)("IsVoid").ToString())
            isCorrected = CBool(_dataset1.Tables(0).Rows(i)("IsCorrected").ToString())
            isTradeIncome = CBool(_dataset1.Tables(0).Rows(i)("IsTradeIncome").ToString())
            accountNumber = _dataset1.Tables(0).Rows(i)("ACCT_NO").ToString()
            secondTinNotice = CBool(_dataset1.Tables(0).Rows(i)("TIN_2").ToString())
            unemployment = _dataset1.Tables(0).Rows(i)("Unemployment").ToString()
            stateRefunds = _dataset1.Tables(0).Rows(i)("StateRefunds").ToString()
            box2TaxYear = _dataset1.Tables(0).Rows(i)("Box2TaxYear").ToString()
            federalTax = _dataset1.Tables(0).Rows(i)("FederalTax").ToString()
            rtaa = _dataset1.Tables(0).Rows(i)("RTAA").ToString()
            grants = _dataset1.Tables(0).Rows(i)("Grants").ToString()
            agriculture = _dataset1.Tables(0).Rows(i)("Agriculture").ToString()
            marketGain = _dataset1.Tables(0).Rows(i)("MarketGain").ToString()
            familyLeave = _dataset1.Tables(0).Rows(i)("FamilyLeave").ToString()
            state1 = _dataset1.Tables(0).Rows(i)("state1").ToString()
            stateIdNo1 = _dataset1.Tables(0).Rows(i)("StateIDNo1").ToString()
            state2 = _dataset1.Tables(0).Rows(i)("state2").ToString()
            stateIdNo2 = _dataset1.Tables(0).Rows(i)("StateIDNo2").ToString()
            stateTaxWithheld1 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld1").ToString()
            stateTaxWithheld2 = _dataset1.Tables(0).Rows(i)("StateTaxWithheld2").ToString()
            If Not String.IsNullOrEmpty(payerTin) Then
                form1099G.PAYERS_TIN_ = payerTin
            End If
            form1099G.PAYERS_Name1_ = (payerName.Trim() & " " & payerName2.Trim()).Trim()
            ' On copies other than A, a single payer address line goes in the second address slot
            ' and the first is left empty. Copy A fills both slots as stored.
            If copy <> "A" Then
                If String.IsNullOrEmpty(payerAddress2) Then
                    form1099G.PAYERS_address2_ = payerAddress1.Trim()
                Else
                    form1099G.PAYERS_address1_ = payerAddress1.Trim()
                    form1099G.PAYERS_address2_ = payerAddress2.Trim()
                End If
            Else
                form1099G.PAYERS_address1_ = payerAddress1.Trim()
                form1099G.PAYERS_address2_ = payerAddress2.Trim()
            End If
            If Not String.IsNullOrEmpty(payerCity) Then
                form1099G.PAYERS_city_ = payerCity.Trim()
            End If
            If Not String.IsNullOrEmpty(payerState) Then
                form1099G.PAYERS_state_ = payerState.Trim()
            End If
            If Not String.IsNullOrEmpty(payerCountry) Then
                form1099G.PAYERS_country_code_ = payerCountry.Trim()
            End If
            If Not String.IsNullOrEmpty(payerZip) Then
                form1099G.PAYERS_postal_code_ = payerZip.Trim()
            End If
            If Not String.IsNullOrEmpty(payerPhone) Then
                form1099G.PAYERS_telephone_no_ = payerPhone
            End If
            If Not String.IsNullOrEmpty(recipientTin) Then
                form1099G.RECIPIENTS_TIN_ = recipientTin
            End If
            ' On Copy A, an 11-character TIN (a formatted SSN) prints the personal name. Any other
            ' length prints the second name.
            If copy = "A" Then
                If recipientTin.Length = 11 Then
                    form1099G.RECIPIENTS_name_1_ = recipientName.Trim()
                Else
                    form1099G.RECIPIENTS_name_1_ = recipientName2.Trim()
                End If
                form1099G.RECIPIENTS_address_1_ = recAddress1.Trim()
                If Not String.IsNullOrEmpty(recAddress2.Trim()) Then
                    form1099G.RECIPIENTS_address_2_ = recAddress2.Trim()
                End If
            Else
                ' On other copies, the personal name fills the business-name slot when there is no
                ' second name. Otherwise the two names take separate slots. The address follows
                ' the same rule as the payer's.
                If String.IsNullOrEmpty(recipientName2) Then
                    form1099G.RECIPIENTS_businessname_ = recipientName.Trim()
                Else
                    form1099G.RECIPIENTS_name_1_ = recipientName.Trim()
                    form1099G.RECIPIENTS_businessname_ = recipientName2.Trim()
                End If
                If String.IsNullOrEmpty(recAddress2.Trim()) Then
                    form1099G.RECIPIENTS_address_2_ = recAddress1.Trim()
                Else
                    form1099G.RECIPIENTS_address_1_ = recAddress1.Trim()
                    form1099G.RECIPIENTS_address_2_ = recAddress2.Trim()
                End If
            End If
            If Not String.IsNullOrEmpty(recCity) Then
                form1099G.RECIPIENTS_city_ = recCity.Trim()
            End If
            If Not String.IsNullOrEmpty(recState) Then
                form1099G.RECIPIENTS_state_ = recState.Trim()
            End If
            If Not String.IsNullOrEmpty(recCountry) Then
                form1099G.RECIPIENTS_country_ = recCountry.Trim()
            End If
            If Not String.IsNullOrEmpty(recZip) Then
                form1099G.RECIPIENTS_postal_code_ = recZip.Trim()
            End If
            form1099G.VOID_ = isVoid
            form1099G.CORRECTED_ = isCorrected
            form1099G.trade_business_income_ = isTradeIncome
            If Not String.IsNullOrEmpty(accountNumber) Then
                form1099G.Account_number_ = accountNumber.Trim()
            End If
            form1099G._2nd_TIN_not_ = secondTinNotice
            If Not String.IsNullOrEmpty(unemployment) Then
                form1099G.Unemployment_compensation_ = PrintTaxForms.GetNumber(unemployment)
            End If
            If Not String.IsNullOrEmpty(stateRefunds) Then
                form1099G.StateLocal_Tax_RefundsCredits_ = PrintTaxForms.GetNumber(stateRefunds)
            End If
            If Not String.IsNullOrEmpty(box2TaxYear) Then
                ' Box2TaxYear is converted with CInt, so non-numeric text throws and ends the
                ' print run.
                form1099G.Box2_amount_taxyear_ = CInt(box2TaxYear)
            End If
            If Not String.IsNullOrEmpty(federalTax) Then
                form1099G.Federal_tax_withheld_ = PrintTaxForms.GetNumber(federalTax)
            End If
            If Not String.IsNullOrEmpty(rtaa) Then
                form1099G.RTAA_payments_ = PrintTaxForms.GetNumber(rtaa)
            End If
            If Not String.IsNullOrEmpty(grants) Then
                form1099G.Taxable_grants_ = PrintTaxForms.GetNumber(grants)
            End If
            If Not String.IsNullOrEmpty(agriculture) Then
                form1099G.Agriculture_payments_ = PrintTaxForms.GetNumber(agriculture)
            End If
            If Not String.IsNullOrEmpty(marketGain) Then
                form1099G.Market_gain_ = PrintTaxForms.GetNumber(marketGain)
            End If
            If Not String.IsNullOrEmpty(familyLeave) Then
                form1099G.Family_leave_benefits_ = PrintTaxForms.GetNumber(familyLeave)
            End If
            ' State names and ids are always assigned, even when empty. Only the withheld amounts
            ' are checked first.
            form1099G.State_a1_ = state1.Trim()
            form1099G.State_identification_a_ = stateIdNo1.Trim()
            If Not String.IsNullOrEmpty(stateTaxWithheld1) Then
                form1099G.State_tax_withheld_a_ = PrintTaxForms.GetNumber(stateTaxWithheld1)
            End If
            form1099G.State_b1_ = state2.Trim()
            form1099G.State_identification_b_ = stateIdNo2.Trim()
            If Not String.IsNullOrEmpty(stateTaxWithheld2) Then
                form1099G.State_tax_withheld_b_ = PrintTaxForms.GetNumber(stateTaxWithheld2)
            End If
            taxData.Add(form1099G)
            MyMsg.FlushMemory()
        Next
        Return taxData
    End Function

    ''' <summary>
    ''' Writes a PDF of the instruction pages and opens it, but only for copy B. Other copies
    ''' produce nothing, even though a file name is reserved first. It always uses the
    ''' laser-generated print type.
    ''' </summary>
    Public Sub Print1099GInstructions(ByRef output As String, ByRef copy As String)
        Dim fileName As String = "f1099GInstruction.PDF"
        Dim instructions As List(Of Object) = GetInstructions(1)
        Dim printParams As New PrintParameters() With {.PrintType = GetPrintType("Laser Generated"), .FormKind = GetFormKind()}
        Dim newFileName As String
        newFileName = PrintTaxForms.FileExistIncrementer(Path.Combine(BaseVm.TempFolderPath, fileName))
        If copy = "B" Then
            Using pdfStream As Stream = New Print_5157_1099G_2026_Backer().PrintToPDF(instructions, printParams)
                Using outputFile As FileStream = File.Create(Path.Combine(BaseVm.TempFolderPath, newFileName))
                    pdfStream.Seek(0, SeekOrigin.Begin)
                    pdfStream.CopyTo(outputFile)
                    outputFile.Close()
                End Using
            End Using
            WebApiCall.OpenSite(newFileName)
        End If
    End Sub

    ''' <summary>
    ''' Creates numberOfForms empty 1099-G objects with VOID checked, which serve as the data for
    ''' the instruction pages.
    ''' </summary>
    Private Function GetInstructions(numberOfForms As Integer) As List(Of Object)
        Dim instructions As New List(Of Object)
        For i As Integer = 0 To numberOfForms - 1
            Dim form1099G As New FireFormData.Forms2026._1099_G()
            form1099G.VOID_ = True
            instructions.Add(form1099G)
        Next
        Return instructions
    End Function
End Class
