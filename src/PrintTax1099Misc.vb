' Loads a filer's 1099-MISC recipients into two list boxes split by printed state, switches a
' recipient's printed flag, and builds and prints form rows through Crystal Reports. Form rows
' collect in the shared PrintRows table. Prepare1099Misc adds decrypted rows per recipient,
' Combined1099Misc gathers rows into CombinedTable, PrintTotal appends one summary row from
' CombinedTable, and PrintOnSecondForm puts a blank void row first. One of the two print methods
' then binds PrintRows to the report, prints it and clears it, so the next batch starts empty.
' Every database call goes through the MdiHostVM given to the first constructor.
Imports System.Windows.Forms
Imports LanraNix.Utilities

Public Class PrintTax1099Misc
    Inherits _BaseVM
    ''' <summary>
    ''' Host that runs every query and update in this class. It is set only by the MdiHostVM
    ''' constructor, so the other constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    Public Filers As New List(Of FilerVm)()
    ''' <summary>
    ''' Shared by all instances, so rows added through one instance are printed by any other. Its
    ''' column layout comes from the first merge of view rows.
    ''' </summary>
    Public Shared PrintRows As New DataTable
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable
    Protected CombinedTable As New DataTable
    Protected DtListbox As New DataTable
    Protected DtNotPrintRecipients As New DataTable
    Protected DtPrintedRecipients As New DataTable
    Public StrWhere As String = "0"

    ''' <summary>
    ''' Use this constructor before calling any method that queries or updates data, because only it
    ''' sets the host.
    ''' </summary>
    Sub New(currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Sub New()
        MyBase.New
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)

        ' An empty dictionary means there are no validation errors.
        Return New Dictionary(Of String, String)()
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or a message when there are no filers. Each found Id
    ''' becomes a FilerVm bound to the current host.
    ''' </summary>
    Public Function GetFilers() As String
        Dim q = From f In _Context.Filers
                Select f.Id
        ' Clearing first keeps repeated calls from adding the same filers twice.
        Filers.Clear()
        If Not q.Any() Then
            Return "There are no filers/payers"
        End If
        For Each i As Integer In q
            Filers.Add(New FilerVm(_currMdiHostVm, i))
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills lstTop with this filer's unprinted recipients (IsPrinted = 0) and lstbottom with
    ''' printed ones (IsPrinted = 1). Each row shows the decrypted TaxId, the names and then the
    ''' ClientId. Filters and sorting are done client-side on that display text. The return value
    ''' carries no result, and errors are shown in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, ByVal searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try
            Dim sql As String
            Dim strFrom As String = String.Empty
            Dim orders As String = String.Empty
            Dim lineAdd As String = New String(" "c, 100)


            ' Any sort text not listed leaves orders empty, so the query has no ORDER BY.
            If sorting = "Select Sort Option" Then orders = "ORDER BY bus.TaxId"
            If sorting = "TIN" Then orders = "ORDER BY bus.TaxId"
            If sorting = "First Name" Then orders = "ORDER BY bus.PersNameFirst"
            If sorting = "Last Name" Then orders = "ORDER BY bus.PersNameLast"
            If sorting = "Company Name" Then orders = "ORDER BY bus.EntityName2"

            strFrom = "IrsFormData1099Misc"

            'Unprinted recipients
            If strFrom = String.Empty Then Return Nothing

            ' IFNULL keeps one missing name part from making the whole concatenated string NULL.
            ' The 100-space padding separates the visible name text from the trailing ClientId.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & lineAdd & "' || " & strFrom & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, " &
                  "Recipient recip, " & strFrom & " where recip.RecipientEntityId = bus.Id And " & strFrom & ".RecipientId = recip.Id  And " & strFrom & ".IsPrinted = 0 and recip.FilerId = " & id
            If isCorrected Then
                sql = sql & " And " & strFrom & ".IsCorrected = 1 "
            End If

            ' An isEfiled value of 2 means no IsEfile filter. Any other value is compared
            ' directly, e.g. 1 adds "IsEfile = 1".
            If isEfiled <> 2 Then
                sql = sql & " And " & strFrom & ".IsEfile = " & isEfiled & " " & orders
            Else
                sql = sql & " " & orders
            End If


            DtNotPrintRecipients = _currMdiHostVm.GetDetails(sql)
            'This is for the encrypted field
            For c As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1

                ' Takes the first 24 characters of the display text as the encrypted TaxId. It
                ' decrypts them and replaces that prefix in place, so the list shows and searches
                ' plain text.
                Dim encryptedTaxId = DtNotPrintRecipients.Rows(c).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtNotPrintRecipients.Rows(c).Item("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(c).Item("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)

            Next

            Dim ds As New DataSet()
            ' The unprinted table becomes Tables(0). The printed table is added later as
            ' Tables(1), which is what the bottom binding source reads.
            ds.Tables.Add(DtNotPrintRecipients)
            Dim bs As New BindingSource()
            bs.DataSource = ds.Tables(0)

            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = bs
            ' Clears the automatic first-item selection that binding makes.
            lstTop.SelectedIndex = -1
            ' The search applies to only one list, chosen by searchtop. The placeholder text
            ' counts as no search. Single quotes are doubled so the text stays inside the filter
            ' literal, e.g. O'Neil becomes O''Neil.
            If searchtext <> "Search for Recipient" AndAlso searchtop Then
                bs.Filter = "TaxIdAndEntityName Like '" & "%" & Replace(searchtext, "'", "''") & "%" & "'"
            Else
                bs.RemoveFilter()
            End If

            ' The SQL sorted on the stored TaxId. This re-sorts on the display text, which now
            ' starts with the decrypted TaxId.
            If sorting = "TIN" Then
                bs.Sort = "TaxIdAndEntityName ASC"
            End If

            ' Same query as above but for printed rows. It must be kept in step with the first
            ' query, because both lists use the same display format.
            sql = "Select recip.Id as Id, bus.TaxId || ' - ' || IFNULL(bus.PersNameLast, '') || ' ' || IFNULL(bus.PersNameFirst, '') || ' ' ||  IFNULL(bus.PersNameMiddle, '') || '  ' || IFNULL(bus.EntityName2, '') || '" & lineAdd & "' || " & strFrom & ".ClientId as TaxIdAndEntityName  From BusinessEntity bus, " & _
                 "Recipient recip, " & strFrom & " where recip.RecipientEntityId = bus.Id And  " & strFrom & ".RecipientId = recip.Id  And " & strFrom & ".IsPrinted = 1 and recip.FilerId = " & id

            If isCorrected Then
                sql = sql & " And " & strFrom & ".IsCorrected = 1 "
            End If

            If isEfiled <> 2 Then
                sql = sql & " And " & strFrom & ".IsEfile = " & isEfiled & " " & orders

            Else
                sql = sql & " " & orders

            End If
            DtPrintedRecipients = _currMdiHostVm.GetDetails(sql)
            'This is for the encrypted field
            For c As Integer = 0 To DtPrintedRecipients.Rows.Count - 1

                Dim encryptedTaxId = DtPrintedRecipients.Rows(c).Item("TaxIdAndEntityName").ToString().Substring(0, 24)
                Dim decryptedTaxId = DataEncryption.Decrypt(encryptedTaxId)
                DtPrintedRecipients.Rows(c).Item("TaxIdAndEntityName") = DtPrintedRecipients.Rows(c).Item("TaxIdAndEntityName").ToString().Replace(encryptedTaxId, decryptedTaxId)
            Next

            ds.Tables.Add(DtPrintedRecipients)
            Dim bss As New BindingSource()
            bss.DataSource = ds.Tables(1)

            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = bss
            lstbottom.SelectedIndex = -1
            ' Opposite of the top list: the search goes here only when searchtop is False.
            If searchtext <> "Search for Recipient" AndAlso Not searchtop Then
                bss.Filter = "TaxIdAndEntityName Like '" & "%" & Replace(searchtext, "'", "''") & "%" & "'"
            Else
                bss.RemoveFilter()
            End If

            If sorting = "TIN" Then
                bss.Sort = "TaxIdAndEntityName ASC"

            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return Nothing
    End Function

    Public Function PopulateRecipientsForPrinting_old(ByVal id As Integer, ByVal lstTop As ListBox, ByVal lstbottom As ListBox,
    ByVal taxform As String,
    ByVal sorting As String,
   Optional ByVal searchtext As String = "") As String

    End Function


    ''' <summary>
    ''' Parses the text as a whole number and writes it back in invariant form, so only digits and
    ''' an optional sign reach the SQL text. Non-numeric input throws, and the callers catch it.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As String) As String
        Return Long.Parse(value, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Marks the recipient's row for that ClientId as printed. On failure it returns the exception
    ''' message.
    ''' </summary>
    Public Function SetPrinted99Misc(ByRef id As String, ByRef trans As String) As String
        Try
            Dim upd As String
            upd = "UPDATE IrsFormData1099Misc SET IsPrinted = 1 "
            upd &= "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(upd)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Reverse of SetPrinted99Misc: sets IsPrinted back to 0 for the same key pair.
    ''' </summary>
    Public Function SetNotPrinted99Misc(ByRef id As String, ByRef trans As String) As String
        Try
            Dim upd As String
            upd = "UPDATE IrsFormData1099Misc SET IsPrinted = 0 "
            upd &= "WHERE RecipientId = " & ToSqlInteger(id) & " And ClientId = " & ToSqlInteger(trans)
            _currMdiHostVm.UpdateDetails(upd)

        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads the view rows for one payer, payee and ClientId, decrypts R_SSN and FEDERALID, and
    ''' merges them into PrintRows. Calling it for several recipients builds up one print batch.
    ''' </summary>
    Public Sub Prepare1099Misc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            Dim Sql As String
            Sql = "select * from vwTEMP_IrsForm1099miscPerRecipientPerFiler "
            ' ID_CLIENT is compared as text, so its quotes are doubled. The two Ids pass through
            ' ToSqlInteger.
            Sql &= "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"

            DtListbox = _currMdiHostVm.GetDetails(Sql)

            'This is for the encrypted field
            For c As Integer = 0 To DtListbox.Rows.Count - 1
                DtListbox.Rows(c).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(c).Item("R_SSN").ToString())
                DtListbox.Rows(c).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(c).Item("FEDERALID").ToString())
            Next

            PrintRows.Merge(DtListbox)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks recipient numbers in PrintRows before printing. An 11-character value not starting
    ''' with "000" becomes "***-**-" plus its last four characters, e.g. "123-45-6789" becomes
    ''' "***-**-6789". A 10-character value not starting with "00" is kept as it is. Every other
    ''' value, including empty, is blanked.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim ssn As String
            Dim ssn2 As String = String.Empty


            For p As Integer = 0 To PrintRows.Rows.Count - 1
                ssn = PrintRows.Rows(p).Item("R_SSN").ToString()
                ssn2 = String.Empty


                If Len(ssn) = 11 Then
                    If ssn.Substring(0, 3) <> "000" Then
                        ssn2 = "***-**-" & StringUtil.GetRight(ssn, 4)
                    End If
                ElseIf Len(ssn) = 10 Then
                    If ssn.Substring(0, 2) <> "00" Then
                        ssn2 = ssn
                    End If
                End If
                PrintRows.Rows(p).Item("R_SSN") = ssn2
            Next

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Gathers view rows into CombinedTable for the totals row. A transId of "99" adds nothing,
    ''' because that value is the one that makes PrintTotal run.
    ''' </summary>
    Public Sub Combined1099Misc(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId = "99" Then
                Exit Sub
            End If

            Dim Sql As String
            Sql = "select * from vwTEMP_IrsForm1099miscPerRecipientPerFiler "
            Sql &= "Where CompFedId = " & ToSqlInteger(payerId) & " AND PERSID = " & ToSqlInteger(payeeId) & " AND ID_CLIENT = '" & Replace(transId, "'", "''") & "'"
            DtWorking = _currMdiHostVm.GetDetails(Sql)
            CombinedTable.Merge(DtWorking)

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one summary row to PrintRows from all rows gathered by Combined1099Misc. It runs
    ''' only when rows exist and transid is "99". The payer name comes from the first gathered row,
    ''' the recipient count goes in Phone, and each amount column holds its column sum.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)

        If CombinedTable.Rows.Count = 0 Then
            Exit Sub
        End If

        If transid <> "99" Then
            Exit Sub
        End If
        ' Sums are computed on a copy so that clearing CombinedTable in Finally cannot affect
        ' them.
        Dim Temp As DataTable = CombinedTable.Copy

        Try
            Dim strCity As String
            Dim strDetail As String
            Dim strPhone As String
            Dim strRent As String
            Dim strRoyalty As String
            Dim strOther As String
            Dim strFederal As String
            Dim strFish As String
            Dim strMedic As String
            Dim strNonEmp As String
            Dim strSub As String
            Dim strCrop As String
            Dim parachute As String
            Dim attorney As String
            Dim val16 As String
            Dim val17 As String
            Dim val18 As String
            Dim val19 As String
            Dim val20 As String
            Dim val21 As String

            Dim boolIsVoid As Boolean = True
            strCity = "Total number of recipients "
            strDetail = Temp.Rows(0).Item("P_NAME").ToString

            strPhone = Temp.Rows.Count.ToString
            ' SUM over a column whose values are all null gives DBNull, whose text is empty. The
            ' checks below then leave that column unset instead of writing an empty string.
            strRent = Temp.Compute("SUM(RENTS)", "").ToString()
            strRoyalty = Temp.Compute("SUM(ROYALTY)", "").ToString
            strOther = Temp.Compute("SUM(OTHER_INC)", "").ToString()
            strFederal = Temp.Compute("SUM(FEDTX_WH)", "").ToString()

            strFish = Temp.Compute("SUM(FISH_BOAT)", "").ToString()
            strMedic = Temp.Compute("SUM(MED_PMTS)", "").ToString
            strNonEmp = Temp.Compute("SUM(NONEE_COM)", "").ToString
            strSub = Temp.Compute("SUM(SUB_PMTS)", "").ToString

            strCrop = Temp.Compute("SUM(CROP_INS)", "").ToString()
            parachute = Temp.Compute("SUM(PARACHUTE)", "").ToString()
            attorney = Temp.Compute("SUM(ATTORNEYPAID)", "").ToString
            val16 = Temp.Compute("SUM(Deferral409A)", "").ToString()

            val17 = Temp.Compute("SUM(Income409A)", "").ToString()
            val18 = Temp.Compute("SUM(STATETX1)", "").ToString
            val19 = Temp.Compute("SUM(STATETX2)", "").ToString
            val20 = Temp.Compute("SUM(STATEINC1)", "").ToString

            val21 = Temp.Compute("SUM(STATEINC2)", "").ToString

            Dim NewRow As DataRow = PrintRows.NewRow()
            NewRow("P_NAME") = strDetail
            NewRow("P_NAME2") = String.Empty
            NewRow("FilerCity") = strCity
            NewRow("Phone") = strPhone

            If strRent <> "" Then
                NewRow("Rents") = strRent
            End If

            If strRoyalty <> "" Then
                NewRow("ROYALTY") = strRoyalty
            End If

            If strOther <> "" Then
                NewRow("OTHER_INC") = strOther
            End If

            If strFederal <> "" Then
                NewRow("FEDTX_WH") = strFederal
            End If

            If strFish <> "" Then
                NewRow("FISH_BOAT") = strFish
            End If

            If strMedic <> "" Then
                NewRow("MED_PMTS") = strMedic
            End If

            If strNonEmp <> "" Then
                NewRow("NONEE_COM") = strNonEmp
            End If

            If strSub <> "" Then
                NewRow("SUB_PMTS") = strSub
            End If

            If strCrop <> "" Then
                NewRow("CROP_INS") = strCrop
            End If

            If parachute <> "" Then
                NewRow("PARACHUTE") = parachute
            End If

            If attorney <> "" Then
                NewRow("ATTORNEYPAID") = attorney
            End If

            If val16 <> "" Then
                NewRow("Deferral409A") = val16
            End If

            If val17 <> "" Then
                NewRow("Income409A") = val17
            End If

            If val18 <> "" Then
                NewRow("STATETX1") = val18
            End If

            If val19 <> "" Then
                NewRow("STATETX2") = val19
            End If

            If val20 <> "" Then
                NewRow("STATEINC1") = val20
            End If

            If val21 <> "" Then
                NewRow("STATEINC2") = val21
            End If

            ' The summary row is flagged IsVoid = True, like the blank row from PrintOnSecondForm.
            NewRow("IsVoid") = boolIsVoid
            PrintRows.Rows.Add(NewRow)


        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            ' Runs on success and on error, so the next payer's totals start from an empty
            ' CombinedTable.
            CombinedTable.Clear()
            Temp.Clear()
        End Try


    End Sub

    ''' <summary>
    ''' Inserts a row with only IsVoid set at index 0, so it prints ahead of every recipient row.
    ''' The payerid argument is not used.
    ''' </summary>
    Public Sub PrintOnSecondForm(ByRef payerid As String)
        Try
            Dim boolIsVoid As Boolean = True
            Dim insertAfter As Integer = 0
            Dim NewRow As DataRow = PrintRows.NewRow

            NewRow("IsVoid") = boolIsVoid
            PrintRows.Rows.InsertAt(NewRow, insertAfter)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prints PrintRows on preprinted forms. topmargin and bottommargin become the heights of the
    ''' group header and footer sections, and leftright becomes the page's left margin. Text that
    ''' CInt cannot convert goes to the Catch, which still clears the data and closes the report.
    ''' </summary>
    Public Sub Print1099MiscPreprinted(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)


        Try
            Dim m_marginInfo As CrystalDecisions.Shared.PageMargins
            m_marginInfo = cr.PrintOptions.PageMargins
            Dim GroupHeaderSection1 As CrystalDecisions.CrystalReports.Engine.Section
            Dim GroupFooterSection1 As CrystalDecisions.CrystalReports.Engine.Section
            GroupHeaderSection1 = cr.ReportDefinition.Sections("GroupHeaderSection1")
            GroupFooterSection1 = cr.ReportDefinition.Sections("GroupFooterSection1")
            GroupHeaderSection1.Height = CInt(topmargin)
            GroupFooterSection1.Height = CInt(bottommargin)
            m_marginInfo.leftMargin = CInt(leftright)
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(m_marginInfo)
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' The shared PrintRows table is put into a new DataSet only for binding.
            _dataset1.Tables.Add(PrintRows)

            cr.SetDataSource(_dataset1.Tables(0))
            ' One copy, not collated; page range 0 to 0 prints every page.
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            PrintRows.Clear()

            ' A DataTable can belong to only one DataSet. Removing it lets the next print add
            ' PrintRows to a fresh DataSet without an error.
            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()


        Catch ex As Exception
            ' Clears the batch even when printing fails, so failed rows are not printed again with
            ' the next batch.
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
    ''' Same flow as the preprinted print but without margin or section changes: bind PrintRows,
    ''' print one copy of every page, then clear the data and release the report.
    ''' </summary>
    Public Sub Print1099MiscLaserGenerated(ByRef cr As CrystalDecisions.CrystalReports.Engine.ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            _dataset1.Tables.Add(PrintRows)

            cr.SetDataSource(_dataset1.Tables(0))
            cr.PrintToPrinter(1, False, 0, 0)
            DtListbox.Clear()
            PrintRows.Clear()

            _dataset1.Tables.Remove(PrintRows)
            cr.Close()
            cr.Dispose()

        Catch ex As Exception
            DtListbox.Clear()
            PrintRows.Clear()
            ' The table is removed only if it was added, because the error may come before the
            ' Add.
            If _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If
            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
