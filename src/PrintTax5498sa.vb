' Prepares and prints IRS 5498-SA forms. It lists a filer's form rows in two list boxes, unprinted
' and printed, and flips each row's printed flag. It also gathers per-recipient form data into the
' shared PrintRows table and hands that table to a Crystal Reports document. The shared state sets
' an order of calls: Prepare5498Sa and Combined5498Sa for each selected recipient, then PrintTotal
' with transId "98" or "99" to append a void or total row, then one of the two print methods.
' PrintRows takes its columns from the first merged view rows, so void and total rows can only be
' built after a Prepare5498Sa merge has run. Recipient queries and updates go through the
' MdiHostVM passed to the constructor.
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports LanraNix.TaxSoftware.Model

Public Class PrintTax5498sa
    Inherits _BaseVM
    ''' <summary>
    ''' Is Nothing unless the MdiHostVM constructor was used, yet the GetDetails and UpdateDetails
    ''' calls and the new FilerVm objects all rely on it.
    ''' </summary>
    ReadOnly _currMdiHostVm As MdiHostVM
    Protected CurrFilerVm As FilerVm
    ''' <summary>
    ''' Because it is Shared, every instance adds to and prints from the same table. Rows pile up
    ''' across Prepare5498Sa calls until a print method clears them.
    ''' </summary>
    Public Shared PrintRows As DataTable = New DataTable()
    Public Filers As New List(Of FilerVm)()
    Private _dataset1 As DataSet
    Protected DtWorking As New DataTable()
    ''' <summary>
    ''' Holds the view rows from Combined5498Sa for the total line. PrintTotal empties it after
    ''' building the totals.
    ''' </summary>
    Protected WorkingTotalsTable As New DataTable()
    Protected DtListbox As New DataTable()
    Protected DtNotPrintRecipients As New DataTable()
    Protected DtPrintedRecipients As New DataTable()
    Public StrWhere As String = "0"
    ''' <summary>
    ''' Set by transId "98" in Prepare5498Sa or Combined5498Sa, and read by PrintTotal to decide on
    ''' a void row. Only Combined5498Sa resets it to False.
    ''' </summary>
    Private _bVoid As Boolean = False


#Region "New"
    ''' <summary>
    ''' Only this constructor supplies the host used for the recipient queries and updates.
    ''' </summary>
    Public Sub New(ByVal currentMdiHostVm As MdiHostVM)
        _currMdiHostVm = currentMdiHostVm
    End Sub

    Public Sub New(ByVal currentFilerVm As FilerVm)
        CurrFilerVm = currentFilerVm
    End Sub

    Public Sub New()
    End Sub
#End Region

    ''' <summary>
    ''' Reports no validation errors, whatever the state.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)()
    End Function

#Region "Functions"

    'Get all filers
    Public Function GetFilers() As String
        ' The query is deferred, so Any and the loop below each run it against the context.
        Dim q = From f In _Context.Filers Select f.Id
        ' Cleared first so that repeated calls rebuild the list instead of adding duplicates.
        Filers.Clear()

        'database null - no filers
        If Not q.Any Then
            'No filers, and none can be imported
            Return "There are no filers/payers"
        End If

        For Each i As Integer In q
            Filers.Add(New FilerVm(_currMdiHostVm, i))
        Next
        ' An empty string means success. A message is returned only when no filer exists.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Fills lstTop with the filer's unprinted 5498-SA rows and lstbottom with the printed ones,
    ''' each bound through its own BindingSource. Any exception is shown in a message box.
    ''' </summary>
    Public Function PopulateRecipientsForPrinting(ByRef Id As Integer, ByRef lstTop As ListBox, ByRef lstbottom As ListBox, ByRef taxform As String, ByRef sorting As String, searchtext As String, ByRef isCorrected As Boolean, ByRef isEfiled As Integer, ByRef searchtop As Boolean) As String
        Try

            Dim strQuery As String
            Dim strFormTable As String = String.Empty
            Dim strOrderBy As String = String.Empty
            ' Puts 100 spaces between the names and the ClientId inside each display string.
            Dim strFillerSpace = New String(" "c, 100)

            'Set Sorting Option
            If sorting = "Select Sort Option" Then
                ' The placeholder text and "TIN" both sort by TaxId. Any other unlisted text
                ' leaves strOrderBy empty, so the rows come back in no set order.
                strOrderBy = "ORDER BY bus.TaxId"
            End If


            If sorting = "TIN" Then
                strOrderBy = "ORDER BY bus.TaxId"
            End If
            If sorting = "First Name" Then
                strOrderBy = "ORDER BY bus.PersNameFirst"
            End If
            If sorting = "Last Name" Then
                strOrderBy = "ORDER BY bus.PersNameLast"
            End If
            If sorting = "Company Name" Then
                strOrderBy = "ORDER BY bus.EntityName2"
            End If


            strFormTable = "IrsFormData5498Sa"

            If strFormTable = String.Empty Then
                Return Nothing
            End If

            'Print not print
            strQuery = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + strFillerSpace + "' + " + strFormTable + ".ClientId as TaxIdAndEntityName " _
            & " From BusinessEntity bus, Recipient recip, " + strFormTable + " where recip.RecipientEntityId = bus.Id And " & strFormTable + ".RecipientId = recip.Id  And " & strFormTable + ".IsPrinted = 'False' and recip.FilerId = " + CStr(Id)

            ' Only True narrows the list to corrected forms. False adds no condition, so corrected
            ' and uncorrected rows both appear.
            If isCorrected = True Then
                strQuery = strQuery & " And " & strFormTable & ".IsCorrected = 'True' "
            End If

            ' An isEfiled of 2 drops the IsEfile condition, and any other value is compared to
            ' IsEfile. ORDER BY is appended in both branches because it must come last.
            If isEfiled <> 2 Then
                strQuery = strQuery & " And " & strFormTable & ".IsEfile = " + CStr(isEfiled) & " " & strOrderBy
            Else
                strQuery = strQuery + strOrderBy
            End If

            DtNotPrintRecipients = _currMdiHostVm.GetDetails(strQuery)

            'Decrypt the encrypted tax ids
            For Index As Integer = 0 To DtNotPrintRecipients.Rows.Count - 1 Step +1
                ' The first 24 characters are the stored TaxId. They are decrypted and put back
                ' into the display string, and Replace swaps every occurrence of those characters,
                ' not just the leading one.
                Dim encryptkey As String = DtNotPrintRecipients.Rows(Index)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrypkey = DataEncryption.Decrypt(encryptkey)
                DtNotPrintRecipients.Rows(Index)("TaxIdAndEntityName") = DtNotPrintRecipients.Rows(Index)("TaxIdAndEntityName").ToString.Replace(encryptkey, decrypkey)
            Next

            Dim objds = New DataSet()
            ' Both result tables live in this DataSet, the unprinted rows at index 0 and the
            ' printed rows at index 1.
            objds.Tables.Add(DtNotPrintRecipients)


            Dim binding_source1 As New BindingSource With {
                .DataSource = objds.Tables(0)
            }

            'Just return a list of all the recipients
            lstTop.ValueMember = "Id"
            lstTop.DisplayMember = "TaxIdAndEntityName"
            lstTop.DataSource = binding_source1
            ' Clears the first-row selection that binding sets by default.
            lstTop.SelectedIndex = -1


            ' The placeholder text means no search. Otherwise the text filters the top list when
            ' searchtop is True. Single quotes are doubled for the filter expression, so O'Neil
            ' becomes Like '%O''Neil%'.
            If searchtext <> "Search for Recipient" And searchtop Then
                binding_source1.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                binding_source1.RemoveFilter()
            End If

            ' The SQL ORDER BY ran on the stored TaxId before decryption, so TIN order is applied
            ' again here on the decrypted display text.
            If sorting = "TIN" Then
                binding_source1.Sort = "TaxIdAndEntityName ASC"
            End If


            'PRINTED
            strQuery = "Select recip.Id as Id, bus.TaxId + ' - ' + bus.PersNameLast + ' ' + bus.PersNameFirst + ' ' +  bus.PersNameMiddle + '  ' + bus.EntityName2 + '" + strFillerSpace + "' + " + strFormTable + ".ClientId as TaxIdAndEntityName " _
            & " From BusinessEntity bus, Recipient recip, " + strFormTable + " where recip.RecipientEntityId = bus.Id And  " & strFormTable + ".RecipientId = recip.Id  And " & strFormTable + ".IsPrinted = 'True' and recip.FilerId = " + CStr(Id)

            If isCorrected = True Then
                strQuery = strQuery & " And " & strFormTable & ".IsCorrected = 'True' "
            End If

            If isEfiled <> 2 Then
                strQuery = strQuery & " And " & strFormTable & ".IsEfile = " & CStr(isEfiled) & " " & strOrderBy
            Else
                strQuery = strQuery & strOrderBy
            End If

            ' Same query as the one above, but with IsPrinted = 'True' and the same corrected and
            ' e-file conditions.
            DtPrintedRecipients = _currMdiHostVm.GetDetails(strQuery)

            For Index As Integer = 0 To DtPrintedRecipients.Rows.Count - 1 Step +1
                Dim encryptkey As String = DtPrintedRecipients.Rows(Index)("TaxIdAndEntityName").ToString.Substring(0, 24)
                Dim decrypkey = DataEncryption.Decrypt(encryptkey)
                DtPrintedRecipients.Rows(Index)("TaxIdAndEntityName") = DtPrintedRecipients.Rows(Index)("TaxIdAndEntityName").ToString.Replace(encryptkey, decrypkey)
            Next

            objds.Tables.Add(DtPrintedRecipients)


            Dim binding_source2 As New BindingSource With {
                .DataSource = objds.Tables(1)
            }

            'Just return a list of all the recipients
            lstbottom.ValueMember = "Id"
            lstbottom.DisplayMember = "TaxIdAndEntityName"
            lstbottom.DataSource = binding_source2
            lstbottom.SelectedIndex = -1


            ' Mirrors the top-list search, so the bottom list is filtered only when searchtop is
            ' False.
            If searchtext <> "Search for Recipient" And searchtop = False Then
                binding_source2.Filter = "TaxIdAndEntityName Like '%" & Replace(searchtext, "'", "''") & "%'"
            Else
                binding_source2.RemoveFilter()
            End If

            If sorting = "TIN" Then
                binding_source2.Sort = "TaxIdAndEntityName ASC"
            End If

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Matching on both RecipientId and ClientId changes only that one form row. A non-numeric id
    ''' throws in Long.Parse, and the Catch leaves the flag unchanged and returns the message.
    ''' </summary>
    Public Function SetPrinted5498Sa(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strQuery As String

            strQuery = "UPDATE IrsFormData5498Sa SET IsPrinted = 'True' "

            ' Long.Parse followed by CStr turns " 42" into 42, so only digits reach the SQL.
            ' Quotes in the ClientId are doubled.
            strQuery = strQuery & "WHERE RecipientId = " + CStr(Long.Parse(id)) + " And ClientId = '" + Replace(trans, "'", "''") + "'"


            ' On success no Return runs, so the caller gets Nothing.
            _currMdiHostVm.UpdateDetails(strQuery)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of SetPrinted5498Sa that moves a form row back to the unprinted list. Parsing,
    ''' quoting and the return value work the same way.
    ''' </summary>
    Public Function SetNotPrinted5498Sa(ByRef id As String, ByRef trans As String) As String
        Try

            Dim strQuery As String

            strQuery = "UPDATE IrsFormData5498Sa SET IsPrinted = 'False' "

            strQuery = strQuery & "WHERE RecipientId = " + CStr(Long.Parse(id)) + " And ClientId = '" + Replace(trans, "'", "''") + "'"

            _currMdiHostVm.UpdateDetails(strQuery)
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Adds one recipient's form rows to PrintRows, or sets the void flag when transId is "98". A
    ''' transId of "99" does nothing here.
    ''' </summary>
    Public Sub Prepare5498Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" And transId <> "99" Then
                Dim qry As String = "select * from vwTEMP_IrsForm5498SaPerRecipientPerFiler "
                qry += "Where CompFedId = " + CStr(Long.Parse(payerId)) + " AND PERSID = " + CStr(Long.Parse(payeeId)) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"

                DtListbox = _currMdiHostVm.GetDetails(qry)

                'Decrypt the SSN and Federal IDs
                For kCtr As Integer = 0 To DtListbox.Rows.Count - 1 Step +1
                    ' R_SSN and FEDERALID come back encrypted from the view and are decrypted in
                    ' place before the rows reach the report.
                    DtListbox.Rows(kCtr).Item("R_SSN") = DataEncryption.Decrypt(DtListbox.Rows(kCtr).Item("R_SSN").ToString)
                    DtListbox.Rows(kCtr).Item("FEDERALID") = DataEncryption.Decrypt(DtListbox.Rows(kCtr).Item("FEDERALID").ToString)
                Next

                ' The first Merge into the empty PrintRows also copies the view's columns, and
                ' later NewRow calls depend on those columns.
                PrintRows.Merge(DtListbox)
            End If


            'Void Record
            If transId = "98" Then
                _bVoid = True
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Masks the recipient number in each PrintRows row. An 11-character value not starting with
    ''' 000, such as 123-45-6789, becomes ***-**-6789. A 10-character value not starting with 00,
    ''' such as 12-3456789, is kept, and anything else is blanked. Any exception silently ends the
    ''' loop, leaving the later rows unchanged.
    ''' </summary>
    Public Sub PrintLast4Ssn()
        Try
            Dim eftemp As String = String.Empty
            Dim eftota As String = String.Empty
            Dim strssn As String

            For index As Integer = 0 To PrintRows.Rows.Count - 1 Step +1

                'Get the Long social security number.
                strssn = PrintRows.Rows(index)("R_SSN").ToString

                If Len(strssn) = 11 AndAlso strssn.Substring(0, 3) <> "000" Then
                    eftemp = StringUtil.GetRight(strssn, 4)
                    eftota = "***-**-" + eftemp
                ElseIf Len(strssn) = 10 AndAlso strssn.Substring(0, 2) <> "00" Then
                    eftota = strssn
                Else
                    eftota = String.Empty
                End If

                PrintRows.Rows(index)("R_SSN") = eftota
            Next

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Collects the same view rows as Prepare5498Sa into WorkingTotalsTable, without decryption,
    ''' because only P_NAME, the row count and the amounts are used. A regular transId clears the
    ''' void flag and "98" sets it.
    ''' </summary>
    Public Sub Combined5498Sa(ByRef payerId As String, ByRef payeeId As String, ByRef transId As String)
        Try
            If transId <> "98" And transId <> "99" Then
                Dim strquery As String = "select * from vwTEMP_IrsForm5498SaPerRecipientPerFiler "
                strquery += "Where CompFedId = " + CStr(Long.Parse(payerId)) + " AND PERSID = " + CStr(Long.Parse(payeeId)) + " AND ID_CLIENT = '" + Replace(transId, "'", "''") + "'"
                DtWorking = _currMdiHostVm.GetDetails(strquery)
                WorkingTotalsTable.Merge(DtWorking)
                _bVoid = False
            Else
                'Void Record
                If transId = "98" Then
                    _bVoid = True
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a void row filled with placeholder values and ID_CLIENT "98". If PrintRows has no
    ''' columns yet, the column lookups throw and the message is shown.
    ''' </summary>
    Private Sub CreateVoidRecord5498Sa(ByRef payerid As String)
        Try

            Dim drvoid As DataRow = PrintRows.NewRow
            drvoid("ACCT_NO") = "ZZZZZZZ"
            drvoid("R_SSN") = "XTF"
            drvoid("R_FNAME") = "ZZZ"
            drvoid("R_LNAME") = "ZZZ"
            drvoid("R_NAME2") = "ZZZ"
            drvoid("ID_CLIENT") = "98"
            drvoid("IsVoid") = True
            PrintRows.Rows.Add(drvoid)

        Catch ex As Exception
            MsgBox(ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Appends the void row when the flag is set, even when the method then exits early. A total
    ''' row is added only when transid is "99" and WorkingTotalsTable has rows.
    ''' </summary>
    Public Sub PrintTotal(ByRef payerId As String, ByRef transid As String)
        If _bVoid = True Then
            CreateVoidRecord5498Sa(payerId)
        End If
        If WorkingTotalsTable.Rows.Count = 0 Then
            'Do nothing
            Exit Sub
        End If

        If transid <> "99" Then
            Exit Sub
        End If
        ' Totals come from a copy, and the Finally block clears both tables whether or not an
        ' error occurs.
        Dim dtTotLine As DataTable = WorkingTotalsTable.Copy()
        Try

            Dim recips As String
            Dim empname As String

            empname = dtTotLine.Rows(0).Item("P_NAME").ToString
            recips = dtTotLine.Rows.Count.ToString
            ' SUM skips nulls. If every value is null, Compute returns DBNull, whose text is
            ' empty, so the If lines below leave that column unset. For rows with 100, 250 and
            ' null, the sum is 350 and Phone gets "3".
            Dim strTotalContributions = dtTotLine.Compute("SUM(TotalContributions)", "").ToString
            Dim strContributionCurrentYear = dtTotLine.Compute("SUM(ContributionCurrentYear)", "").ToString
            Dim strContributionNextYear = dtTotLine.Compute("SUM(ContributionNextYear)", "").ToString
            Dim strRollover = dtTotLine.Compute("SUM(Rollover)", "").ToString
            Dim strFairMarket = dtTotLine.Compute("SUM(FairMarket)", "").ToString

            'Setup a row for the total line
            'Inelegant but workable
            Dim totalRow As DataRow = PrintRows.NewRow()
            totalRow.Item("P_NAME") = empname
            totalRow.Item("P_NAME2") = String.Empty
            ' The total line reuses FilerCity for its label and Phone for the recipient count.
            totalRow.Item("FilerCity") = "Total number of recipients "
            totalRow.Item("Phone") = recips   'number of payees
            If strTotalContributions <> "" Then totalRow.Item("TotalContributions") = strTotalContributions
            If strContributionCurrentYear <> "" Then totalRow.Item("ContributionCurrentYear") = strContributionCurrentYear
            If strContributionNextYear <> "" Then totalRow.Item("ContributionNextYear") = strContributionNextYear
            If strRollover <> "" Then totalRow.Item("Rollover") = strRollover
            If strFairMarket <> "" Then totalRow.Item("FairMarket") = strFairMarket

            ' Uses the same marker values as the void row, with ID_CLIENT "99" telling the total
            ' line apart.
            totalRow.Item("IsVoid") = True
            totalRow.Item("R_SSN") = "XTF"
            totalRow.Item("PERSID") = "99999"
            totalRow.Item("ID_CLIENT") = "99"
            PrintRows.Rows.Add(totalRow)

        Catch ex As Exception
            MsgBox(ex.Message)

        Finally
            'clear working dataset after total print
            WorkingTotalsTable.Clear()
            ' Runs even on failure, so the next filer's totals start empty.
            dtTotLine.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' Sizes the group header and footer from topmargin and bottommargin and sets the left margin
    ''' from leftright. All three strings go through CInt, so non-numeric text throws into the
    ''' Catch. The report is closed and disposed on both paths, so cr cannot be reused afterwards.
    ''' </summary>
    Public Sub Print5498SaPreprinted(ByRef cr As ReportDocument, ByRef topmargin As String, ByRef bottommargin As String, ByRef leftright As String, formatTwo As Boolean)
        Try
            Dim PgMargins As PageMargins
            PgMargins = cr.PrintOptions.PageMargins

            Dim GHS As Section
            GHS = cr.ReportDefinition.Sections("GroupHeaderSection1")

            Dim GFS As Section
            GFS = cr.ReportDefinition.Sections("GroupFooterSection1")

            If topmargin < 0 Then topmargin = 0
            GHS.Height = CInt(topmargin)
            GFS.Height = CInt(bottommargin)

            PgMargins.leftMargin = CInt(leftright)

            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            cr.PrintOptions.ApplyPageMargins(PgMargins)

            _dataset1 = New DataSet
            _dataset1.Tables.Clear()
            ' A DataTable can belong to only one DataSet at a time, so the shared PrintRows is
            ' removed again after printing, ready for the next print to add it.
            _dataset1.Tables.Add(PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))

            ' Prints one uncollated copy of all pages.
            cr.PrintToPrinter(1, False, 0, 0)


            'Clean Up 
            DtListbox.Clear()
            ' Clearing keeps the columns, so the next Prepare5498Sa merge adds rows to the
            ' existing schema.
            PrintRows.Clear()

            _dataset1.Tables.Remove(PrintRows)

            cr.Close()
            cr.Dispose()


        Catch ex As Exception

            DtListbox.Clear()
            PrintRows.Clear()

            ' The failure may come before the table was added, so the removal checks that the
            ' DataSet holds a table.
            If _dataset1 IsNot Nothing AndAlso _dataset1.Tables.Count > 0 Then
                _dataset1.Tables.Remove(PrintRows)
            End If

            cr.Close()
            cr.Dispose()
            MsgBox(ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the preprinted version, but with no margin or section changes.
    ''' </summary>
    Public Sub Print5498SaLaserGenerated(ByRef cr As ReportDocument)
        Try
            cr.PrintOptions.PrinterName = PrintTaxForms.GetPrinterName()
            _dataset1 = New DataSet
            _dataset1.Tables.Clear()


            _dataset1.Tables.Add(PrintRows)
            cr.SetDataSource(_dataset1.Tables(0))

            cr.PrintToPrinter(1, False, 0, 0)

            ' Clean-up matches the preprinted path, leaving PrintRows empty and detached for the
            ' next batch.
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


#End Region

End Class
